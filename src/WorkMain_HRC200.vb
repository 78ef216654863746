' Runs one tick of a polling state machine that talks to the device over the serial port COM, and
' is meant to be called over and over. Each call first advances WorkNum and re-applies the stored
' parity, baud rate and stop-bit settings to COM, then runs the Select case that matches WorkNum.
' Case 2 polls two real-time blocks and picks the next step from the ComCmd flags; Cases 3 to 6
' handle a mode-config request, a remote coil command, a full config read and a full config write.
' Any failed exchange sets WorkNum to 0, so the next call lands in Case 1, which clears all
' pending commands.
Option Explicit On
Imports SmartGen
Imports SmartGen.Common

Module WorkMain_HRC200
    ''' <summary>
    ''' Only Case 4 checks this: at 1 or 3 a remote-control command shows a message instead of being
    ''' sent, and 3 selects the other message text.
    ''' </summary>
    Public comFlag As UInt16 = 0

    ''' <summary>
    ''' WorkNum is incremented before the Select, so a case sets WorkNum to one less than the case
    ''' it wants next: Case 2 setting 4 runs Case 5 on the next call, and setting 0 runs Case 1. A
    ''' case that leaves WorkNum unchanged lets the calls walk on: after Case 3 they reach 4, 5 and
    ''' 6, each exiting unless its flag is set. Then 7 reaches Case Else, and the call after that
    ''' polls in Case 2 again.
    ''' </summary>
    Public Sub Main_BigCycle()
        Dim i As Integer
        '控制模块
        If WorkNum > 254 Then
            WorkNum = 0
        End If
        WorkNum = WorkNum + 1
        ' No case matches 9, so Case Else resets WorkNum to 1. While WriteJZData stays above 0,
        ' every call ends there and no other step runs.
        If ComCmd.WriteJZData > 0 Then
            WorkNum = 9
        End If

        ' The port settings are compared and re-applied on every call, so changes to _Parity,
        ' _BaudRate or _StopBits take effect on the next tick.
        If _Parity <> COM.Parity Then
            COM.Parity = _Parity
        End If
        If _BaudRate <> COM.BaudRate Then
            COM.BaudRate = _BaudRate
        End If
        ' The offset maps onto System.IO.Ports.StopBits, where None is 0: a stored 0 gives One and
        ' 1 gives Two.
        If _StopBits + 1 <> COM.StopBits Then
            COM.StopBits = CType(_StopBits + 1, System.IO.Ports.StopBits)
        End If
        Select Case WorkNum
            ' This is the reset step. It sets WorkNum to 12, so the next call reaches 13, which
            ' Case Else turns into 1, and the call after that polls in Case 2.
            Case 1
                ComCmd.RConfig = False
                ComCmd.WConfig = False
                ComCmd.RData = 0
                ComCmd.RemoteControl = 0
                AlarmType = _AlarmType.NoAlarm
                ProgressBar.Visible = False
                ProgressBar.Value = 0
                If Not Com_Err Then
                    Com_Refresh = True
                End If
                WorkNum = 12
            Case 2
                ' Each pending setting is written to device address 0 with function code 6. The
                ' request is cleared on success and on failure alike, so a failed write is not
                ' retried. A success sets WorkNum to 0, but that only holds if the polling below
                ' fails or exits early, because a successful poll overwrites WorkNum.
                If WriteModaddr > 0 Then
                    If Common_HRC200.ReadWriteData(0, 6, Addr_Config_Module + Config_Module.模块地址, WriteModaddr, 0, -1, 100) = True Then
                        WorkNum = 0
                        WriteModaddr = 0
                    Else
                        WriteModaddr = 0
                    End If
                End If
                If WriteBaudRate >= 0 Then
                    If Common_HRC200.ReadWriteData(0, 6, Addr_Config_Module + Config_Module.波特率, WriteBaudRate, 0, -1, 100) = True Then
                        WorkNum = 0
                        WriteBaudRate = -1
                    Else
                        WriteBaudRate = -1
                    End If
                End If
                If WriteParity >= 0 Then
                    If Common_HRC200.ReadWriteData(0, 6, Addr_Config_Module + Config_Module.奇偶校验位, WriteParity, 0, -1, 100) = True Then
                        WorkNum = 0
                        WriteParity = -1
                    Else
                        WriteParity = -1
                    End If
                End If

                If WriteStopBit >= 0 Then
                    If Common_HRC200.ReadWriteData(0, 6, Addr_Config_Module + Config_Module.停止位, WriteStopBit, 0, -1, 100) = True Then
                        WorkNum = 0
                        WriteStopBit = -1
                    Else
                        WriteStopBit = -1
                    End If
                End If
                ' Both blocks arrive in the shared InData buffer, so the 1800 block must be copied
                ' out before the 1900 read overwrites it.
                If Common_HRC200.ReadWriteData(ModAddr, 3, JianKongAddr1800, JianKong.总数, 0, -1, 100) = False Then
                    WorkNum = 0
                Else
                    For i = 0 To JianKong.总数 - 1
                        RealTimeData(i) = InData(i)
                    Next i
                    If Common_HRC200.ReadWriteData(ModAddr, 3, JianKongAddr1900, JianKong1900.总数, 0, -1, 100) = False Then
                        WorkNum = 0
                    Else
                        For i = 0 To JianKong1900.总数 - 1
                            RealTimeData1900(i) = InData(i)
                        Next i
                        SetMonitorName(RealTimeData(0))
                        MonitorVersion = RealTimeData(1)
                        ' When ReadMonitorData is False, WorkNum is left as it is. The next calls
                        ' then fall through Cases 3 to 6 in order, each acting only on its own
                        ' flag, instead of jumping straight to one.
                        If ComCmd.ReadMonitorData = False Then
                            Exit Select
                        End If
                        ' Once the count reaches 0 it is reset to 15, so the module, input and
                        ' output values are re-read on every 15th poll. Any failure there routes
                        ' the loop through Case 1.
                        ReadModdataCount -= 1
                        If ReadModdataCount <= 0 Then
                            ReadModdataCount = 15
                            debugPrint("#############################################################################开始读取监控配置", False)
                            If BigConfig_Module.ReadModValue() = False Then
                                WorkNum = 0
                                Exit Select
                            End If
                            If BigConfig_Input.ReadModValue() = False Then
                                WorkNum = 0
                                Exit Select
                            End If
                            If BigConfig_Output.ReadModValue() = False Then
                                WorkNum = 0
                                Exit Select
                            End If
                        End If

                        ' The order sets the priority when several requests are pending: mode
                        ' config, then remote control, read config, write config. Setting 1 leads
                        ' back to Case 2.
                        If ComCmd.RModeConfig = True Then
                            WorkNum = 2
                        ElseIf ComCmd.RemoteControl <> 0 Then
                            WorkNum = 3
                        ElseIf ComCmd.RConfig = True Then
                            WorkNum = 4
                        ElseIf ComCmd.WConfig = True Then
                            WorkNum = 5
                        Else
                            WorkNum = 1
                        End If
                    End If
                End If

            Case 3
                ' This case only clears the request. WorkNum stays 3, so the next call continues
                ' into Case 4.
                If ComCmd.RModeConfig = False Then
                    Exit Select
                End If
                ComCmd.RModeConfig = False
            Case 4
                If ComCmd.RemoteControl = 0 Then
                    Exit Select
                End If
                ' The command is dropped after the message, and RemoteControlFlag is still set to
                ' 1.
                If comFlag = 1 Or comFlag = 3 Then
                    MsgBox(Common_HRC200.Info(IIf(comFlag = 3, info_Text.遥调遥控不使能, info_Text.遥控不使能)), vbInformation, Common_HRC200.Info(info_Text.提示))
                    RemoteControlFlag = 1
                    ComCmd.RemoteControl = 0
                    Exit Select
                End If

                'control switch
                If RemoteControlFlag = 0 Then
                    ' The coil number is RemoteControl - 1, since 0 means no command. The value 0
                    ' is written only while RemoteControlFlag is 0. This case only ever sets the
                    ' flag to 1, so later commands write 65280 (0xFF00).
                    If Common_HRC200.ReadWriteData(ModAddr, 5, ComCmd.RemoteControl - 1, 0, 0, -1, 100) = False Then
                        WorkNum = 0
                        Exit Select
                    End If

                Else
                    If Common_HRC200.ReadWriteData(ModAddr, 5, ComCmd.RemoteControl - 1, 65280, 0, -1, 100) = False Then
                        WorkNum = 0
                        Exit Select
                    End If
                End If

                ' Clearing the command after a successful write makes it run once. After a failed
                ' write it stays set until Case 1 clears it.
                RemoteControlFlag = 1
                ComCmd.RemoteControl = 0
            Case 5
                If ComCmd.RConfig = False Then Exit Select
                ' While Com_Hold is set the read is skipped but RConfig stays True, so a later
                ' poll in Case 2 dispatches it again.
                If Com_Hold Then Exit Select
                ProgressBar.Value = 50
                ' The blocks are read in the order module, input, output, with the progress bar
                ' stepping 50, 80, 90, 100. Any failure clears RConfig, shows a read-failed
                ' message and sets WorkNum to 0.
                If BigConfig_Module.ReadConfig() = False Then
                    WorkNum = 0
                    ComCmd.RConfig = False
                    ProgressBar.Visible = False
                    MsgBox(Common_HRC200.Info(info_Text.读取数据失败), vbInformation, Common_HRC200.Info(info_Text.提示))
                    Exit Sub
                Else
                    ProgressBar.Value = 80
                End If
                'Input Config
                If BigConfig_Input.ReadConfig() = False Then
                    WorkNum = 0
                    ComCmd.RConfig = False
                    ProgressBar.Visible = False
                    MsgBox(Common_HRC200.Info(info_Text.读取数据失败), vbInformation, Common_HRC200.Info(info_Text.提示))
                    Exit Sub
                Else
                    ProgressBar.Value = 90
                End If
                'Output Config
                If BigConfig_Output.ReadConfig() = False Then
                    WorkNum = 0
                    ComCmd.RConfig = False
                    ProgressBar.Visible = False
                    MsgBox(Common_HRC200.Info(info_Text.读取数据失败), vbInformation, Common_HRC200.Info(info_Text.提示))
                    Exit Sub
                Else
                    ProgressBar.Value = 100
                End If
                ProgressBar.Visible = False
                ProgressBar.Value = 0
                ComCmd.RConfig = False
                ' Here fr.Enabled is toggled with ReadValueFlag True, whereas Case 6 toggles it
                ' with the flag False.
                ReadValueFlag = True
                fr.Enabled = False
                fr.Enabled = True
                ReadValueFlag = False
                frmMain.Text = ModName & "  V" & Application.ProductVersion
                ReadOrNot = True
                MsgBox(Common_HRC200.Info(info_Text.读取配置完成), vbInformation, Common_HRC200.Info(info_Text.提示))
            Case 6
                If ComCmd.WConfig = False Then
                    Exit Select
                End If
                If ComCmd.ReadUcode = True Then Exit Select
                ReadValueFlag = False
                fr.Enabled = False
                fr.Enabled = True
                ' The fr.Enabled toggle above runs before this check, so it happens even when the
                ' write is deferred.
                If Com_Hold Then Exit Select
                '写模块配置及控制配置
                ProgressBar.Visible = True
                ProgressBar.Value = 40
                BtnCancel.Visible = True

                ProgressBar.Visible = True
                ProgressBar.Value = 48

                ' ReadModValue is called on all three blocks first, then the blocks are written in
                ' reverse order: output, input, module. Each failure path clears WConfig, hides
                ' the progress bar and cancel button, calls RestoreInitPassword and sets WorkNum
                ' to 0.
                If BigConfig_Module.ReadModValue() = False Then
                    WorkNum = 0
                    ComCmd.WConfig = False
                    ProgressBar.Visible = False
                    BtnCancel.Visible = False
                    RestoreInitPassword()
                    MsgBox(Common_HRC200.Info(info_Text.写入数据失败), vbInformation, Common_HRC200.Info(info_Text.提示))
                    Exit Sub
                Else
                    ProgressBar.Value = 54
                End If
                If BigConfig_Input.ReadModValue() = False Then
                    WorkNum = 0
                    ComCmd.WConfig = False
                    ProgressBar.Visible = False
                    BtnCancel.Visible = False
                    RestoreInitPassword()
                    MsgBox(Common_HRC200.Info(info_Text.写入数据失败), vbInformation, Common_HRC200.Info(info_Text.提示))
                    Exit Sub
                Else
                    ProgressBar.Value = 56
                End If

                If BigConfig_Output.ReadModValue() = False Then
                    WorkNum = 0
                    ComCmd.WConfig = False
                    ProgressBar.Visible = False
                    BtnCancel.Visible = False
                    RestoreInitPassword()
                    MsgBox(Common_HRC200.Info(info_Text.写入数据失败), vbInformation, Common_HRC200.Info(info_Text.提示))
                    Exit Sub
                End If
                If BigConfig_Output.WriteConfig(61, 1) = False Then
                    WorkNum = 0
                    ComCmd.WConfig = False
                    ProgressBar.Visible = False
                    BtnCancel.Visible = False
                    RestoreInitPassword()
                    MsgBox(Common_HRC200.Info(info_Text.写入数据失败), vbInformation, Common_HRC200.Info(info_Text.提示))
                    Exit Sub
                End If
                If BigConfig_Input.WriteConfig(66, 1) = False Then
                    WorkNum = 0
                    ComCmd.WConfig = False
                    ProgressBar.Visible = False
                    BtnCancel.Visible = False
                    RestoreInitPassword()
                    MsgBox(Common_HRC200.Info(info_Text.写入数据失败), vbInformation, Common_HRC200.Info(info_Text.提示))
                    Exit Sub
                End If
                If BigConfig_Module.WriteConfig(67, 1) = False Then
                    WorkNum = 0
                    ComCmd.WConfig = False
                    ProgressBar.Visible = False
                    BtnCancel.Visible = False
                    RestoreInitPassword()
                    MsgBox(Common_HRC200.Info(info_Text.写入数据失败), vbInformation, Common_HRC200.Info(info_Text.提示))
                    Exit Sub
                End If

                ' On success RestoreInitPassword is not called and WorkNum stays 6, so the next
                ' call reaches Case Else and the one after polls in Case 2.
                ComCmd.WConfig = False
                ProgressBar.Visible = False
                BtnCancel.Visible = False
                MsgBox(Common_HRC200.Info(info_Text.模块配置写入完成), vbInformation, Common_HRC200.Info(info_Text.提示))
            Case Else
                ' This covers 7 to 255, including the 9 forced by WriteJZData and the 13 reached
                ' after Case 1.
                WorkNum = 1
        End Select
    End Sub
    ''' <summary>
    ''' Case 6 calls this on every failure path of a configuration write.
    ''' </summary>
    Public Sub RestoreInitPassword()
        IFWriteContrPassword = False

    End Sub


End Module
