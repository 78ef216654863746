Imports System.Threading
Imports HRC200Device

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A socat pty pair, started once: the device stand-in serves one end in this process, and the
''' program's COM opens the other.
''' </summary>
Friend Module Bench
    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "hrc200-tests-" & Process.GetCurrentProcess().Id)
    Friend ReadOnly PortPath As String = Folder & "/port"
    Friend ReadOnly ModulePath As String = Folder & "/module"
    Private Socat As Process
    Private Served As Thread

    ''' <summary>Loads the stand-in with Lines and starts it, resets the program and opens COM at address 1.</summary>
    Friend Sub Start(ParamArray Lines() As String)
        If Socat Is Nothing Then
            IO.Directory.CreateDirectory(Folder)
            Socat = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & ModulePath & " pty,raw,echo=0,link=" & PortPath) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() Socat.Kill()
            Do Until IO.File.Exists(PortPath)
                Thread.Sleep(50)
            Loop
            SetInitvalue()
            fr = New frmConfig()
        End If
        Device.Load(Lines)
        SyncLock Device.Log
            Device.Log.Clear()
        End SyncLock
        If Served Is Nothing Then
            Served = New Thread(Sub() Device.Run(ModulePath)) With {.IsBackground = True}
            Served.Start()
            Thread.Sleep(300)
        End If
        WorkNum = 1
        ComCmd = New _ComCmd()
        Com_Err = False
        ModAddr = 1
        comFlag = 0
        If Not COM.IsOpen Then
            COM.PortName = PortPath
            COM.Open()
        End If
    End Sub

    Friend Sub StopDevice()
        Device.Halt()
        Served.Join()
        Served = Nothing
    End Sub

    Friend Function Log() As String()
        SyncLock Device.Log
            Return Device.Log.ToArray()
        End SyncLock
    End Function

    ''' <summary>Runs Action while a timer closes each message box it shows; gives their texts.</summary>
    Friend Function Answering(ByVal Action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Using t As New System.Windows.Forms.Timer With {.Interval = 100}
            AddHandler t.Tick,
                Sub()
                    For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToArray()
                        texts.Add(f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f))
                        f.Close()
                    Next
                End Sub
            t.Start()
            Action()
        End Using
        Return texts
    End Function
End Module
