' Stand-in for the module: a Modbus RTU slave on one end of a socat pty pair, with functions 3, 5
' and 6 on a register memory (unset registers read 0) loaded from a text file of
' "register value value ..." lines. It answers at the address in its register 1600 (1 when unset),
' takes broadcasts (address 0) without answering, and prints a line per request.
' Run: mono HRC200Device.exe PORT REGISTERS-FILE, with ../bin/ptyshim.so preloaded.
Imports System.Collections.Generic
Imports System.IO.Ports

Public Module Device
    Public Regs(65535) As UInt16
    ''' <summary>One line per request, also printed.</summary>
    Public ReadOnly Log As New List(Of String)
    Private Port As SerialPort
    Private Halting As Boolean

    Sub Main(ByVal args() As String)
        Load(IO.File.ReadAllLines(args(1)))
        Run(args(0))
    End Sub

    ''' <summary>Clears the memory, then sets from each "register value value ..." line.</summary>
    Public Sub Load(ByVal Lines As IEnumerable(Of String))
        Array.Clear(Regs, 0, Regs.Length)
        For Each line As String In Lines
            Dim w() As String = line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If w.Length = 0 OrElse w(0).StartsWith("#") Then Continue For
            For i As Integer = 1 To w.Length - 1
                Regs(CInt(w(0)) + i - 1) = Convert.ToUInt16(w(i), If(w(i).StartsWith("0x"), 16, 10))
            Next
        Next
    End Sub

    ''' <summary>Serves requests until Halt.</summary>
    Public Sub Run(ByVal PortName As String)
        Halting = False
        Port = New SerialPort(PortName) With {.ReadTimeout = 100}
        Port.Open()
        Dim buffer As New List(Of Byte)
        Dim chunk(299) As Byte
        Do Until Halting
            Try
                buffer.AddRange(chunk.Take(Port.Read(chunk, 0, chunk.Length)))
            Catch ex As TimeoutException
                Continue Do
            End Try
            Do While buffer.Count >= 8
                Dim request() As Byte = buffer.Take(8).ToArray()
                If Crc(request, 6) = request(6) + request(7) * 256 Then
                    buffer.RemoveRange(0, 8)
                    Serve(request)
                Else
                    buffer.RemoveAt(0)
                End If
            Loop
        Loop
        Port.Close()
    End Sub

    Public Sub Halt()
        Halting = True
    End Sub

    Private Sub Serve(ByVal f() As Byte)
        Dim addr As Byte = f(0), fn As Byte = f(1)
        Dim reg As Integer = f(2) * 256 + f(3), v As Integer = f(4) * 256 + f(5)
        Dim line As String = "@" & addr & " fn " & fn & " reg " & reg & If(fn = 3, " x" & v, " = " & v)
        Dim own As Integer = If(Regs(1600) = 0, 1, Regs(1600))
        Dim reply As New List(Of Byte) From {addr, fn}
        If addr <> 0 AndAlso addr <> own Then
            Note(line & " -> not mine")
            Return
        End If
        Select Case fn
            Case 3
                If v < 1 Or v > 125 Then
                    Exception(reply, 3)
                Else
                    reply.Add(2 * v)
                    For i As Integer = reg To reg + v - 1
                        reply.AddRange({Regs(i) >> 8, Regs(i) And 255})
                    Next
                End If
            Case 5
                If reg > 4 Or (v <> 0 And v <> &HFF00) Then
                    Exception(reply, 2)
                Else
                    Regs(1902 + reg) = If(v = 0, 0, 1)
                    reply.AddRange(f.Skip(2).Take(4))
                End If
            Case 6
                Regs(reg) = v
                reply.AddRange(f.Skip(2).Take(4))
            Case Else
                Exception(reply, 1)
        End Select
        Note(line & If(reply(1) > 127, " -> exception " & reply(2), ""))
        If addr = 0 Then Return
        Dim c As Integer = Crc(reply.ToArray(), reply.Count)
        reply.AddRange({c And 255, c >> 8})
        Port.Write(reply.ToArray(), 0, reply.Count)
    End Sub

    Private Sub Exception(ByVal Reply As List(Of Byte), ByVal Code As Byte)
        Reply(1) = Reply(1) Or &H80
        Reply.Add(Code)
    End Sub

    Private Sub Note(ByVal Line As String)
        SyncLock Log
            Log.Add(Line)
        End SyncLock
        Console.WriteLine(Line)
    End Sub

    Private Function Crc(ByVal Data() As Byte, ByVal Count As Integer) As Integer
        Dim c As Integer = &HFFFF
        For i As Integer = 0 To Count - 1
            c = c Xor Data(i)
            For b As Integer = 1 To 8
                c = If((c And 1) = 1, (c >> 1) Xor &HA001, c >> 1)
            Next
        Next
        Return c
    End Function
End Module
