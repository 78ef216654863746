Imports SmartGen.Common
Imports HRC200_M

Namespace Global.SmartGen
    ''' <summary>
    ''' One block of configuration registers. Value is what the configuration form shows and edits,
    ''' starting from the defaults; ModValue is what the module holds.
    ''' </summary>
    Public Class BigConfig
        Public Value() As UInt16
        Public ModValue() As UInt16
        Private ReadOnly StartAddr As Integer
        Private ReadOnly Name As String

        Public Sub New(ByVal InitValue() As UInt16, ByVal StartAddr As Integer, ByVal Count As Integer, ByVal Name As String)
            Value = InitValue.Clone()
            ReDim ModValue(Count - 1)
            Me.StartAddr = StartAddr
            Me.Name = Name
        End Sub

        Public Function ReadModValue() As Boolean
            If Not ReadWriteData(ModAddr, 3, StartAddr, ModValue.Length, 0, -1, 100) Then Return False
            Array.Copy(InData, ModValue, ModValue.Length)
            Return True
        End Function

        Public Function ReadConfig() As Boolean
            If Not ReadModValue() Then Return False
            Value = ModValue.Clone()
            Return True
        End Function

        ''' <summary>
        ''' Writes each register whose Value differs from ModValue, moving ProgressBar from Progress
        ''' by ProgressStep per register. False at the first failed write.
        ''' </summary>
        Public Function WriteConfig(ByVal Progress As Integer, ByVal ProgressStep As Integer) As Boolean
            For i As Integer = 0 To ModValue.Length - 1
                If Value(i) <> ModValue(i) Then
                    debugPrint(Name & " " & (StartAddr + i) & " = " & Value(i), False)
                    If Not ReadWriteData(ModAddr, 6, StartAddr + i, Value(i), 0, -1, 100) Then Return False
                    ModValue(i) = Value(i)
                End If
                ProgressBar.Value = Progress + ProgressStep * (i + 1)
            Next
            Return True
        End Function
    End Class
End Namespace
