Imports System.IO.Ports
Imports HRC200_M

Namespace Global.SmartGen.Common
    ''' <summary>
    ''' The serial line to the module, its Modbus RTU master, the pending commands of the polling
    ''' cycle and the texts in the three languages.
    ''' </summary>
    Public Module Common_HRC200
        Public COM As New SerialPort()
        Public _BaudRate As Integer = 9600
        Public _Parity As Parity = Parity.None
        ''' <summary>0-based: 0 one stop bit, 1 two.</summary>
        Public _StopBits As Integer = 0
        Public ModAddr As Byte = 1
        ''' <summary>Milliseconds a reply may take.</summary>
        Private Const ComTimeout As Integer = 500

        Public Structure _ComCmd
            Public RConfig As Boolean
            Public WConfig As Boolean
            Public RModeConfig As Boolean
            Public ReadMonitorData As Boolean
            Public ReadUcode As Boolean
            Public RemoteControl As Integer
            Public RData As Integer
            Public WriteJZData As Integer
        End Structure
        Public ComCmd As _ComCmd
        Public Enum _AlarmType
            NoAlarm
        End Enum
        Public AlarmType As _AlarmType
        Public Com_Err, Com_Refresh, Com_Hold As Boolean
        Public ModName As String = "HRC200"
        Public MonitorModel, MonitorVersion As UInt16
        Public ReadOrNot As Boolean
        ''' <summary>The configuration form: toggling Enabled shows or takes BigConfig_*.Value.</summary>
        Public fr As System.Windows.Forms.Form
        Public ProgressBar As New System.Windows.Forms.ProgressBar()
        Public BtnCancel As New System.Windows.Forms.Button()
        ''' <summary>0 simplified Chinese, 1 traditional Chinese, 2 English.</summary>
        Public Language As Integer = 0

        Public Sub SetMonitorName(ByVal Code As UInt16)
            MonitorModel = Code
        End Sub

        Public Sub debugPrint(ByVal Text As String, ByVal Flag As Boolean)
            Debug.WriteLine(Text)
        End Sub

        Public Function Cint16(ByVal Value As UInt16) As Short
            Return If(Value > 32767, CInt(Value) - 65536, Value)
        End Function

        Public Function CRC16(ByVal Data() As Byte, ByVal Count As Integer) As UInt16
            Dim crc As Integer = &HFFFF
            For i As Integer = 0 To Count - 1
                crc = crc Xor Data(i)
                For b As Integer = 1 To 8
                    crc = If((crc And 1) <> 0, (crc >> 1) Xor &HA001, crc >> 1)
                Next
            Next
            Return crc
        End Function

        ''' <summary>
        ''' One Modbus RTU request. Function 3 reads Num registers into InData from index Start,
        ''' in frames of at most 125 registers, moving ProgressBar from ProgressFrom to ProgressTo
        ''' (ProgressFrom -1 leaves it alone). Functions 5 and 6 write Num as the value and check the
        ''' echo. Address 0 is a broadcast, answered by nobody. False sets Com_Err.
        ''' </summary>
        Public Function ReadWriteData(ByVal Addr As Byte, ByVal Fun As Byte, ByVal Reg As Integer, ByVal Num As Integer, ByVal Start As Integer, ByVal ProgressFrom As Integer, ByVal ProgressTo As Integer) As Boolean
            Try
                If Fun <> 3 Then
                    Dim request() As Byte = Frame(Addr, Fun, Reg, Num)
                    Dim reply() As Byte = Transfer(request, 8)
                    If reply Is Nothing OrElse (Addr <> 0 AndAlso Not reply.SequenceEqual(request)) Then Return Failed()
                Else
                    If InData Is Nothing OrElse InData.Length < Start + Num Then ReDim Preserve InData(Start + Num - 1)
                    Dim done As Integer = 0
                    Do While done < Num
                        Dim n As Integer = Math.Min(125, Num - done)
                        Dim reply() As Byte = Transfer(Frame(Addr, 3, Reg + done, n), 5 + 2 * n)
                        If reply Is Nothing OrElse reply(2) <> 2 * n Then Return Failed()
                        For k As Integer = 0 To n - 1
                            InData(Start + done + k) = reply(3 + 2 * k) * 256 + reply(4 + 2 * k)
                        Next
                        done += n
                        If ProgressFrom >= 0 Then ProgressBar.Value = ProgressFrom + (ProgressTo - ProgressFrom) * done \ Num
                    Loop
                End If
                Com_Err = False
                Return True
            Catch ex As Exception
                debugPrint(ex.Message, False)
                Return Failed()
            End Try
        End Function

        Private Function Failed() As Boolean
            Com_Err = True
            Return False
        End Function

        Private Function Frame(ByVal Addr As Byte, ByVal Fun As Byte, ByVal Reg As Integer, ByVal Value As Integer) As Byte()
            Dim f() As Byte = {Addr, Fun, (Reg >> 8) And 255, Reg And 255, (Value >> 8) And 255, Value And 255, 0, 0}
            Dim crc As UInt16 = CRC16(f, 6)
            f(6) = crc And 255
            f(7) = crc >> 8
            Return f
        End Function

        ''' <summary>
        ''' Sends a request and gives the reply of Length bytes with a good CRC from the same address
        ''' and function, or Nothing: silence, a bad frame or an exception reply. A broadcast gives
        ''' the request back after a turnaround delay.
        ''' </summary>
        Private Function Transfer(ByVal Request() As Byte, ByVal Length As Integer) As Byte()
            COM.DiscardInBuffer()
            COM.Write(Request, 0, Request.Length)
            If Request(0) = 0 Then
                Threading.Thread.Sleep(100)
                Return Request
            End If
            Dim reply(Length - 1) As Byte
            Dim got As Integer = 0
            COM.ReadTimeout = ComTimeout
            Do While got < Length
                Try
                    got += COM.Read(reply, got, Length - got)
                Catch ex As TimeoutException
                    debugPrint("no reply", False)
                    Return Nothing
                End Try
                If got >= 5 AndAlso reply(1) = (Request(1) Or &H80) Then Length = 5
            Loop
            If CRC16(reply, Length - 2) <> reply(Length - 2) + reply(Length - 1) * 256 OrElse reply(0) <> Request(0) OrElse reply(1) <> Request(1) Then Return Nothing
            Return reply
        End Function

        Public Function GetDisplayStr(ByVal C() As String, ByVal TW() As String, ByVal E() As String, ByVal Index As Integer) As String
            Select Case Language
                Case 1
                    Return TW(Index)
                Case 2
                    Return E(Index)
                Case Else
                    Return C(Index)
            End Select
        End Function

        Public Enum info_Text
            提示
            读取数据失败
            读取配置完成
            写入数据失败
            模块配置写入完成
            遥控不使能
            遥调遥控不使能
        End Enum
        Private ReadOnly Info_C() As String = {"提示", "读取数据失败", "读取配置完成", "写入数据失败", "模块配置写入完成", "遥控不使能", "遥调遥控不使能"}
        Private ReadOnly Info_TW() As String = {"提示", "讀取數據失敗", "讀取配置完成", "寫入數據失敗", "模塊配置寫入完成", "遙控不使能", "遙調遙控不使能"}
        Private ReadOnly Info_E() As String = {"Information", "Read data failed", "Configuration read", "Write data failed", "Module configuration written", "Remote control disabled", "Remote adjust and control disabled"}

        Public Function Info(ByVal Text As info_Text) As String
            Return GetDisplayStr(Info_C, Info_TW, Info_E, Text)
        End Function

        ''' <summary>Shutdown causes, indexed by the low byte of an event record whose high byte is 1.</summary>
        Public ShutDown_C_real() As String = {"紧急停机", "超速停机", "欠速停机", "高水温停机", "排气压力高停机", "排气温度高停机", "低油压停机", "燃油位低停机"}
        Public ShutDown_TW_real() As String = {"緊急停機", "超速停機", "欠速停機", "高水溫停機", "排氣壓力高停機", "排氣溫度高停機", "低油壓停機", "燃油位低停機"}
        Public ShutDown_E_real() As String = {"Emergency Stop", "Over Speed", "Under Speed", "High Water Temp.", "High Discharge Pressure", "High Discharge Temp.", "Low Oil Pressure", "Low Fuel Level"}
    End Module
End Namespace
