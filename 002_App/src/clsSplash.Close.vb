Imports System.Windows.Forms

Partial Public Class clsSplash

    ''' <summary>
    ''' Closes the splash on its own thread and clears the shared fields, so that a later
    ''' ShowSplash starts a new splash.
    ''' </summary>
    Public Shared Sub CloseSplash()
        Dim frm As frmSplashWindow = _formSplash
        If frm Is Nothing Then Exit Sub

        ' The splash belongs to the message loop of its own thread, so it must be closed there.
        ' After its Close button the form is already closed and disposed. The thread is compared
        ' rather than InvokeRequired, which Mono reports as False until the splash has finished
        ' creating its window, a moment after ShowSplash has returned.
        If Not frm.IsDisposed Then
            If Threading.Thread.CurrentThread IsNot _thread Then
                frm.BeginInvoke(New MethodInvoker(AddressOf frm.Close))
            Else
                frm.Close()
            End If
        End If

        ' _mainForm_Available ignores the main form's later events once _mainForm is cleared.
        _mainForm = Nothing
        _formSplash = Nothing
        _thread = Nothing
        IsSplashLoaded = False
    End Sub

End Class
