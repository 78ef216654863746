Imports SmartGen.Common

''' <summary>
''' The detailed event log: reads and lists the records, shows the samples of the chosen one, and
''' clears the log.
''' </summary>
Public Class frmMoreEvent
    Inherits Form

    Friend WithEvents btnRead As New Button With {.Text = "Read"}
    Friend WithEvents btnClear As New Button With {.Text = "Clear"}
    ''' <summary>
    ''' MultiSelect off, so SelectedIndices(0) is the only chosen record.
    ''' </summary>
    Friend WithEvents lstEvents As New ListView With {.View = View.Details, .Dock = DockStyle.Top, .Height = 160, .FullRowSelect = True, .MultiSelect = False}
    Friend ReadOnly lstSamples As New ListView With {.View = View.Details, .Dock = DockStyle.Fill}

    Public Sub New()
        Text = "Event log"
        ClientSize = New Drawing.Size(720, 520)
        lstEvents.Columns.Add("", 160)
        lstEvents.Columns.Add("", 100)
        lstEvents.Columns.Add("", 100)
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Top, .AutoSize = True}
        buttons.Controls.AddRange({btnRead, btnClear})
        Controls.AddRange({lstSamples, lstEvents, buttons})
        ' The events belong to a module, so these subscriptions keep this form reachable until
        ' OnFormClosed removes them.
        AddHandler ReadMoreOverEvent_Big, AddressOf ShowRecords
        AddHandler Clear_MoreEvent, AddressOf ClearRecords
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        RemoveHandler ReadMoreOverEvent_Big, AddressOf ShowRecords
        RemoveHandler Clear_MoreEvent, AddressOf ClearRecords
        MyBase.OnFormClosed(e)
    End Sub

    Private Sub btnRead_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRead.Click
        ProgressBar.Visible = True
        ' Blocks the UI thread until done; the rows come from ShowRecords when
        ' ReadMoreOverEvent_Big is raised, and a failure clears whatever arrived.
        Dim done As Boolean = ReadMoreEventlog_Big()
        ProgressBar.Visible = False
        If Not done Then
            ClearRecords()
            MsgBox(Info(info_Text.读取数据失败), vbInformation, Info(info_Text.提示))
        End If
    End Sub

    Private Sub ShowRecords()
        ClearRecords()
        ' Nothing means no records were read, leaving the list empty.
        If MoreEventRecord_Big Is Nothing Then Return
        For Each record As _MoreEventRecord_Big In MoreEventRecord_Big
            lstEvents.Items.Add(record.EventType).SubItems.AddRange({record.EventDate, record.EventTime})
        Next
    End Sub

    Private Sub ClearRecords()
        lstEvents.Items.Clear()
        lstSamples.Items.Clear()
    End Sub

    Private Sub lstEvents_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstEvents.SelectedIndexChanged
        ' The event also fires when a selection is cleared, with nothing selected.
        If lstEvents.SelectedIndices.Count = 0 Then Return
        ' Row indices equal MoreEventRecord_Big indices because ShowRecords adds rows in array
        ' order.
        selectID = lstEvents.SelectedIndices(0)
        lstSamples.Items.Clear()
        ' Columns are rebuilt each time so their titles follow the current Language.
        lstSamples.Columns.Clear()
        ProgressBar.Visible = True
        ' MoreEvent_SmallAddr of the chosen record tells the read where its samples are.
        Dim done As Boolean = ReadMoreEventlog_Small(MoreEventRecord_Big(selectID).MoreEvent_SmallAddr)
        ProgressBar.Visible = False
        If Not done Then
            MsgBox(Info(info_Text.读取数据失败), vbInformation, Info(info_Text.提示))
            Return
        End If
        ' Display_Item_C sets the column count; each sample row below fills eight cells, 转速 then
        ' seven sub-items.
        For i As Integer = 0 To Display_Item_C.Length - 1
            lstSamples.Columns.Add(GetDisplayStr(Display_Item_C, Display_Item_TW, Display_Item_E, i), 85)
        Next
        For Each s As _MoreEventRecord_Small In MoreEventRecord_Small
            lstSamples.Items.Add(s.转速).SubItems.AddRange({s.水温, s.排压, s.排温, s.油压, s.燃油位, s.电池, s.加载})
        Next
    End Sub

    Private Sub btnClear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClear.Click
        ' The lists are emptied by ClearRecords when Clear_MoreEvent is raised, not here.
        ClearMoreEvent()
    End Sub
End Class
