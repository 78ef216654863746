Imports System.Drawing
Imports System.IO.Ports
Imports SmartGen.Common

''' <summary>
''' The main window: the program's serial port settings, the live values of the 1800 and 1900
''' blocks polled by Main_BigCycle, the language, ProgressBar and BtnCancel.
''' </summary>
Public Class frmMain
    Inherits Form

    Friend ReadOnly cboPort As New ComboBox()
    Private Shared ReadOnly Rates() As String = {"2400", "4800", "9600", "19200", "38400", "57600", "115200"}
    ''' <summary>
    ''' Shared with cboNewBaud, so a position means the same rate in both lists.
    ''' </summary>
    Friend ReadOnly cboBaud As ComboBox = List(Rates)
    ''' <summary>
    ''' Order matches the Parity enum values None 0, Odd 1, Even 2, so Settings_Changed can assign
    ''' SelectedIndex directly.
    ''' </summary>
    Friend ReadOnly cboParity As ComboBox = List("None", "Odd", "Even")
    ''' <summary>
    ''' Position 0 or 1 is the 0-based _StopBits value.
    ''' </summary>
    Friend ReadOnly cboStop As ComboBox = List("1", "2")
    ''' <summary>
    ''' 1 to 247 are the unicast Modbus addresses; 0, the broadcast, can't be chosen.
    ''' </summary>
    Friend ReadOnly numAddr As New NumericUpDown With {.Minimum = 1, .Maximum = 247, .Width = 50}
    ''' <summary>
    ''' Position is the Language code GetDisplayStr switches on.
    ''' </summary>
    Friend ReadOnly cboLanguage As ComboBox = List("简体中文", "繁體中文", "English")
    ' The module's own settings, broadcast by Main_BigCycle; codes are list positions.
    Friend ReadOnly numNewAddr As New NumericUpDown With {.Minimum = 1, .Maximum = 247, .Width = 50}
    Friend ReadOnly cboNewBaud As ComboBox = List(Rates)
    Friend ReadOnly cboNewParity As ComboBox = List("None", "Odd", "Even")
    Friend ReadOnly cboNewStop As ComboBox = List("1", "2")
    Friend WithEvents btnSetModule As New Button With {.Text = "Set module", .AutoSize = True}
    Friend WithEvents btnOpen As New Button With {.Text = "Open"}
    Friend ReadOnly lstData As New ListView With {.View = View.Details, .Dock = DockStyle.Fill, .FullRowSelect = True}
    Friend ReadOnly lblStatus As New Label With {.AutoSize = True}
    Friend ReadOnly Commands As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
    Friend WithEvents btnConfig As New Button With {.Text = "Config"}
    Friend WithEvents btnEvents As New Button With {.Text = "Event log"}
    Friend WithEvents tmrPoll As New Timer With {.Interval = 300}

    Public Sub New()
        Text = ModName
        ClientSize = New Size(760, 480)
        cboPort.Items.AddRange(SerialPort.GetPortNames())
        cboPort.Width = 140
        ' Set before the handlers are attached, so these don't call Settings_Changed; position 2
        ' is 9600, the default _BaudRate.
        cboBaud.SelectedIndex = 2
        cboNewBaud.SelectedIndex = 2
        cboLanguage.SelectedIndex = Language
        numAddr.Value = ModAddr
        For Each c As ComboBox In {cboBaud, cboParity, cboStop}
            AddHandler c.SelectedIndexChanged, AddressOf Settings_Changed
        Next
        AddHandler numAddr.ValueChanged, AddressOf Settings_Changed
        AddHandler cboLanguage.SelectedIndexChanged, AddressOf Language_Changed
        AddHandler BtnCancel.Click, AddressOf Cancel_Click

        Dim port As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        port.Controls.AddRange({New Label With {.Text = "Port", .AutoSize = True}, cboPort, cboBaud, cboParity, cboStop,
                                New Label With {.Text = "Address", .AutoSize = True}, numAddr, btnOpen, cboLanguage})
        lstData.Columns.Add("", 160)
        lstData.Columns.Add("", 100)
        ' Rows take the enum names before each 总数 member, JianKong rows first; ShowData fills them
        ' by the same indices, the 1900 rows offset by JianKong.总数.
        For Each name As String In [Enum].GetNames(GetType(JianKong)).Take(JianKong.总数).Concat([Enum].GetNames(GetType(JianKong1900)).Take(JianKong1900.总数))
            lstData.Items.Add(name).SubItems.Add("")
        Next
        Commands.Controls.AddRange({btnConfig, btnEvents})
        For n As Integer = 1 To 5
            Dim output As Integer = n
            ' Button n sets RemoteControl to n, 1 to 5; its text is the matching JianKong1900 name
            ' counted from 输出口1状态, with 状态 removed.
            Dim button As New Button With {.Text = [Enum].GetName(GetType(JianKong1900), JianKong1900.输出口1状态 + n - 1).Replace("状态", ""), .AutoSize = True}
            AddHandler button.Click, Sub() ComCmd.RemoteControl = output
            Commands.Controls.Add(button)
        Next
        Commands.Controls.AddRange({New Label With {.Text = "Module", .AutoSize = True}, numNewAddr, cboNewBaud, cboNewParity, cboNewStop, btnSetModule})
        Dim status As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        BtnCancel.Text = "Cancel"
        BtnCancel.Visible = False
        ProgressBar.Visible = False
        status.Controls.AddRange({lblStatus, ProgressBar, BtnCancel})
        ' lstData goes first so its Fill takes what is left after port, Commands and status dock;
        ' port, added after Commands, sits above it.
        Controls.AddRange({lstData, Commands, port, status})
    End Sub

    Private Shared Function List(ByVal ParamArray Items() As String) As ComboBox
        ' DropDownList allows only the listed items, and position 0 is preselected, so each list
        ' starts on a listed choice.
        Dim c As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 80}
        c.Items.AddRange(Items)
        c.SelectedIndex = 0
        Return c
    End Function

    Private Sub btnSetModule_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSetModule.Click
        ' Only stores the chosen settings; nothing is sent from this handler.
        WriteModaddr = numNewAddr.Value
        WriteBaudRate = cboNewBaud.SelectedIndex
        WriteParity = cboNewParity.SelectedIndex
        WriteStopBit = cboNewStop.SelectedIndex
    End Sub

    Private Sub Settings_Changed(ByVal sender As Object, ByVal e As EventArgs)
        ' CInt parses the rate text, which comes from Rates; COM itself is not touched here.
        _BaudRate = CInt(cboBaud.Text)
        _Parity = cboParity.SelectedIndex
        _StopBits = cboStop.SelectedIndex
        ModAddr = numAddr.Value
    End Sub

    Private Sub Language_Changed(ByVal sender As Object, ByVal e As EventArgs)
        Language = cboLanguage.SelectedIndex
        ' Redraws at once so the status text switches language without waiting for a tick.
        ShowData()
    End Sub

    Private Sub btnOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpen.Click
        ' Closing stops the timer first so no tick runs against the closed port.
        If COM.IsOpen Then
            tmrPoll.Stop()
            COM.Close()
            ComCmd.ReadMonitorData = False
            btnOpen.Text = "Open"
            Return
        End If
        Try
            COM.PortName = cboPort.Text
            COM.Open()
        Catch ex As Exception
            debugPrint(ex.Message, False)
            ' Failure leaves the timer stopped and shows the error text in red through ShowData.
            Com_Err = True
            ShowData()
            Return
        End Try
        ComCmd.ReadMonitorData = True
        btnOpen.Text = "Close"
        tmrPoll.Start()
    End Sub

    ''' <summary>One step of the cycle a tick; the timer waits while a step shows a message.</summary>
    Private Sub tmrPoll_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrPoll.Tick
        ' Stopping first means a slow cycle, or a message box it shows, can't be re-entered by
        ' later ticks; the next tick comes 300 ms after ShowData.
        tmrPoll.Stop()
        Main_BigCycle()
        ShowData()
        ' If the port was closed meanwhile, polling stays stopped.
        If COM.IsOpen Then tmrPoll.Start()
    End Sub

    Friend Sub ShowData()
        For i As Integer = 0 To JianKong.总数 - 1
            lstData.Items(i).SubItems(1).Text = RealTimeData(i)
        Next
        For i As Integer = 0 To JianKong1900.总数 - 1
            lstData.Items(JianKong.总数 + i).SubItems(1).Text = RealTimeData1900(i)
        Next
        ' Com_Err selects the failure text in red; otherwise the model and version in black.
        lblStatus.Text = If(Com_Err, Info(info_Text.读取数据失败), ModName & " " & MonitorModel & "  V" & MonitorVersion)
        lblStatus.ForeColor = If(Com_Err, Color.Red, Color.Black)
    End Sub

    Private Sub btnConfig_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnConfig.Click
        fr.Show()
    End Sub

    Private Sub btnEvents_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnEvents.Click
        ' A new window per click; each removes its module event handlers when closed.
        Call New frmMoreEvent().Show()
    End Sub

    Private Sub Cancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Drops both queued configuration commands and hides the button again.
        ComCmd.RConfig = False
        ComCmd.WConfig = False
        BtnCancel.Visible = False
    End Sub
End Class
