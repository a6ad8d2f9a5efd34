Public Class EventLogViewTests

    Private Shared Function Formats(ByVal fixTime As String, ByVal splitter As String) As clsEventLogView.stCopyFormats
        Dim f As New clsEventLogView.stCopyFormats
        f.StartFixTime = fixTime
        f.HHmm_Splitter = splitter
        Return f
    End Function

    ' V2: the displayed month's start and end rows, with 丸め時 rounded; reading again reloads them.
    <Fact>
    Public Sub MonthShowsItsStartAndEndRowsRounded()
        Dim elv As clsEventLogView = TestLog.Read()
        Assert.Equal(9, elv.OriginalTable.Rows.Count)

        elv.SetFilterParams(2026, 11, "6005,6006", 15)

        Assert.Equal("6005,6006,6005,6006,6006,6005", TestLog.Ids(elv))
        Assert.Equal("09:00", TestLog.Rounded(elv, "2026/11/02 08:53:10"))
        elv.EventLogRead()
        elv.SetFilterParams(2026, 11, "6005,6006", 15)
        Assert.Equal(9, elv.OriginalTable.Rows.Count)
        Assert.Equal(1, elv.OriginalTable.Rows(0)(clsEventLogView.COL_DEF(eCD.登録順番)))
        Assert.Equal("6005,6006,6005,6006,6006,6005", TestLog.Ids(elv))
    End Sub

    ' V5: other start and end IDs.
    <Fact>
    Public Sub IdFilterKeepsOnlyTheGivenIds()
        Dim elv As clsEventLogView = TestLog.Read()
        elv.SetFilterParams(2026, 11, "7036", 15)
        Assert.Equal("7036", TestLog.Ids(elv))
    End Sub

    ' V6: a later filter with another step rounds again, here with a step that does not divide 60,
    ' so minute 53 rounds to 63 and is carried into the hour.
    <Fact>
    Public Sub NewRoundingStepRoundsAgainAndCarriesPastTheHour()
        Dim elv As clsEventLogView = TestLog.Read()
        elv.SetFilterParams(2026, 11, "6005,6006", 15)
        elv.SetFilterParams(2026, 11, "6005,6006", 21)
        Assert.Equal("09:03", TestLog.Rounded(elv, "2026/11/02 08:53:10"))
    End Sub

    ' V7: one line per day of the month, the earliest start and the latest end, here with Tab as
    ' the separator.
    <Fact>
    Public Sub CopyGivesEachDayItsEarliestStartAndLatestEnd()
        Dim splitter As String = vbTab
        Dim elv As clsEventLogView = TestLog.Read()
        elv.SetFilterParams(2026, 11, "6005,6006", 15)

        Dim lines As String() = elv.CopyMonthDataText(2026, 11, Formats("", splitter)).Split({vbCrLf}, StringSplitOptions.None)

        ' 30 days and the empty string after the last CRLF.
        Assert.Equal(31, lines.Length)
        Assert.Equal("2026/11/1" & vbTab & vbTab, lines(0))
        Assert.Equal("2026/11/2" & vbTab & "09" & splitter & "00" & vbTab & "17" & splitter & "45", lines(1))
        Assert.Equal("2026/11/4" & vbTab & vbTab & "18" & splitter & "15", lines(3))
        Assert.Equal("2026/11/5" & vbTab & "08" & splitter & "00" & vbTab, lines(4))
    End Sub

    ' V7 with 開始時刻を揃える: the fixed time replaces the start only on days that have one.
    <Fact>
    Public Sub FixedStartTimeOnlyOnDaysWithAStart()
        Dim elv As clsEventLogView = TestLog.Read()
        elv.SetFilterParams(2026, 11, "6005,6006", 15)

        Dim lines As String() = elv.CopyMonthDataText(2026, 11, Formats("09:30", ":")).Split({vbCrLf}, StringSplitOptions.None)

        Assert.Equal("2026/11/2" & vbTab & "09:30" & vbTab & "17:45", lines(1))
        Assert.Equal("2026/11/3" & vbTab & vbTab, lines(2))
        Assert.Equal("2026/11/4" & vbTab & vbTab & "18:15", lines(3))
        Assert.Equal("2026/11/5" & vbTab & "09:30" & vbTab, lines(4))
    End Sub

End Class
