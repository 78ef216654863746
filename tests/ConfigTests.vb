''' <summary>Reading, writing and re-reading the configuration blocks through Main_BigCycle and fr.</summary>
Public Class ConfigTests
    Private Shared Function Poll(ByVal Cmd As Action) As List(Of String)
        Start("1800 200 105", "1500 7 8 9 10 11", "1600 1 2 0 0 3 21 22 23 24 25 1 0 1 0 1", "1700 4 5")
        ComCmd.ReadMonitorData = True
        Cmd()
        ' Two cycles per command, with every message box closed and its text returned.
        Return Answering(Sub()
                             Main_BigCycle()
                             Main_BigCycle()
                         End Sub)
    End Function

    <Fact>
    Public Sub Read_shows_the_module_values_in_the_form()
        Dim messages As List(Of String) = Poll(Sub() ComCmd.RConfig = True)
        Assert.Equal({Info(info_Text.读取配置完成)}, messages)
        ' Field order follows the 1600 block (15 registers), then 1700 (2), then 1500 (5).
        Assert.Equal({1, 2, 0, 0, 3, 21, 22, 23, 24, 25, 1, 0, 1, 0, 1, 4, 5, 7, 8, 9, 10, 11}, DirectCast(fr, frmConfig).Fields.Select(Function(f) CInt(f.Value)))
        Assert.False(ComCmd.RConfig)
    End Sub

    <Fact>
    Public Sub Write_sends_only_the_changed_fields()
        Poll(Sub() ComCmd.RConfig = True)
        Dim fields As List(Of NumericUpDown) = DirectCast(fr, frmConfig).Fields
        fields(5).Value = 30
        fields(18).Value = 12
        Dim messages As List(Of String) = Poll(Sub() ComCmd.WConfig = True)
        Assert.Equal({Info(info_Text.模块配置写入完成)}, messages)
        ' Field 5 is register 1600+5 = 1605; field 18 is 1500+(18-17) = 1501, written first
        ' because the 1500 block goes before 1600.
        Assert.Equal({"@1 fn 6 reg 1501 = 12", "@1 fn 6 reg 1605 = 30"}, Log().Where(Function(l) l.Contains("fn 6")))
        Assert.Equal(30, HRC200Device.Device.Regs(1605))
    End Sub

    <Fact>
    Public Sub Failed_read_or_write_resets_the_cycle_and_drops_the_command()
        Start()
        StopDevice()
        WorkNum = 4
        ComCmd.RConfig = True
        Assert.Equal({Info(info_Text.读取数据失败)}, Answering(AddressOf Main_BigCycle))
        Assert.Equal(0, WorkNum)
        Assert.False(ComCmd.RConfig)
        WorkNum = 5
        ComCmd.WConfig = True
        Assert.Equal({Info(info_Text.写入数据失败)}, Answering(AddressOf Main_BigCycle))
        Assert.Equal(0, WorkNum)
        Assert.False(ComCmd.WConfig)
        Start()
    End Sub

    <Fact>
    Public Sub Polling_rereads_the_blocks_every_15_polls()
        Start("1800 200")
        ComCmd.ReadMonitorData = True
        ReadModdataCount = 15
        For i As Integer = 1 To 30
            Main_BigCycle()
        Next
        ' Starting ReadModdataCount at 15, thirty cycles must read the 1600 block exactly twice.
        Assert.Equal(2, Log().Count(Function(l) l.Contains("reg 1600")))
    End Sub
End Class
