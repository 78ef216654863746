Module Program
    Sub Main()
        SetInitvalue()
        Application.Run(frmMain)
    End Sub
End Module
