' Shows a splash form that is invisible when created and takes its title, message and timer
' interval from shared fields. Callers set those fields with ConfigSplash before the form loads.
' On load a timer starts and a dot is added to the message. The first tick makes the form visible
' and brings it to the front. Each later tick adds one more dot. Closing stops the timer and
' restores the shared settings to their defaults, so the next splash starts from defaults unless
' it is configured again.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Text

Partial Public Class frmSplashWindow
    Inherits System.Windows.Forms.Form

#Region "【定数】"
    Private Const _DefaultProcessMsg As String = "処理中"
    Private Const _DefaultMainTitle As String = "【ProductName】"
    Private Const _DefaultIntervalMilliSec As Integer = 300
#End Region

#Region "【変数】"
    Private Message As StringBuilder = New StringBuilder("")
#End Region

#Region "【外部変数】"
    ''' <summary>
    ''' These fields are shared so they can be set before any instance exists. They are read only in
    ''' Load, so changes made after loading have no effect.
    ''' </summary>
    Public Shared m_ProcessMsg As String = _DefaultProcessMsg
    Public Shared m_MainTitle As String = _DefaultMainTitle
    Public Shared m_IntervalMilliSec As Integer = _DefaultIntervalMilliSec
#End Region

    '【イベント】
    Public Event CloseClicked()
    Public Event SplashLoaded()

    ''' <summary>
    ''' Because the form starts at zero opacity, it stays hidden until the first timer tick. With
    ''' the default settings that is about 300 ms after load.
    ''' </summary>
    Public Sub New()
        ' Windows フォーム デザイナでこの呼び出しが必要です。
        InitializeComponent()
        ' 初期状態非表示にする。
        Me.Opacity = 0
    End Sub

    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    'Function ：スプラッシュの設定を行う。
    'Argument：
    'Create　：2005.08.30
    'Update　：YYYY.MM.DD = 
    'Comment：
    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    Public Shared Sub ConfigSplash(ByVal MainTitle As String, _
                                   ByVal ProcessMsg As String, _
                                   ByVal IntervalMillisec As Integer)
        'スプラッシュの設定を行う。
        m_MainTitle = MainTitle
        m_ProcessMsg = ProcessMsg
        m_IntervalMilliSec = IntervalMillisec
    End Sub

    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    'Function ；スプラッシュ初期化
    'Argument：
    'Create　：2005.08.30
    'Update　：YYYY.MM.DD = 
    'Comment：
    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    Private Sub frmSplashWindow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'メッセージタイマー設定
        With timTimer
            .Interval = m_IntervalMilliSec
            .Start()
        End With

        'タイトル設定
        lblMainTitle.Text = m_MainTitle
        ' The first dot is added here, so the text reads "処理中." on load and "処理中.." after the
        ' first tick.
        UpdateMessage()

        'イベント：スプラッシュ起動完了
        RaiseEvent SplashLoaded()
        ' Sleep(0) gives up the rest of the thread's time slice after SplashLoaded handlers have
        ' run.
        System.Threading.Thread.Sleep(0)
    End Sub

    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    'Function ；メッセージタイマーイベント
    'Argument：
    'Create　：2005.08.30
    'Update　：YYYY.MM.DD = 
    'Comment：
    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    Private Sub timTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timTimer.Tick
        '初回のみフォームを表示する。
        Static FirstTime As Boolean = True

        'スプラッシュ更新
        UpdateMessage()

        ' Setting TopMost on and then off raises the window above others once without leaving it
        ' pinned on top.
        If FirstTime Then
            Me.Opacity = 1
            Me.TopMost = True
            Me.TopMost = False
            Me.Activate()
            ' A static local in an instance method is kept per form instance, so this block runs
            ' only on that instance's first tick.
            FirstTime = False
        End If

        Me.Refresh()
    End Sub

    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    'Function ；スプラッシュメッセージをアップデート
    'Argument：
    'Create　：2005.08.30
    'Update　：YYYY.MM.DD = 
    'Comment：
    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    Private Sub UpdateMessage()
        System.Windows.Forms.Cursor.Current = Cursors.WaitCursor()
        ' The dot string is never trimmed, so the message grows by one character on every tick.
        Me.Message.Append(".")

        With txtMessages
            .Text = m_ProcessMsg & Message.ToString
            .Refresh()
        End With
    End Sub

    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    'Function ：スプラッシュ終了
    'Argument：
    'Create　：2005.08.30
    'Update　：YYYY.MM.DD = 
    'Comment：
    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    Private Sub frmSplashWindow_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        'メッセージタイマーの終了
        With timTimer
            .Stop()
            .Dispose()
        End With

        '状態を初期化
        m_ProcessMsg = _DefaultProcessMsg
        m_MainTitle = _DefaultMainTitle
        m_IntervalMilliSec = _DefaultIntervalMilliSec
    End Sub

    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    'Function ：Close処理: フォームを閉じます
    'Argument：イベントは「閉じる」をクリックされる場合のみ
    'Create　：2005.08.30
    'Name   　: cmdClose_Click
    'Update　：YYYY.MM.DD = 
    'Comment：
    'nnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnnn
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        'フォームを閉じる
        Me.Close()

        'イベント：スプラッシュを閉じろ！
        RaiseEvent CloseClicked()
    End Sub
End Class
