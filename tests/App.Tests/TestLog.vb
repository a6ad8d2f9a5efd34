Imports System.IO

' The UI tests share the X display, and a second thread pumping X events can hang the grid's
' scroll (see frmEventLogView_DataGrid.InitEventLogView), so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes a SYSTEM log of Mono's local-file event log once per run, for New EventLog("SYSTEM")
''' to read once MONO_EVENTLOG_TYPE points at it.
''' </summary>
Public Module TestLog

    ' One entry per line: TimeGenerated, event ID.
    Private ReadOnly Entries As String() = {
        "2026-10-31 23:50:00,6005",
        "2026-11-02 08:53:10,6005",
        "2026-11-02 12:07:00,6006",
        "2026-11-02 12:52:00,6005",
        "2026-11-02 14:31:00,7036",
        "2026-11-02 17:38:00,6006",
        "2026-11-04 18:08:00,6006",
        "2026-11-05 08:07:00,6005",
        "2026-12-01 08:30:00,6005"}

    Private ReadOnly Folder As String = WriteLog()

    Private Function WriteLog() As String
        Dim root As String = Path.Combine(Path.GetTempPath(), "app-tests-" & Guid.NewGuid().ToString("N"))
        Dim dir As String = Path.Combine(root, "SYSTEM")
        Directory.CreateDirectory(dir)
        For i As Integer = 0 To Entries.Length - 1
            Dim f As String() = Entries(i).Split(","c)
            Dim t As Date = Date.ParseExact(f(0), "yyyy-MM-dd HH:mm:ss", Nothing)
            ' Mono's reader takes the lines below and a NUL after each replacement string.
            File.WriteAllText(Path.Combine(dir, (i + 1) & ".log"),
                "InstanceID: " & f(1) & vbLf & "EntryType: 4" & vbLf & "Source: EventLog" & vbLf &
                "Category: 0" & vbLf & "TimeGenerated: " & t.ToString("yyyyMMddHHmmssfff") & vbLf &
                "ReplacementStrings: 1" & vbLf & "test" & ChrW(0))
        Next
        Return root
    End Function

    ''' <summary>Points Mono's EventLog at the test log; it reads the variable on each New EventLog.</summary>
    Public Sub UseLog()
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & Folder)
    End Sub

    ''' <summary>A clsEventLogView that has read the test log.</summary>
    Public Function Read() As clsEventLogView
        UseLog()
        Dim elv As New clsEventLogView
        elv.EventLogRead()
        Return elv
    End Function

    ''' <summary>丸め時 of the row generated at the given time, among the filtered rows.</summary>
    Public Function Rounded(ByVal elv As clsEventLogView, ByVal generated As String) As String
        For Each r As DataRowView In elv.FilteredDataView
            If CStr(r(clsEventLogView.COL_DEF(eCD.生成時刻))) = generated Then
                Return CStr(r(clsEventLogView.COL_DEF(eCD.丸め時)))
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>The event IDs of the filtered rows, in order.</summary>
    Public Function Ids(ByVal elv As clsEventLogView) As String
        Dim l As New List(Of String)
        For Each r As DataRowView In elv.FilteredDataView
            l.Add(CStr(r(clsEventLogView.COL_DEF(eCD.イベントID))))
        Next
        Return String.Join(",", l)
    End Function

End Module
