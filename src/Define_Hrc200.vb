' Holds the shared state of the HRC200 configuration tool as module-level globals: passwords,
' communication settings to be written, receive buffers, the BigConfig blocks built by
' SetInitvalue, and record types for event logs and curves. Other modules read and write these
' fields directly. InData and the BigConfig fields therefore carry data between a device request
' and the code that decodes it.
Imports SmartGen
Imports System.Drawing

Module Define_HRC200
    Public IFWriteContrPassword As Boolean
    Public ContrPassword As UInt16
    Public ContrLockPassword As UInt16
    Public ReadValueFlag As Boolean = False
    Public SoftPassword As UInt16 = 0
    Public SoftLockPassword As UInt16 = 318

    ''' <summary>
    ''' RealTimeData holds 6 words and RealTimeData1900 holds 7, the same counts as JianKong.总数 and
    ''' JianKong1900.总数.
    ''' </summary>
    Public RealTimeData(5) As UInt16
    Public RealTimeData1900(6) As UInt16
    Public JZFFFFEnable As Boolean = False
    Public WriteModaddr As Byte = 0
    ''' <summary>
    ''' These three are Short rather than Byte so they can start at -1; WriteModaddr, a Byte, starts
    ''' at 0 instead.
    ''' </summary>
    Public WriteBaudRate As Short = -1
    Public WriteParity As Short = -1
    Public WriteStopBit As Short = -1
    Public PressureUnit As Pressure_Unit = Pressure_Unit.kPa
    ''' <summary>
    ''' Every member except Reserve is Shared or Const, so ZK serves as a holder of global values;
    ''' Reserve is the one instance field, which a Visual Basic structure needs to have.
    ''' </summary>
    Public Structure ZK
         Public Shared MenuString As String
         Public Shared StrWord As String 
         Public Shared StrWordUcode As String
         Public Shared OtherStrWordUcode As String
         Public Shared OtherStrWord As String
         Public Shared WriteZiKuFlag As Boolean =true
         Public Shared OtherStrAscUcode As String
         Public Shared OtherStrAsc As String
         Public Shared WStrWordUcodeFlag As Boolean 
         Public Shared LabelStrWord As String 
         Public Shared LabelStrWordUcode As String 
         Public Shared ZK_Num_HZ As Integer 
         Public Shared ZK_Num_OHZ As Integer 
         Public Shared ZK_Num_OASC As Integer
         Public Shared ZK_Num_Label As Integer  
         Public Const MainotherString_Addr As ULong = 134266880

        Public Const Chinese_Addr As ULong = 134465536
        Public Const ChineseUcode_Addr As ULong = 20000
        ''' <summary>
        ''' Other_Addr lies 8192 above Chinese_Addr.
        ''' </summary>
        Public Const Other_Addr As ULong = 134473728

        Public Shared WriteChinese As Boolean
        Public Shared WriteOther As Boolean
         Public Shared WritingLang As Boolean 
        Public Shared WritingZK As Boolean 
         Public Shared WriteChineseFail As Boolean
         Public Shared LanguagePath,LanguageNameStr As String
         Public Shared ByteNum As String = ""
         Public Reserve As Integer
    End Structure


    Public WorkNum As Byte

    ''' <summary>
    ''' Shared receive buffer: Mod_MoreEvent decodes it from index 0 right after each ReadWriteData
    ''' call, so its contents belong to the latest request and are read before the next one is made.
    ''' </summary>
    Public InData() As UInt16
    Public Tmr_Rxd_Flag As Boolean
    Public ReadModdataCount As Integer
    Public Curve_Type As Byte
    Public Curve_曲线标题 As String
    Public Curve_CommBox As ComboBox

#Region "HRC200"
    Public FlowUnit, ConfigFlowUnit As Integer
    Public JZDataBuf() As Long
    ''' <summary>
    ''' BigConfig_Module, BigConfig_Input and BigConfig_Output are assigned in SetInitvalue and stay
    ''' Nothing until it runs.
    ''' </summary>
    Public BigConfig_Module As BigConfig
    Public BigConfig_Input As BigConfig
    Public BigConfig_Output As BigConfig
    Public BigConfig_String As BigConfig
    Public Config_string As _Config_string
    Public Structure _Config_string
        Public 传感器1字符串 As String
        Public 传感器2字符串 As String
        Public 传感器3字符串 As String
        Public 传感器4字符串 As String
        Public 传感器5字符串 As String
        Public 传感器6字符串 As String
    End Structure
    Public Monitor_string As _Monitor_string
    Public Structure _Monitor_string
        Public 传感器1字符串 As String
        Public 传感器2字符串 As String
        Public 传感器3字符串 As String
        Public 传感器4字符串 As String
        Public 传感器5字符串 As String
    End Structure
    Public Structure Curve
        ''' <summary>
        ''' Dim inside a Structure declares a public field, so Points is reachable as
        ''' DisCurve.Points.
        ''' </summary>
        Dim Points() As Point
    End Structure
    Public DisCurve As Curve
    ''' <summary>
    ''' Backed by Byte; bar, psi and MPa take 1, 2 and 3 by implicit numbering.
    ''' </summary>
    Public Enum Pressure_Unit As Byte
        kPa = 0
        bar
        psi
        MPa
    End Enum
#End Region

#Region "事件记录"
    Public Const EventAddr As UInt32 = 10000
    Public EventRecord() As _EventRecord
    Public Structure _EventRecord
        Public EventType As String
        Public EventItem As String
        Public EventDate As String
        Public EventTime As String
        Public Event转速_入口温度 As String
        Public Event水温_背压压力 As String
        Public Event排压_出口温度 As String
        Public Event排温_保留 As String
        Public Event油压_保留 As String
        Public Event燃油位_保留 As String
        Public Event电池_保留 As String
        Public Event加载_保留 As String
    End Structure
#End Region

#Region "曲线"
    Public Enum CurveType
        温度曲线
        油压曲线
        液位曲线
    End Enum
    Public Enum _Curve_DefineName
        自定义电阻曲线
        自定义4_20mA
        自定义0_5V
    End Enum
    Public Structure _CurveDefine
        Public Curve_User As Boolean
        Public Curve_DefineName As _Curve_DefineName
        Public Curve_Index As Byte
        Public Curve_Name As String
        Public Curve_Caption As String
        Public Sensor_ID As Integer
    End Structure
#End Region

 Public RemoteControlFlag As Byte  = 1
 
End Module
