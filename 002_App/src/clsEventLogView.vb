' Reads the System event log into a DataTable, one row per entry with its numeric event ID,
' timestamp and date parts, and exposes the table's default view. EventLogRead must run first.
' SetFilterParams then filters that view by year, month and IDs, and fills the rounded-time column
' of every row with the chosen step. CopyMonthDataText works on the whole table and builds
' tab-separated text with one line per day: the earliest rounded time of event 6005 and the latest
' of event 6006.
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Diagnostics

Public Class clsEventLogView

    Public Const HHmm_fmt As String = "HH:mm"

    Private Const EventLogName = "SYSTEM"
    ''' <summary>
    ''' The default property turns an eCD value into its member name, so each column is named after
    ''' its enum member and the literal names in filter strings (年, 月, イベントID) must stay in step
    ''' with the enum.
    ''' </summary>
    Public Class clsColDef
        Public Default ReadOnly Property Name(ByVal i As eCD) As String
            Get
                Return i.ToString
            End Get
        End Property
    End Class

    Public Shared COL_DEF As New clsColDef

    Private dt As New DataTable("EventLog")
    Public Start_ID As Integer = 6005
    Public End_ID As Integer = 6006

    Private ROUND_MINUTES As Integer = 15

    Private dv As DataView

    ''' <summary>
    ''' Rounds every row of the underlying table, not only those passing the view's filter, parsing
    ''' the stored 生成時刻 text back into a Date.
    ''' </summary>
    Private Sub RoundTimeCalculate(ByVal view As DataView)
        Dim dr As DataRow
        For Each dr In view.Table.Rows
            dr.Item(COL_DEF(eCD.丸め時)) = RoundTimeTrip(Date.Parse(dr.Item(COL_DEF(eCD.生成時刻))))
        Next
    End Sub

    Public ReadOnly Property FilteredDataView() As DataView
        Get
            Return dv
        End Get
    End Property

    Public Sub EventLogRead()
        Dim EventLog1 As EventLog
        Dim entry As EventLogEntry

        ' Clear keeps the columns, so they are added on the first read only.
        dt.Clear()
        If dt.Columns.Count = 0 Then
            With dt.Columns
                .Add(COL_DEF(eCD.登録順番), GetType(Integer))
                .Add(COL_DEF(eCD.生成時刻), GetType(String))
                .Add(COL_DEF(eCD.イベントID), GetType(Integer))
                .Add(COL_DEF(eCD.年), GetType(Integer))
                .Add(COL_DEF(eCD.月), GetType(Integer))
                .Add(COL_DEF(eCD.日), GetType(Integer))
                .Add(COL_DEF(eCD.時), GetType(String))
                .Add(COL_DEF(eCD.丸め時), GetType(String))
            End With
        End If


        ' "システム"のイベントログのオブジェクトを取得する
        EventLog1 = New EventLog(EventLogName)

        ' 全てのエントリを取得する
        For Each entry In EventLog1.Entries
            AddEntry2Table(entry, dt)
        Next entry
        EventLog1.Dispose()
        ' The default view is the same object after each read, so a RowFilter set earlier stays in
        ' force after a re-read.
        Me.dv = dt.DefaultView
    End Sub

    Private Sub AddEntry2Table(ByVal entry As EventLogEntry, ByVal dTbl As DataTable)
        ' Counted from the rows already read, so a second read numbers from 1 again.
        Dim rCounter As Integer = dTbl.Rows.Count + 1

        ' 丸め時 is left empty here and filled only by SetFilterParams, so that call must come before
        ' CopyMonthDataText reads the column.
        Dim dr As DataRow = dTbl.NewRow

        With dr
            .Item(COL_DEF(eCD.登録順番)) = rCounter
            ' Only the low 30 bits are kept (the top two are dropped), so the stored ID matches the
            ' plain event ID used in filters.
            .Item(COL_DEF(eCD.イベントID)) = entry.InstanceId And &H3FFFFFFF
            .Item(COL_DEF(eCD.生成時刻)) = entry.TimeGenerated.ToString("yyyy/MM/dd HH:mm:ss")
            .Item(COL_DEF(eCD.年)) = entry.TimeGenerated.Year
            .Item(COL_DEF(eCD.月)) = entry.TimeGenerated.Month
            .Item(COL_DEF(eCD.日)) = entry.TimeGenerated.Day
            .Item(COL_DEF(eCD.時)) = Format(entry.TimeGenerated, HHmm_fmt)

        End With
        dTbl.Rows.Add(dr)
    End Sub

    ''' <summary>
    ''' EventIDs goes into the IN list as given, so it must be a comma-separated list such as
    ''' "6005,6006".
    ''' </summary>
    Public Sub SetFilterParams(ByVal Year As Integer, ByVal Month As Integer, ByVal EventIDs As String, ByVal roundTime As Integer)

        If dv Is Nothing Then Exit Sub

        ROUND_MINUTES = roundTime

        Static sbFilterParams As New StringBuilder

        With sbFilterParams
            .Length = 0
            .AppendFormat(" イベントID IN({2}) AND 年 = {0} AND 月 = {1}", Year, Month, EventIDs)
            dv.RowFilter = .ToString
        End With

        RoundTimeCalculate(dv)
    End Sub

    Public Structure stCopyFormats
        Public StartFixTime, HHmm_Splitter As String
    End Structure

    Public ReadOnly Property OriginalTable() As DataTable
        Get
            Return dt
        End Get
    End Property

    Public Function CopyMonthDataText(ByVal yyyy As Integer, ByVal MM As Integer, ByVal stFmt As stCopyFormats) As String
        Dim dr As DataRow
        Dim sb As New StringBuilder
        Dim ht As New Hashtable,
            htEnd As New Hashtable
        Dim strLog, strBuf As String
        Dim strDate, strDayKey, strEnd As String

        Dim regex As New Regex("[0-9][0-9]:[0-9][0-9]")
        Dim HHmm_Splitter As String
        Dim strStartHHmm As String = stFmt.StartFixTime

        With sb
            .Length = 0
            .AppendFormat(" 年 = {0} AND 月 = {1} AND イベントID = {2}", yyyy, MM, 6005)

            ' When StartFixTime contains a dd:dd pattern anywhere, each day with a 6005 entry gets
            ' that fixed text as its start instead of the earliest rounded time.
            If regex.IsMatch(strStartHHmm) Then
                ' dt.Select runs once before the loop starts, so reusing sb for day keys inside
                ' the loop leaves the filter unaffected.
                For Each dr In dt.Select(.ToString)
                    .Length = 0
                    ' The day key joins year, month and day unpadded, e.g. 2024, 1 and 5 give
                    ' "202415", the same as the slash-free date built in the output loop.
                    .AppendFormat("{0}{1}{2}", dr.Item("年"), dr.Item("月"), dr.Item("日"))
                    ht.Item(.ToString) = strStartHHmm
                Next
            Else
                For Each dr In dt.Select(.ToString)
                    strBuf = dr.Item(COL_DEF(eCD.丸め時))
                    .Length = 0
                    .AppendFormat("{0}{1}{2}", dr.Item("年"), dr.Item("月"), dr.Item("日"))
                    If Not IsNothing(ht(.ToString)) Then
                        ' Zero-padded HH:mm text sorts like time, so the string comparison keeps
                        ' the earliest rounded start per day; the 6006 pass below keeps the
                        ' latest.
                        If CStr(ht(.ToString)) > strBuf Then
                            ht.Item(.ToString) = strBuf
                        End If
                    Else
                        ht.Item(.ToString) = strBuf
                    End If
                Next dr
            End If

            .Length = 0
            .AppendFormat(" 年 = {0} AND 月 = {1} AND イベントID = {2}", yyyy, MM, 6006)
            For Each dr In dt.Select(.ToString)
                strBuf = dr.Item(COL_DEF(eCD.丸め時))
                .Length = 0
                .AppendFormat("{0}{1}{2}", dr.Item("年"), dr.Item("月"), dr.Item("日"))
                If Not IsNothing(htEnd(.ToString)) Then
                    If CStr(htEnd(.ToString)) < strBuf Then
                        htEnd.Item(.ToString) = strBuf
                    End If
                Else
                    htEnd.Item(.ToString) = strBuf
                End If
            Next dr


            .Length = 0
            HHmm_Splitter = stFmt.HHmm_Splitter
            ' Every day of the month gets a line, with empty fields where no entry exists and ':'
            ' replaced by HHmm_Splitter.
            For dayCnt As Integer = 1 To Date.DaysInMonth(yyyy, MM)
                strDate = yyyy & "/" & MM & "/" & dayCnt
                strDayKey = strDate.Replace("/", "")
                strLog = NVL(ht(strDayKey), "").Replace(":", HHmm_Splitter)
                strEnd = NVL(htEnd(strDayKey), "").Replace(":", HHmm_Splitter)
                ' \t and \n are literal two-character markers here, since Visual Basic strings
                ' have no escapes; the final Replace turns them into a tab and CRLF.
                .AppendFormat("{0}\t{1}\t{2}\n", strDate, strLog, strEnd)
            Next dayCnt
        End With

        Return sb.Replace("\n", vbCrLf).Replace("\t", vbTab).ToString

    End Function

    Private Function NVL(ByVal Obj As Object, ByVal nullValue As String) As String
        If IsNothing(Obj) Then
            Return ""
        End If
        Return Obj
    End Function

    Private Function RoundTimeTrip(ByVal gDate As Date) As String
        Static sb As New StringBuilder
        Dim Hour, Minutes As Integer

        With sb

            .Length = 0
            Hour = Format(gDate, "HH")
            Minutes = Format(gDate, "mm")

            ' A result of 60 or more is carried: with a step of 21, 08:53 rounds to 09:03.
            Dim retMinutes As Integer = RoundTime(Minutes, ROUND_MINUTES)
            ' The hour is not wrapped: with a step of 15, 23:53 becomes "24:00".
            If retMinutes >= 60 Then
                Hour += 1
                Minutes = retMinutes - 60
            Else
                Minutes = retMinutes
            End If

            .AppendFormat("{0}:{1}", Hour.ToString.PadLeft(2, "0"), _
                                        Minutes.ToString.PadLeft(2, "0"))

            Return .ToString
        End With

    End Function

    ''' <summary>
    ''' Rounds half up to the nearest multiple of TimeSpan: with 15, 37 gives (37+7)\15*15 = 30 and
    ''' 38 gives 45; a TimeSpan of 0 throws DivideByZeroException.
    ''' </summary>
    Private Function RoundTime(ByVal Time As Integer, ByVal TimeSpan As Integer) As Integer
        Return ((Time + (TimeSpan \ 2)) \ TimeSpan) * TimeSpan
    End Function
End Class
