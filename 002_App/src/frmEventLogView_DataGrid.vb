''' <summary>
''' Lets the user browse the event log one month at a time in a DataGrid and copy that month's text
''' to the clipboard. Form load reads the log into the clsEventLogView instance, binds the grid to
''' its filtered view, styles the columns and checks rbtnBoth, which applies the first filter. After
''' that, the month pickers, radio buttons, ID spinners and rounding controls each end in
''' RowFilterRefresh, which passes the current year, month, ID list and minutes to SetFilterParams.
''' The two date pickers are bound to each other, so either one moves both.
''' </summary>
Public Class frmEventLogView_DataGrid

    ''' <summary>
    ''' Holds the loaded log, the Start_ID and End_ID values and the filtered view the grid shows;
    ''' every handler below works through this one instance.
    ''' </summary>
    Private ELV As New clsEventLogView

    ''' <summary>
    ''' Only dtpYYYY raises this, but the binding set in Load copies any dtpMM change into dtpYYYY,
    ''' so the month buttons reach the filter here too.
    ''' </summary>
    Private Sub dtpYm_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dtpYYYY.ValueChanged
        RowFilterRefresh()

    End Sub

    Private Sub cmdCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCopy.Click

        Dim strCopy As String
        Dim Formats As New clsEventLogView.stCopyFormats

        If chkTime.Checked Then
            Formats.StartFixTime = Format(dtpHHmm.Value, "HH:mm")
        Else
            Formats.StartFixTime = ""
        End If

        ' The splitter goes into Formats.HHmm_Splitter: a tab when rbtnColon2Tab is checked,
        ' otherwise whatever text the user typed.
        If rbtnColon2Tab.Checked Then
            Formats.HHmm_Splitter = vbTab
        Else
            Formats.HHmm_Splitter = txtSplitString.Text
        End If
        ' Year and month both come from dtpYYYY; the ID radio buttons and rounding settings are
        ' not passed to this call.
        strCopy = ELV.CopyMonthDataText(dtpYYYY.Value.Year, dtpYYYY.Value.Month, Formats)

        Clipboard.SetDataObject(strCopy)

        MessageBox.Show("クリップボードへコピーしました。" & vbCrLf & _
                        "メモ帳や、Excelなどに貼り付けてください", _
                        "イベントログ取得ツール", _
                        MessageBoxButtons.OK, _
                        MessageBoxIcon.Information _
                        )
    End Sub

    Private Sub frmEventLogView_DataGrid_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitEventLogView()
        ' These two bindings together keep dtpMM and dtpYYYY on the same value whichever one the
        ' user changes.
        Me.dtpMM.DataBindings.Add("Value", Me.dtpYYYY, "Value")
        Me.dtpYYYY.DataBindings.Add("Value", Me.dtpMM, "Value")
        ' numMinutes is enabled only while chkRound is checked.
        Me.numMinutes.DataBindings.Add("Enabled", Me.chkRound, "Checked")
    End Sub

    Private Sub InitEventLogView()
        Call ELV.EventLogRead()

        ' Under Mono the splash thread's message loop reads the X events of every window while it
        ' holds the X11 driver's XlibLock. Binding and filtering scroll the grid, and each scroll
        ' waits for its NoExpose event; if the splash loop takes that event first, the wait never
        ' ends. Holding the same lock keeps the splash loop out until the grid is loaded.
        SyncLock XlibLock()
            With Me
                .dgrid.DataSource = ELV.FilteredDataView

                ' Checking rbtnBoth raises its CheckedChanged, which applies the first filter
                ' through RefreshFilter; if it were already checked, no event would fire and no
                ' filter would be set here.
                .rbtnBoth.Checked = True

                ' This runs after DataSource is set, because the column styles it adjusts come
                ' from the table style that it maps to the bound table's name.
                FitSizeDataGrid(dgrid)

                .Activate()
            End With
        End SyncLock

    End Sub

    ''' <summary>
    ''' Mono's XplatUIX11.XlibLock, found by reflection as it is private, or the form itself where
    ''' there is no such lock, as on Windows.
    ''' </summary>
    Private Function XlibLock() As Object
        Dim x11 As Type
        Dim field As Reflection.FieldInfo = Nothing
        Dim lockObject As Object = Nothing

        ' Assembly.GetType returns Nothing when the assembly has no such type, and then the form
        ' itself is used as the lock.
        x11 = GetType(Form).Assembly.GetType("System.Windows.Forms.XplatUIX11")
        If Not x11 Is Nothing Then
            field = x11.GetField("XlibLock", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        End If
        If Not field Is Nothing Then
            lockObject = field.GetValue(Nothing)
        End If
        If lockObject Is Nothing Then
            lockObject = Me
        End If
        Return lockObject
    End Function

    Private Sub RowFilterRefresh()

        ' A Static local is initialised only once. Each Case below reassigns it, so the initial
        ' value is kept only while no radio button is checked.
        Static strID As String = ELV.Start_ID & "," & ELV.End_ID

        ' The first checked button wins. With Start_ID 10 and End_ID 20 the list is "10,20" for
        ' rbtnBoth, "10" for rbtnStartOnly and "20" for rbtnEndOnly.
        Select Case True
            Case rbtnBoth.Checked
                strID = ELV.Start_ID.ToString & "," & ELV.End_ID.ToString
            Case rbtnStartOnly.Checked
                strID = ELV.Start_ID.ToString
            Case rbtnEndOnly.Checked
                strID = ELV.End_ID.ToString
        End Select

        Call ELV.SetFilterParams(dtpYYYY.Value.Year, dtpMM.Value.Month, strID, numMinutes.Value)

    End Sub

    Private Sub rbtnBoth_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtnBoth.CheckedChanged
        Call RefreshFilter(sender)
    End Sub

    Private Sub rbtnStartOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtnStartOnly.CheckedChanged
        Call RefreshFilter(sender)
    End Sub

    Private Sub rbtnEndOnly_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbtnEndOnly.CheckedChanged
        Call RefreshFilter(sender)
    End Sub

    ''' <summary>
    ''' Switching buttons raises CheckedChanged on both the button being cleared and the one being
    ''' set; only the newly checked one refreshes, so a switch filters once.
    ''' </summary>
    Private Sub RefreshFilter(ByVal sender As Object)

        If CType(sender, RadioButton).Checked = True Then
            Call RowFilterRefresh()
        End If
    End Sub

    ''' <summary>
    ''' Adds one table style mapped to the source table's name, then gives eight columns, looked up
    ''' by their COL_DEF names, a fixed width and centred text. Adding a second style with the same
    ''' mapping name raises an exception, so this runs once.
    ''' </summary>
    Private Sub FitSizeDataGrid(ByVal dgrid As DataGrid)
        Dim dgtableStyle As New DataGridTableStyle
        Dim Name As String

        Name = ELV.OriginalTable.TableName

        dgtableStyle.MappingName = Name

        With Me.dgrid.TableStyles
            .Add(dgtableStyle)
        End With

        With Me.dgrid.TableStyles(Name).GridColumnStyles(clsEventLogView.COL_DEF(eCD.登録順番))
            .Width = 70
            .Alignment = HorizontalAlignment.Center
        End With
        With Me.dgrid.TableStyles(Name).GridColumnStyles(clsEventLogView.COL_DEF(eCD.生成時刻))
            .Width = 165
            .Alignment = HorizontalAlignment.Center
        End With
        With Me.dgrid.TableStyles(Name).GridColumnStyles(clsEventLogView.COL_DEF(eCD.イベントID))
            .Width = 90
            .Alignment = HorizontalAlignment.Center
        End With
        With Me.dgrid.TableStyles(Name).GridColumnStyles(clsEventLogView.COL_DEF(eCD.年))
            .Width = 65
            .Alignment = HorizontalAlignment.Center
        End With
        With Me.dgrid.TableStyles(Name).GridColumnStyles(clsEventLogView.COL_DEF(eCD.月))
            .Width = 35
            .Alignment = HorizontalAlignment.Center
        End With
        With Me.dgrid.TableStyles(Name).GridColumnStyles(clsEventLogView.COL_DEF(eCD.日))
            .Width = 35
            .Alignment = HorizontalAlignment.Center
        End With
        With Me.dgrid.TableStyles(Name).GridColumnStyles(clsEventLogView.COL_DEF(eCD.時))
            .Width = 80
            .Alignment = HorizontalAlignment.Center
        End With
        With Me.dgrid.TableStyles(Name).GridColumnStyles(clsEventLogView.COL_DEF(eCD.丸め時))
            .Width = 80
            .Alignment = HorizontalAlignment.Center
        End With

    End Sub

    Private Sub cmdCurrentMM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCurrentMM.Click
        ' Set through dtpMM like 前月 and 次月: the filter refreshes when the binding moves dtpYYYY,
        ' by which time dtpMM already holds the new month.
        Me.dtpMM.Value = Now
    End Sub

    Private Sub cmdNextMM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNextMM.Click
        ' AddMonths clamps the day, so for example 31 January plus one month becomes the last day
        ' of February.
        Me.dtpMM.Value = Me.dtpMM.Value.AddMonths(1)
    End Sub

    Private Sub cmdPreMM_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPreMM.Click
        Me.dtpMM.Value = Me.dtpMM.Value.AddMonths(-1)
    End Sub

    ''' <summary>
    ''' Changing numMinutes also raises its ValueChanged, which refreshes the filter on its own, so
    ''' a toggle can refresh twice; if the value is already 1 or 15, only the call below runs.
    ''' </summary>
    Private Sub chkRound_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkRound.CheckedChanged
        If chkRound.Checked = False Then
            Me.numMinutes.Value = 1
        Else
            Me.numMinutes.Value = 15
        End If
        Call RowFilterRefresh()
    End Sub

    Private Sub numStartID_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numStartID.ValueChanged
        ELV.Start_ID = numStartID.Value
        Call RowFilterRefresh()
    End Sub

    ''' <summary>
    ''' This also handles numMinutes. End_ID is simply reassigned from numEndID, and the refresh
    ''' picks up the new minute count.
    ''' </summary>
    Private Sub numEndID_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numEndID.ValueChanged, numMinutes.ValueChanged
        ELV.End_ID = numEndID.Value
        Call RowFilterRefresh()
    End Sub
End Class
