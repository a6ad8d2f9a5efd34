Imports System.Threading

''' <summary>
''' The jobs of the two forms, driven through their own controls (the runner runs under Xvfb).
''' </summary>
Public Class FormTests

    ' V1: the splash runs on its own thread, CloseSplash closes it there, and a later ShowSplash
    ' starts a new one.
    <Fact>
    Public Sub CloseSplashClosesItAndLetsANewSplashStart()
        clsSplash.ShowSplash()
        Dim first As frmSplashWindow = clsSplash.Form
        Assert.NotNull(first)

        clsSplash.CloseSplash()

        Assert.Null(clsSplash.Form)
        Assert.True(SpinWait.SpinUntil(Function() first.IsDisposed, 5000))
        clsSplash.ShowSplash()
        Dim second As frmSplashWindow = clsSplash.Form
        Assert.NotSame(first, second)
        clsSplash.CloseSplash()
        Assert.True(SpinWait.SpinUntil(Function() second.IsDisposed, 5000))
    End Sub

    ' V3: 今月 after another month filters the current month, not the month shown before.
    <Fact>
    Public Sub CurrentMonthButtonFiltersTheCurrentMonth()
        TestLog.UseLog()
        Using frm As New frmEventLogView_DataGrid
            frm.Show()
            frm.cmdNextMM.PerformClick()
            frm.cmdNextMM.PerformClick()

            frm.cmdCurrentMM.PerformClick()

            Dim view As DataView = CType(frm.dgrid.DataSource, DataView)
            Assert.EndsWith("年 = " & Now.Year & " AND 月 = " & Now.Month, view.RowFilter)
        End Using
    End Sub

    ' V3 and V4: 前月 with start only shows the previous month's starts.
    <Fact>
    Public Sub PreviousMonthWithStartOnlyShowsItsStarts()
        TestLog.UseLog()
        Using frm As New frmEventLogView_DataGrid
            frm.Show()
            frm.dtpMM.Value = New Date(2026, 12, 15)

            frm.cmdPreMM.PerformClick()
            frm.rbtnStartOnly.Checked = True

            Dim view As DataView = CType(frm.dgrid.DataSource, DataView)
            Assert.Equal(3, view.Count)
            frm.rbtnBoth.Checked = True
            Assert.Equal(6, view.Count)
        End Using
    End Sub

End Class
