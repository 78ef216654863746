' Builds the default configuration: SetInitvalue fills three arrays whose sizes match the
' Config_Module, Config_Input and Config_Output counts (15, 2 and 5). It then hands each array to
' a new BigConfig with its base address and name. It must run before any code uses
' BigConfig_Module, BigConfig_Input or BigConfig_Output.
Imports SmartGen
Module InitValue_HRC200
    Public InitValue_Config_Module(14) As UInt16 '模块配置
    Public InitValue_Config_Input(1) As UInt16 '输入口配置
    Public InitValue_Config_Output(4) As UInt16 '输出口配置 
    Sub SetInitvalue()
        ' Entries follow Config_Module order: the module address defaults to 1, the baud-rate
        ' entry to 2, and the five output delays to 10 each.
        InitValue_Config_Module(0) = 1
        InitValue_Config_Module(1) = 2
        InitValue_Config_Module(2) = 0
        InitValue_Config_Module(3) = 0
        InitValue_Config_Module(4) = 0
        InitValue_Config_Module(5) = 10
        InitValue_Config_Module(6) = 10
        InitValue_Config_Module(7) = 10
        InitValue_Config_Module(8) = 10
        InitValue_Config_Module(9) = 10
        InitValue_Config_Module(10) = 0
        InitValue_Config_Module(11) = 0
        InitValue_Config_Module(12) = 0
        InitValue_Config_Module(13) = 0
        InitValue_Config_Module(14) = 0

        InitValue_Config_Output(0) = 5
        InitValue_Config_Output(1) = 6
        InitValue_Config_Output(2) = 0
        InitValue_Config_Output(3) = 0
        InitValue_Config_Output(4) = 0

        InitValue_Config_Input(0) = 1
        InitValue_Config_Input(1) = 0

        BigConfig_Module = New BigConfig(InitValue_Config_Module, Mod_Enum_HRC200.Addr_Config_Module, Mod_Enum_HRC200.Config_Module.总数, "Module")
        BigConfig_Input = New BigConfig(InitValue_Config_Input, Mod_Enum_HRC200.Addr_Config_Input, Mod_Enum_HRC200.Config_Input.总数, "Input")
        BigConfig_Output = New BigConfig(InitValue_Config_Output, Mod_Enum_HRC200.Addr_Config_Output, Mod_Enum_HRC200.Config_Output.总数, "Output")
    End Sub
End Module
