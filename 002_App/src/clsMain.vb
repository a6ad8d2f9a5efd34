Public Class clsMain
    <STAThread()> _
    Public Shared Sub Main()
        Dim frm As New frmEventLogView_DataGrid
        ' The splash is configured before it is shown. ShowSplash waits until the splash has
        ' loaded.
        frmSplashWindow.ConfigSplash("Timecardログ取得", "構築中 ", 250)
        clsSplash.ShowSplash(frm)
        Try
            ' Any exception escaping the main form is shown in a message box. Application.Run, not
            ' ShowDialog, because Mono's modal loop disables the forms of every thread, the splash too.
            Application.Run(frm)
        Catch ex As Exception
            MessageBox.Show(ex.ToString, "エラー", MessageBoxButtons.OK)
        End Try
    End Sub
End Class
