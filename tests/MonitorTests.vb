Imports System.Threading
Imports HRC200Device

''' <summary>The start, connecting, live monitoring, the language, and the Modbus master under them.</summary>
Public Class MonitorTests
    ''' <summary>
    ''' Two blocks for the monitor screen, six values from 1800 and seven from 1900, which together
    ''' make the 13 rows checked in the list.
    ''' </summary>
    Private ReadOnly Registers() As String = {"1800 200 105 100 2026 8 1", "1900 1 0 1 0 0 0 0"}

    ''' <summary>
    ''' Runs the Windows message loop in 20 ms steps until the condition holds or 5 seconds pass; it
    ''' never fails by itself, so a timeout shows up as the next assertion failing.
    ''' </summary>
    Private Shared Sub Pump(ByVal Until As Func(Of Boolean))
        Dim limit As Date = Now.AddSeconds(5)
        Do Until Until() OrElse Now > limit
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    <Fact>
    Public Sub Window_connects_and_shows_the_live_blocks()
        Start(Registers)
        ' Closing the shared port first lets the Open button start from the closed state.
        COM.Close()
        Using f As New frmMain()
            f.Show()
            ' A port name that cannot be opened leaves COM closed and puts the failure text in the
            ' status label.
            f.cboPort.Text = "/no/such/port"
            f.btnOpen.PerformClick()
            Assert.False(COM.IsOpen)
            Assert.Equal(Info(info_Text.读取数据失败), f.lblStatus.Text)

            f.cboPort.Text = PortPath
            f.btnOpen.PerformClick()
            ' The 1900 rows follow the JianKong.总数 rows of the 1800 block, so this waits until the
            ' first reading of output 1 has arrived.
            Pump(Function() f.lstData.Items(JianKong.总数 + JianKong1900.输出口1状态).SubItems(1).Text = "1")
            Assert.Equal({"200", "105", "100", "2026", "8", "1", "1", "0", "1", "0", "0", "0", "0"}, f.lstData.Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
            Assert.Equal("控制器型号", f.lstData.Items(0).Text)
            Assert.False(Com_Err)

            ' Nothing answers at address 2, so polling sets Com_Err and the status shows the
            ' failure text.
            f.numAddr.Value = 2
            Pump(Function() Com_Err)
            Assert.Equal(Info(info_Text.读取数据失败), f.lblStatus.Text)

            f.numAddr.Value = 1
            ' SelectedIndex 2 gives even parity and 1 gives two stop bits; back at address 1,
            ' polling works again with the port on those settings.
            f.cboParity.SelectedIndex = 2
            f.cboStop.SelectedIndex = 1
            Pump(Function() Not Com_Err)
            Assert.False(Com_Err)
            Assert.Equal(IO.Ports.Parity.Even, COM.Parity)
            Assert.Equal(IO.Ports.StopBits.Two, COM.StopBits)
            ' The second click closes the port again.
            f.btnOpen.PerformClick()
        End Using
        ' Puts the shared framing back to no parity and stop bits 0 so later Start calls use the
        ' default line settings.
        _Parity = IO.Ports.Parity.None
        _StopBits = 0
    End Sub

    <Fact>
    Public Sub Language_choice_switches_the_texts()
        Using f As New frmMain()
            ' Index 2 selects English, 1 traditional Chinese and 0 simplified Chinese, and both
            ' Info and GetDisplayStr follow the choice at once; entry 3 of the event tables is the
            ' remote start text in each language.
            f.cboLanguage.SelectedIndex = 2
            Assert.Equal("Information", Info(info_Text.提示))
            Assert.Equal("Remote Start", GetDisplayStr(MoreEvent_C, MoreEvent_TW, MoreEvent_E, 3))
            f.cboLanguage.SelectedIndex = 1
            Assert.Equal("遠程開機", GetDisplayStr(MoreEvent_C, MoreEvent_TW, MoreEvent_E, 3))
            f.cboLanguage.SelectedIndex = 0
            Assert.Equal("读取数据失败", Info(info_Text.读取数据失败))
        End Using
    End Sub

    <Fact>
    Public Sub Crc_is_the_Modbus_one()
        ' The standard Modbus CRC of the request 01 03 00 00 00 0A over its first 6 bytes; the low
        ' byte, C5, is the one sent first.
        Assert.Equal(&HCDC5US, CRC16({1, 3, 0, 0, 0, 10}, 6))
    End Sub

    <Fact>
    Public Sub Long_read_is_split_into_frames_and_placed_at_start()
        Start("30000 " & String.Join(" ", Enumerable.Range(1, 300)))
        ' 300 registers exceed the Modbus limit of 125 per read, so the master sends 125, 125 and
        ' 50 from successive start registers and stores all the values from InData index 5 on.
        Assert.True(ReadWriteData(1, 3, 30000, 300, 5, -1, 100))
        Assert.Equal(Enumerable.Range(1, 300).Select(Function(i) CUShort(i)), InData.Skip(5).Take(300))
        Assert.Equal({"@1 fn 3 reg 30000 x125", "@1 fn 3 reg 30125 x125", "@1 fn 3 reg 30250 x50"}, Log())
    End Sub

    <Fact>
    Public Sub Broadcast_awaits_no_reply()
        Start()
        ' Address 0 is a broadcast, so the write succeeds without waiting for an answer; the pause
        ' lets the device apply it before register 1605 is checked.
        Assert.True(ReadWriteData(0, 6, 1605, 33, 0, -1, 100))
        Thread.Sleep(100)
        Assert.Equal(33, Device.Regs(1605))
        Assert.Equal({"@0 fn 6 reg 1605 = 33"}, Log())
    End Sub

    <Fact>
    Public Sub Exception_reply_silence_and_bad_frames_fail()
        Start()
        ' Function 5 on coil 9 draws an exception reply, which counts as failure and sets Com_Err;
        ' the good read that follows clears it again.
        Assert.False(ReadWriteData(1, 5, 9, 65280, 0, -1, 100))
        Assert.True(Com_Err)
        Assert.True(ReadWriteData(1, 3, 1800, 1, 0, -1, 100))
        Assert.False(Com_Err)
        ' With the device stopped the same read gets no answer and fails.
        StopDevice()
        Assert.False(ReadWriteData(1, 3, 1800, 1, 0, -1, 100))
        Assert.True(Com_Err)
        ' A hand-built reply of one register holding 7, with its CRC appended low byte first, is
        ' accepted and lands at InData(0).
        Dim good() As Byte = {1, 3, 2, 0, 7, 0, 0}
        Dim crc As UInt16 = CRC16(good, 5)
        good(5) = crc And 255
        good(6) = crc >> 8
        Assert.True(Answered(good))
        Assert.Equal(7, InData(0))
        ' A flipped CRC bit, a reply from address 2 and one with function 4 are each rejected.
        For Each bad As Byte() In New Byte()() {New Byte() {1, 3, 2, 0, 7, good(5), good(6) Xor 1}, New Byte() {2, 3, 2, 0, 7, good(5), good(6)}, New Byte() {1, 4, 2, 0, 7, good(5), good(6)}}
            Assert.False(Answered(bad))
        Next
        Start()
    End Sub

    ''' <summary>With the stand-in stopped, answers one read of register 1800 with Reply.</summary>
    Private Shared Function Answered(ByVal Reply() As Byte) As Boolean
        ' Opens ModulePath while the device is stopped, so the reply comes from this method's
        ' thread instead.
        Using peer As New IO.Ports.SerialPort(ModulePath)
            peer.Open()
            Dim t As New Thread(
                Sub()
                    Dim request(7) As Byte, n As Integer
                    ' Read may return fewer bytes than asked, so the loop gathers the whole 8-byte
                    ' request before replying.
                    Do While n < 8
                        n += peer.Read(request, n, 8 - n)
                    Loop
                    peer.Write(Reply, 0, Reply.Length)
                End Sub)
            t.Start()
            Answered = ReadWriteData(1, 3, 1800, 1, 0, -1, 100)
            ' Joining before the port is disposed lets the reply finish writing.
            t.Join()
        End Using
    End Function

    <Fact>
    Public Sub Failed_poll_resets_the_cycle_and_drops_commands()
        Start(Registers)
        ' Nobody answers at address 9, so the first cycle fails and WorkNum is 0; the second fails
        ' again and drops the queued RConfig command, leaving WorkNum at 12.
        ModAddr = 9
        ComCmd.RConfig = True
        Main_BigCycle()
        Assert.Equal(0, WorkNum)
        Main_BigCycle()
        Assert.False(ComCmd.RConfig)
        Assert.Equal(12, WorkNum)
    End Sub
End Class
