Imports SmartGen.Common

Module Program
    Sub Main()
        SetInitvalue()
        ' Built once and kept; its constructor already reads BigConfig_*.Value.
        fr = New frmConfig()
        Application.Run(frmMain)
    End Sub
End Module
