' Reads and clears the device's extended event log at two levels. ReadMoreEventlog_Big reads the
' record count and first index at MoreEventAddr, then each record's 4-word header, decodes type,
' date and time into MoreEventRecord_Big, and reorders the array. Each entry keeps its record's
' start in MoreEvent_SmallAddr, the address ReadMoreEventlog_Small takes to read that record's 60
' samples into MoreEventRecord_Small. Both share ProgressBar and the InData buffer filled by
' ReadWriteData.
Imports SmartGen.Common

Module Mod_MoreEvent
    Public selectID As Integer
    Public MoreEventRecord_SmallAddr As UInt32
    Public Const MoreEventAddr As UInt32 = 30000
    Public MoreEventRecord_Big() As _MoreEventRecord_Big
    Public MoreEventRecord_Small() As _MoreEventRecord_Small
    Structure _MoreEventRecord_Big
        Public EventType As String
        Public EventDate As String
        Public EventTime As String
        Public MoreEvent_SmallAddr As UInt32
    End Structure
    ''' <summary>
    ''' Word order of a record header; 总数 (4) is both the words read per header and the offset
    ''' ReadMoreEventlog_Small adds to skip them.
    ''' </summary>
    Enum enum_MoreEventRecord_Big
        事件
        年月
        日时
        分秒
        总数
    End Enum

    Structure _MoreEventRecord_Small
        Public 转速 As String
        Public 水温 As String
        Public 排压 As String
        Public 排温 As String
        Public 油压 As String
        Public 燃油位 As String
        Public 电池 As String
        Public 加载 As String
    End Structure
    ''' <summary>
    ''' Word order of one sample; 总数 is 11, so each sample spans 11 words, and the three reserved
    ''' words are read but not decoded.
    ''' </summary>
    Public Enum enum_MoreEventRecord_Small
        转速
        水温
        排压
        排温
        油压
        燃油位
        电池
        加载
        保留1
        保留2
        保留3
        总数
    End Enum

    ''' <summary>
    ''' Indexed by the low byte of the event word when its high byte is 0; the three language tables
    ''' must keep the same 9 entries in the same order.
    ''' </summary>
    Public MoreEvent_C() As String = {"手动开机", "手动停机", "自动停机", "远程开机", "调度开机", "保留", "远程停机", "保留", "保留"}
    Public MoreEvent_TW() As String = {"手動開機", "手動停機", "自動停機", "遠程開機", "調度開機", "保留", "遠程停機", "保留", "保留"}
    Public MoreEvent_E() As String = {"Manual Start", "Manual Stop", "Auto Stop", "Remote Start", "Scheduled Run", "Reserved", "Remote Stop", "Reserved", "Reserved"}
    ''' <summary>
    ''' Labels for the eight decoded sample fields, in the same order as _MoreEventRecord_Small.
    ''' </summary>
    Public Display_Item_C() As String = {"转速", "水温", "排气压力", "排气温度", "油压", "燃油位", "电池电压", "加载"}
    Public Display_Item_TW() As String = {"轉速", "水溫", "排氣壓力", "排氣溫度", "油壓", "燃油位", "電池電壓", "加載"}
    Public Display_Item_E() As String = {"Speed", "Temp.", "Discharge Pressure", "Discharge Temp", "Oil Press", "Fuel Level", "Battery", "Load"}
    Public Event ReadMoreOverEvent_Big()
    Public Event Clear_MoreEvent()
    Public Function ReadMoreEventlog_Big() As Boolean
        ' 664 words per record: the 4-word header plus 60 samples of 11 words, the span
        ' ReadMoreEventlog_Small reads.
        Dim RecordSize As Integer = 664
        Dim EventLogNum, Event_FirstNum As Short
        Dim StartAddr As Integer
        Dim TempData, EventGroup, EventIndex As UInt16
        Try
            ProgressBar.Value = 20
            ' Reads the two log header words: InData(0) is the number of records and InData(1) the
            ' index the reordering below splits at.
            If Not ReadWriteData(ModAddr, 3, MoreEventAddr, 2, 0, -1, 100) Then
                ReadMoreEventlog_Big = False
                Exit Function
            End If
            ProgressBar.Value = 40
            EventLogNum = InData(0)
            Event_FirstNum = InData(1)
            ' With no records the array becomes empty and the function reports success; the
            ' Finally block still raises ReadMoreOverEvent_Big, as it does after every failure.
            If EventLogNum = 0 Then
                ReDim MoreEventRecord_Big(-1)
                ReadMoreEventlog_Big = True
                Exit Function
            Else
                ReDim MoreEventRecord_Big(EventLogNum - 1)
            End If
            For i As Short = 0 To EventLogNum - 1
                ' Records start 2 words past MoreEventAddr, after the count and index words;
                ' record 3, for example, starts at 30000 + 2 + 664 * 3 = 31994.
                StartAddr = MoreEventAddr + 2 + (RecordSize * i)
                If Not ReadWriteData(ModAddr, 3, StartAddr, enum_MoreEventRecord_Big.总数, 0, -1, 100) Then
                    ReadMoreEventlog_Big = False
                    Exit Function
                End If
                ' Multiplication binds before integer division, so with 10 records the bar reaches
                ' 40 + 250 \ 10 = 65 after the fifth and 90 after the last.
                ProgressBar.Value = 40 + 50 * (i + 1) \ EventLogNum
                TempData = InData(0)
                ' The high byte selects the table and the low byte the entry: a word of &H0103
                ' gives group 1, index 3, looked up in the ShutDown_*_real tables.
                EventGroup = TempData >> 8 '高八位
                EventIndex = TempData Mod 256 '低八位
                Select Case EventGroup
                    Case 0 '开关机

                       MoreEventRecord_Big(i).EventType = GetDisplayStr(MoreEvent_C, MoreEvent_TW, MoreEvent_E, EventIndex)
                    Case 1 '关机
                        MoreEventRecord_Big(i).EventType = GetDisplayStr(ShutDown_C_real, ShutDown_TW_real, ShutDown_E_real, EventIndex)
                    Case Else
                        MoreEventRecord_Big(i).EventType = " "
                End Select
                ' Each date and time word packs two fields, low byte first: word 1 holds the
                ' two-digit year (prefixed with 20) then the month, word 2 the day then the hour,
                ' and word 3 the minutes then the seconds.
                MoreEventRecord_Big(i).EventDate = "20" + Right(Format(InData(1) Mod 256, "00"), 2) + "-" + Right(Format(InData(1) >> 8, "00"), 2) + "-" + Right(Format(InData(2) Mod 256, "00"), 2)
                MoreEventRecord_Big(i).EventTime = Format(InData(2) >> 8, "00") + ":" + Format(InData(3) Mod 256, "00") + ":" + Format(InData(3) >> 8, "00")
                ' Stores the record's start, not its first sample; ReadMoreEventlog_Small adds the
                ' header length itself.
                MoreEventRecord_Big(i).MoreEvent_SmallAddr = StartAddr
            Next
            ProgressBar.Value = 95
            ' With fewer than 5 records, or an index of 0, the whole list is flipped; otherwise
            ' the runs before and from Event_FirstNum are flipped separately, so with 6 records
            ' and index 2, order 0..5 becomes 1, 0, 5, 4, 3, 2.
            If EventLogNum < 5 Then
                Array.Reverse(MoreEventRecord_Big)
            Else
                If Event_FirstNum = 0 Then
                    Array.Reverse(MoreEventRecord_Big)
                Else
                    Array.Reverse(MoreEventRecord_Big, 0, Event_FirstNum)
                    Array.Reverse(MoreEventRecord_Big, Event_FirstNum, EventLogNum - Event_FirstNum)
                End If
            End If
            ReadMoreEventlog_Big = True
        Catch ex As Exception
            ReadMoreEventlog_Big = False
        Finally
            RaiseEvent ReadMoreOverEvent_Big()
        End Try
    End Function

    Public Function ReadMoreEventlog_Small(ByVal startAddr As UInt32) As Boolean
        Dim SampleSize As Integer = enum_MoreEventRecord_Small.总数
        Dim i As Short
        Dim tempDataIndex As Integer
        Try
            ' Reads all 60 samples in one request of 11 * 60 = 660 words, starting just past the
            ' header of the record at startAddr.
            If Not ReadWriteData(ModAddr, 3, startAddr + enum_MoreEventRecord_Big.总数, SampleSize * 60, 0, 0, 90) Then
                ReadMoreEventlog_Small = False
                Exit Function
            End If
            ReDim MoreEventRecord_Small(59)
            For i = 0 To 59
                tempDataIndex = i * SampleSize
                MoreEventRecord_Small(i).转速 = IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.转速) <> &HFFFF, InData(tempDataIndex + enum_MoreEventRecord_Small.转速), 0)
                MoreEventRecord_Small(i).水温 = IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.水温) <> &HFFFF, Cint16(InData(tempDataIndex + enum_MoreEventRecord_Small.水温)), 0)
                MoreEventRecord_Small(i).排压 = IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.排压) <> &HFFFF, InData(tempDataIndex + enum_MoreEventRecord_Small.排压), 0)
                MoreEventRecord_Small(i).排温 = IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.排温) <> &HFFFF, Cint16(InData(tempDataIndex + enum_MoreEventRecord_Small.排温)), 0)
                MoreEventRecord_Small(i).油压 = IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.油压) <> &HFFFF, InData(tempDataIndex + enum_MoreEventRecord_Small.油压), 0)
                MoreEventRecord_Small(i).燃油位 = IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.燃油位) <> &HFFFF, InData(tempDataIndex + enum_MoreEventRecord_Small.燃油位), 0)
                MoreEventRecord_Small(i).电池 = Format(IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.电池) <> &HFFFF, InData(tempDataIndex + enum_MoreEventRecord_Small.电池), 0) / 10, "0.0")
                MoreEventRecord_Small(i).加载 = Format(IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.加载) <> &HFFFF, InData(tempDataIndex + enum_MoreEventRecord_Small.加载), 0), "0")


                ' A raw &H7FFF, &H7FFE or &HFFFF becomes 0.
                MoreEventRecord_Small(i).转速 = IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.转速) = &H7FFF Or InData(tempDataIndex + enum_MoreEventRecord_Small.转速) = &H7FFE Or InData(tempDataIndex + enum_MoreEventRecord_Small.转速) = &HFFFF, 0, InData(tempDataIndex + enum_MoreEventRecord_Small.转速))

                ' Water and exhaust temperatures pass through Cint16 before formatting, unlike the
                ' other channels.
                MoreEventRecord_Small(i).水温 = Format(IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.水温) = &H7FFF Or InData(tempDataIndex + enum_MoreEventRecord_Small.水温) = &H7FFE Or InData(tempDataIndex + enum_MoreEventRecord_Small.水温) = &HFFFF, 0, Cint16(InData(tempDataIndex + enum_MoreEventRecord_Small.水温))), "0")
                MoreEventRecord_Small(i).排压 = IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.排压) = &H7FFF Or InData(tempDataIndex + enum_MoreEventRecord_Small.排压) = &H7FFE Or InData(tempDataIndex + enum_MoreEventRecord_Small.排压) = &HFFFF, 0, InData(tempDataIndex + enum_MoreEventRecord_Small.排压))
                MoreEventRecord_Small(i).排温 = Format(IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.排温) = &H7FFF Or InData(tempDataIndex + enum_MoreEventRecord_Small.排温) = &H7FFE Or InData(tempDataIndex + enum_MoreEventRecord_Small.排温) = &HFFFF, 0, Cint16(InData(tempDataIndex + enum_MoreEventRecord_Small.排温))), "0")
                MoreEventRecord_Small(i).油压 = IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.油压) = &H7FFF Or InData(tempDataIndex + enum_MoreEventRecord_Small.油压) = &H7FFE Or InData(tempDataIndex + enum_MoreEventRecord_Small.油压) = &HFFFF, 0, InData(tempDataIndex + enum_MoreEventRecord_Small.油压))
                MoreEventRecord_Small(i).燃油位 = IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.燃油位) = &H7FFF Or InData(tempDataIndex + enum_MoreEventRecord_Small.燃油位) = &H7FFE Or InData(tempDataIndex + enum_MoreEventRecord_Small.燃油位) = &HFFFF, 0, InData(tempDataIndex + enum_MoreEventRecord_Small.燃油位))
                ' Battery is stored in tenths: a raw 245 becomes "24.5".
                MoreEventRecord_Small(i).电池 = Format(IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.电池) = &H7FFF Or InData(tempDataIndex + enum_MoreEventRecord_Small.电池) = &H7FFE Or InData(tempDataIndex + enum_MoreEventRecord_Small.电池) = &HFFFF, 0, InData(tempDataIndex + enum_MoreEventRecord_Small.电池)) / 10, "0.0")
                MoreEventRecord_Small(i).加载 = Format(IIf(InData(tempDataIndex + enum_MoreEventRecord_Small.加载) = &H7FFF Or InData(tempDataIndex + enum_MoreEventRecord_Small.加载) = &H7FFE Or InData(tempDataIndex + enum_MoreEventRecord_Small.加载) = &HFFFF, 0, InData(tempDataIndex + enum_MoreEventRecord_Small.加载)), "0")
            Next
            ' Progress reaches 100 only on success; unlike ReadMoreEventlog_Big, this function
            ' raises no event.
            ProgressBar.Value = 100
            ReadMoreEventlog_Small = True
        Catch ex As Exception
            ReadMoreEventlog_Small = False
        End Try
    End Function
    Public Function ClearMoreEvent() As Boolean
        ' Addresses the count word and then the index word that ReadMoreEventlog_Big reads first;
        ' if either request fails the function returns False without raising Clear_MoreEvent.
        If Not ReadWriteData(0, 6, MoreEventAddr, 0, 0, -1, 100) Then
            ClearMoreEvent = False
            Exit Function
        End If
        If Not ReadWriteData(0, 6, MoreEventAddr + 1, 0, 0, -1, 100) Then
            ClearMoreEvent = False
            Exit Function
        End If
        RaiseEvent Clear_MoreEvent()
        ClearMoreEvent = True
    End Function
End Module
