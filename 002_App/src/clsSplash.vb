' Shows a splash window on its own STA background thread and closes it once the given main form
' becomes visible. ShowSplash hooks the main form's Activated and VisibleChanged events, starts
' the thread that runs the splash's message loop, and spins until the splash raises SplashLoaded.
' A close click on the splash also closes it.
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class clsSplash

    Private Shared _formSplash As frmSplashWindow = Nothing
    Private Shared _mainForm As Form = Nothing
    Private Shared _thread As Thread = Nothing
    Private Shared IsSplashLoaded As Boolean = False

    Public Shared ReadOnly Property Form() As frmSplashWindow
        Get
            Return _formSplash
        End Get
    End Property

    Public Shared Sub ShowSplash(ByVal mainForm As System.Windows.Forms.Form)
        'If we already have a thread and a winclass we want to do nothing.
        If Not _formSplash Is Nothing Or Not _thread Is Nothing Then
            Exit Sub
        End If


        _mainForm = mainForm
        If Not _mainForm Is Nothing Then
            AddHandler _mainForm.Activated, AddressOf _mainForm_Available
            AddHandler _mainForm.VisibleChanged, AddressOf _mainForm_Available
        End If

        ' create a thread for the splash to run on and start it. 
        _thread = New Thread(New ThreadStart(AddressOf StartThread))
        With _thread
            .Name = "frmSplashWindow"
            ' As a background thread it does not keep the process alive after the main form exits.
            .IsBackground = True
            .Priority = ThreadPriority.Normal
            .SetApartmentState(ApartmentState.STA)
            .Start()
        End With

        'Wait for the splash to be loaded.
        Do While Not IsSplashLoaded
            Thread.Sleep(0)
        Loop

    End Sub

    Public Shared Sub ShowSplash()
        ShowSplash(Nothing)
    End Sub

    Private Shared Sub StartThread()
        IsSplashLoaded = False

        _formSplash = New frmSplashWindow()
        AddHandler _formSplash.SplashLoaded, AddressOf SplashLoadHandler
        AddHandler _formSplash.CloseClicked, AddressOf _formSplash_Click

        'Show the window non modally. 
        Application.Run(_formSplash)

    End Sub

    Private Shared Sub SplashLoadHandler()
        IsSplashLoaded = True
    End Sub

    Private Shared Sub _formSplash_Click()
        CloseSplash()
    End Sub

    Private Shared Sub _mainForm_Available(ByVal sender As Object, ByVal e As EventArgs)
        If IsNothing(_mainForm) Then Return
        If _mainForm.Visible = True Then
            CloseSplash()
            Return
        End If
    End Sub

End Class
