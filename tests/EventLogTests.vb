Imports System.Threading
Imports HRC200Device

''' <summary>The detailed event log: the window's list, samples and clear, and the reading rules.</summary>
Public Class EventLogTests
    ''' <summary>
    ''' Builds a register script whose first line puts Count and Index at 30000 and 30001, then one
    ''' line per record, 664 registers apart, so Count 3 gives records at 30002, 30666 and 31330,
    ''' the same layout as the window test's script.
    ''' </summary>
    Private Shared Function Records(ByVal Count As Integer, ByVal Index As Integer) As String()
        ' Record i is dated the (i + 1)th of December 2026.
        Return {"30000 " & Count & " " & Index}.Concat(Enumerable.Range(0, Count).Select(Function(i) (30002 + 664 * i) & " 0 0x0C1A " & (i + 1))).ToArray()
    End Function

    ''' <summary>
    ''' Returns record numbers in the order ReadMoreEventlog_Big leaves them, recovered from the day
    ''' in each EventDate: "2026-12-03" has day 3 from position 8 on, so it is record 2.
    ''' </summary>
    Private Shared Function Order(ByVal Count As Integer, ByVal Index As Integer) As Integer()
        Start(Records(Count, Index))
        Assert.True(ReadMoreEventlog_Big())
        Return MoreEventRecord_Big.Select(Function(r) CInt(r.EventDate.Substring(8)) - 1).ToArray()
    End Function

    <Fact>
    Public Sub Window_lists_shows_samples_and_clears()
        ' Count 3 and Index 0, three records at the 664-register spacing used by Records, and
        ' sample values written after the first record's header.
        Start("30000 3 0", "30002 0x0003 0x0C1A 0x090F 0x051E", "30006 1500 0xFFF6 200 0x7FFF 0x7FFE 80 125 50",
              "30017 0xFFFF 0xFFFF 0xFFFF 0xFFFF 0xFFFF 0xFFFF 0xFFFF 0xFFFF",
              "30666 0x0106 0x0C1A 0x0A0F", "31330 0x0200 0x0B19 0x1703 0x3B3B")
        Language = 2
        Using f As New frmMoreEvent()
            f.Show()
            f.btnRead.PerformClick()
            Assert.Equal({" |2025-11-03|23:59:59", "Low Oil Pressure|2026-12-15|10:00:00", "Remote Start|2026-12-15|09:30:05"},
                         f.lstEvents.Items.Cast(Of ListViewItem).Select(Function(i) String.Join("|", i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))))
            ' Selecting the last row fills the 60-row sample list; 0xFFF6 shows as -10, so that
            ' column is read as signed, and 125 shows as 12.5 under Battery.
            f.lstEvents.Items(2).Selected = True
            Assert.Equal(60, f.lstSamples.Items.Count)
            Assert.Equal({"1500", "-10", "200", "0", "0", "80", "12.5", "50"}, f.lstSamples.Items(0).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))
            Assert.Equal({"0", "0", "0", "0", "0", "0", "0.0", "0"}, f.lstSamples.Items(1).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text))
            Assert.Equal("Battery", f.lstSamples.Columns(6).Text)
            f.btnClear.PerformClick()
            ' The pause gives the clear time to reach the device before its registers 30000 and
            ' 30001 are checked.
            Thread.Sleep(100)
            Assert.Equal(Of UShort)({0, 0}, Device.Regs.Skip(30000).Take(2))
            Assert.Equal(0, f.lstEvents.Items.Count)
            ' With the device stopped, Read raises exactly one message, the 读取数据失败 info text,
            ' rather than an exception.
            StopDevice()
            Assert.Equal({Info(info_Text.读取数据失败)}, Answering(AddressOf f.btnRead.PerformClick))
            f.Close()
        End Using
        ' Restores Language 0 and a fresh device so later tests start from the defaults.
        Language = 0
        Start()
    End Sub

    <Fact>
    Public Sub Records_are_ordered_around_the_index()
        ' The expectations are newest first: with Count 6 and Index 2 the list begins at record 1
        ' and wraps round to record 5, while Index 0 simply reverses the records.
        Assert.Equal({2, 1, 0}, Order(3, 1))
        Assert.Equal({5, 4, 3, 2, 1, 0}, Order(6, 0))
        Assert.Equal({1, 0, 5, 4, 3, 2}, Order(6, 2))
        Assert.Equal({6, 5, 4, 3, 2, 1, 0}, Order(7, 0))
    End Sub

    <Fact>
    Public Sub Failed_reads_give_false()
        ' Both readers return False when nothing answers, the big read of the whole log and the
        ' small one for the record at 30002.
        Start(Records(2, 0))
        StopDevice()
        Assert.False(ReadMoreEventlog_Big())
        Assert.False(ReadMoreEventlog_Small(30002))
        Start()
    End Sub
End Class
