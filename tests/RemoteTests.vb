Imports HRC200Device

''' <summary>Remote control of the outputs and the module's own communication settings.</summary>
Public Class RemoteTests
    <Fact>
    Public Sub Output_button_switches_the_output_on()
        Start("1900 1 0 0 0 0 0 0")
        ' Queues the monitor read so the cycles refresh the 1900 block after the output command.
        ComCmd.ReadMonitorData = True
        Using f As New frmMain()
            f.Show()
            ' Buttons are found by their text; the click only queues the command, and the six
            ' cycles below send it and read back the result.
            f.Commands.Controls.OfType(Of Button).First(Function(b) b.Text = "输出口2").PerformClick()
        End Using
        For i As Integer = 1 To 6
            Main_BigCycle()
        Next
        ' Output 2 is coil 1, switched on with 65280 and sent exactly once; the device then shows
        ' it in register 1903 and the read block, and RemoteControl returns to 0.
        Assert.Equal({"@1 fn 5 reg 1 = 65280"}, Log().Where(Function(l) l.Contains("fn 5")))
        Assert.Equal(1, Device.Regs(1903))
        Assert.Equal(1, RealTimeData1900(JianKong1900.输出口2状态))
        Assert.Equal(0, ComCmd.RemoteControl)
    End Sub

    <Fact>
    Public Sub Module_settings_are_broadcast_and_the_module_moves_to_its_new_address()
        Start("1800 200")
        Using f As New frmMain()
            f.Show()
            f.numNewAddr.Value = 5
            f.cboNewBaud.SelectedIndex = 3
            f.cboNewParity.SelectedIndex = 2
            f.cboNewStop.SelectedIndex = 1
            f.btnSetModule.PerformClick()
        End Using
        Main_BigCycle()
        ' The settings are broadcast in the order address, baud, parity, stop bits, so parity
        ' (1603) is written before stop bits (1602); the registers then hold 5, 3, 1, 2.
        Assert.Equal({"@0 fn 6 reg 1600 = 5", "@0 fn 6 reg 1601 = 3", "@0 fn 6 reg 1603 = 2", "@0 fn 6 reg 1602 = 1"}, Log().Where(Function(l) l.StartsWith("@0")))
        Assert.Equal(Of UShort)({5, 3, 1, 2}, Device.Regs.Skip(1600).Take(4))
        ' Once moved, the module no longer answers at address 1, so Com_Err is set; pointing
        ' ModAddr at 5 makes the next cycle succeed.
        Assert.True(Com_Err)
        Assert.Equal(-1, WriteBaudRate)
        ModAddr = 5
        WorkNum = 1
        Main_BigCycle()
        Assert.False(Com_Err)
    End Sub

    <Fact>
    Public Sub Remote_control_is_refused_while_comFlag_is_1_or_3()
        Start()
        ' For comFlag 1 and 3 a queued command 2 is refused with a different message for each flag
        ' and dropped, and nothing reaches the bus.
        For Each flag As UShort In {1, 3}
            comFlag = flag
            WorkNum = 3
            ComCmd.RemoteControl = 2
            Assert.Equal({Info(If(flag = 3, info_Text.遥调遥控不使能, info_Text.遥控不使能))}, Answering(AddressOf Main_BigCycle))
            Assert.Equal(0, ComCmd.RemoteControl)
        Next
        Assert.Empty(Log())
        comFlag = 0
    End Sub
End Class
