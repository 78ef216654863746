''' <summary>
''' Maps configuration and monitoring blocks to register numbers: each Config enum's 总数 gives the
''' entry count (2, 15 and 5) that SetInitvalue passes to BigConfig with base 1700, 1600 or 1500.
''' JianKong and JianKong1900 index 6 and 7 words paired with bases 1800 and 1900. These bases are
''' variables, not constants.
''' </summary>
Module Mod_Enum_HRC200
    Public JianKongAddr1800 As UInt16 = 1800
    Public JianKongAddr1900 As UInt16 = 1900
#Region "模块配置"
    Public Addr_Config_Output As UInt16 = 1500
    Public Addr_Config_Module As UInt16 = 1600
    Public Addr_Config_Input As UInt16 = 1700

    Public Enum Config_Input
        开关量输入口1设置
        开关量输入口2设置
        总数
    End Enum
    Public Enum Config_Module
        模块地址
        波特率
        停止位
        奇偶校验位
        目标控制器型号
        输出1输出延时
        输出2输出延时
        输出3输出延时
        输出4输出延时
        输出5输出延时
        超时复位使能1
        超时复位使能2
        超时复位使能3
        超时复位使能4
        超时复位使能5
        总数
    End Enum
    Public Enum Config_Output
        开关量输出口1设置
        开关量输出口2设置
        开关量输出口3设置
        开关量输出口4设置
        开关量输出口5设置
        总数
    End Enum
#End Region

#Region "监控"
    Public Enum JianKong
        控制器型号
        控制器软件版本
        控制器硬件版本
        发布年
        发布月
        发布日
        总数
    End Enum
    Public Enum JianKong1900
        输入口1状态
        输入口2状态
        输出口1状态
        输出口2状态
        输出口3状态
        输出口4状态
        输出口5状态
        总数
    End Enum
#End Region


End Module
