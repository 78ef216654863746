Imports SmartGen
Imports SmartGen.Common

''' <summary>
''' The configuration form: one field per register of the module, input and output blocks. When its
''' Enabled turns back on, it shows BigConfig_*.Value while ReadValueFlag is set, and stores its
''' fields into them while it is not.
''' </summary>
Public Class frmConfig
    Inherits Form

    Friend ReadOnly Fields As New List(Of NumericUpDown)
    Friend WithEvents btnRead As New Button With {.Text = "Read"}
    Friend WithEvents btnWrite As New Button With {.Text = "Write"}

    Public Sub New()
        Text = "Config"
        ClientSize = New Drawing.Size(360, 600)
        Dim table As New TableLayoutPanel With {.Dock = DockStyle.Fill, .ColumnCount = 2, .AutoScroll = True}
        For Each block As Type In {GetType(Config_Module), GetType(Config_Input), GetType(Config_Output)}
            Dim names() As String = [Enum].GetNames(block)
            ' The last enum name is left out, so a block gets one field fewer than its enum has
            ' names; Exchange walks the fields with one running index in the same block order, so
            ' these counts must equal the BigConfig_*.Value lengths.
            For Each name As String In names.Take(names.Length - 1)
                ' Minimum stays 0, so a field spans the whole UInt16 range of a register.
                Dim field As New NumericUpDown With {.Maximum = 65535}
                table.Controls.AddRange({New Label With {.Text = name, .AutoSize = True}, field})
                Fields.Add(field)
            Next
        Next
        table.Controls.AddRange({btnRead, btnWrite})
        Controls.Add(table)
        Exchange(True)
    End Sub

    ''' <summary>
    ''' With blocks of 15, 2 and 5 registers, as ConfigTests reads them, field 17 maps to the third
    ''' block's Value(0) and field 18 to its Value(1).
    ''' </summary>
    Private Sub Exchange(ByVal Show As Boolean)
        Dim k As Integer = 0
        For Each block As BigConfig In {BigConfig_Module, BigConfig_Input, BigConfig_Output}
            For i As Integer = 0 To block.Value.Length - 1
                If Show Then Fields(k).Value = block.Value(i) Else block.Value(i) = Fields(k).Value
                k += 1
            Next
        Next
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As EventArgs)
        MyBase.OnEnabledChanged(e)
        ' Nothing moves while Enabled turns off; the copy happens only as it turns back on.
        If Enabled Then Exchange(ReadValueFlag)
    End Sub

    Protected Overrides Sub OnFormClosing(ByVal e As FormClosingEventArgs)
        ' Closing only hides the form, so fr stays the one instance that btnConfig shows again.
        e.Cancel = True
        Hide()
    End Sub

    Private Sub btnRead_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRead.Click
        ' Only queues the read; a later Main_BigCycle performs it.
        ComCmd.RConfig = True
    End Sub

    Private Sub btnWrite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnWrite.Click
        ComCmd.WConfig = True
        BtnCancel.Visible = True
    End Sub
End Class
