Option Strict On
Option Explicit On 

Imports System.Runtime.InteropServices

''' <summary>
''' Each Declare binds to an export of the native PCI8606 library on its first call. A missing
''' library or entry point therefore shows up at that call as DllNotFoundException or
''' EntryPointNotFoundException, not when the module loads. With no charset keyword, Declare
''' marshals String arguments as ANSI.
''' </summary>
Module PCI8606

    '=========================
#Region "Constant Definition"
    '=========================

    Public Const PCI8606_ADMODE_SEQUENCE As Integer = 0
    Public Const PCI8606_ADMODE_GROUP As Integer = 1

    ''' <summary>
    ''' Per the names, codes 0 to 3 are bipolar ranges and 4 to 7 unipolar ones, and each step
    ''' halves the span. Code 1 covers -5000 to +5000 mV, 10000 mV wide, and code 5 covers 0 to
    ''' +5000 mV, 5000 mV wide.
    ''' </summary>
    Public Const PCI8606_INPUT_N10000_P10000mV As Integer = 0
    Public Const PCI8606_INPUT_N5000_P5000mV As Integer = 1
    Public Const PCI8606_INPUT_N2500_P2500mV As Integer = 2
    Public Const PCI8606_INPUT_N1250_P1250mV As Integer = 3
    Public Const PCI8606_INPUT_0_P10000mV As Integer = 4
    Public Const PCI8606_INPUT_0_P5000mV As Integer = 5
    Public Const PCI8606_INPUT_0_P2500mV As Integer = 6
    Public Const PCI8606_INPUT_0_P1250mV As Integer = 7

    Public Const PCI8606_TRIGMODE_SOFT As Integer = 0
    Public Const PCI8606_TRIGMODE_POST As Integer = 1

    Public Const PCI8606_TRIGTYPE_EDGE As Integer = 0
    Public Const PCI8606_TRIGTYPE_PULSE As Integer = 1

    Public Const PCI8606_TRIGDIR_NEGATIVE As Integer = 0
    Public Const PCI8606_TRIGDIR_POSITIVE As Integer = 1
    Public Const PCI8606_TRIGDIR_NEGAT_POSIT As Integer = 2

    Public Const PCI8606_CLOCKSRC_IN As Integer = 0
    Public Const PCI8606_CLOCKSRC_OUT As Integer = 1

    Public Const PCI8606_CLOCKOUT_DISABLE As Integer = 0
    Public Const PCI8606_CLOCKOUT_ENABLE As Integer = 1

    ''' <summary>
    ''' The 64 here matches the 64 bSegmentSts fields of PCI8606_STATUS_DMA, numbered 0 to 63.
    ''' Change one only together with the other, or the structure no longer spans the size passed to
    ''' the native side.
    ''' </summary>
    Public Const PCI8606_MAX_SEGMENT_COUNT As Integer = 64

    Public Const PCI8606_FUNCMODE_COUNTER As Integer = 0
    Public Const PCI8606_FUNCMODE_TIMER As Integer = 1

    ''' <summary>
    ''' These share the PCI8606_CLOCKSRC_ prefix and the values 0 and 1 with PCI8606_CLOCKSRC_IN and
    ''' PCI8606_CLOCKSRC_OUT. A constant from the wrong group still compiles in a ClockSource field,
    ''' so pick the group by the structure being filled.
    ''' </summary>
    Public Const PCI8606_CLOCKSRC_LOCAL_CLK As Integer = 0
    Public Const PCI8606_CLOCKSRC_CLOCK_IN As Integer = 1

    ''' <summary>
    ''' Here the positive direction is 0, while PCI8606_TRIGDIR_POSITIVE and
    ''' PCI8606_OUTPUTDIR_POSITIVE are 1. Polarity constants therefore cannot be swapped between
    ''' groups.
    ''' </summary>
    Public Const PCI8606_CLOCKDIR_POSTIVE As Integer = 0
    Public Const PCI8606_CLOCKDIR_NEGATIVE As Integer = 1

    ''' <summary>
    ''' The numeric suffix of each name equals its value, 0 through 8.
    ''' </summary>
    Public Const PCI8606_GATEMODE_UNUSE_0 As Integer = 0
    Public Const PCI8606_GATEMODE_RISING_1 As Integer = 1
    Public Const PCI8606_GATEMODE_FALLING_2 As Integer = 2
    Public Const PCI8606_GATEMODE_POSITIVE_3 As Integer = 3
    Public Const PCI8606_GATEMODE_NEGATIVE_4 As Integer = 4
    Public Const PCI8606_GATEMODE_RSTART_FSTOP_5 As Integer = 5
    Public Const PCI8606_GATEMODE_FSTART_RSTOP_6 As Integer = 6
    Public Const PCI8606_GATEMODE_PSTART_PSTOP_7 As Integer = 7
    Public Const PCI8606_GATEMODE_NSTART_NSTOP_8 As Integer = 8

    Public Const PCI8606_OUTPUTDIR_NEGATIVE As Integer = 0
    Public Const PCI8606_OUTPUTDIR_POSITIVE As Integer = 1

    Public Const PCI8606_OUTPUTTYPE_TOGGLE As Integer = 0
    Public Const PCI8606_OUTPUTTYPE_PULSE As Integer = 1


    '==============================================
#End Region '-- for Constant Definition --//
    '==============================================


    '===============================
#Region "Variable Type Definition"
    '===============================

    Public Const PCI8606_modeRead As Integer = &H0
    Public Const PCI8606_modeWrite As Integer = &H1
    Public Const PCI8606_modeReadWrite As Integer = &H2
    ''' <summary>
    ''' These values sit above the low two bits, so Or-ing them with an access value keeps each part
    ''' readable. PCI8606_modeReadWrite Or PCI8606_modeCreate Or PCI8606_typeText gives &amp;H5002.
    ''' </summary>
    Public Const PCI8606_modeCreate As Integer = &H1000
    Public Const PCI8606_typeText As Integer = &H4000


    '================================================
#End Region '-- for Variable Type Definition --//
    '================================================


    '================================
#Region "Structure/Union Definition"
    '================================

    ''' <summary>
    ''' The 13 Integer fields make a 52-byte block passed by reference, so their order and count
    ''' must stay as declared. A new structure has all fields zero, and zero equals
    ''' PCI8606_ADMODE_SEQUENCE, PCI8606_INPUT_N10000_P10000mV, PCI8606_TRIGMODE_SOFT,
    ''' PCI8606_TRIGTYPE_EDGE, PCI8606_TRIGDIR_NEGATIVE, PCI8606_CLOCKSRC_IN and
    ''' PCI8606_CLOCKOUT_DISABLE.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Structure PCI8606_PARA_AD
        Dim ADMode As Integer '// AD operate mode (seq pci_8606_Sequence or group pci_8606_GROUP)
        Dim FirstChannel As Integer '// first channel
        Dim LastChannel As Integer '// last channel
        Dim Frequency As Integer '// work frequency
        Dim GroupInterval As Integer '// interval time (us) between feery of group work
        Dim LoopsOfGroup As Integer '// loops of group scan
        Dim InputRange As Integer '// input range
        Dim TriggerMode As Integer '// trigger mode (pci_8606_IMMEDIATE or pci_8606_POST)
        Dim TriggerType As Integer '// trigger type (pci_8606_EDGE or pci_8606_PULSE)
        Dim TriggerDir As Integer '// trigger direction (pci_8606_NEGTIVE or pci_8606_POSTIVE)
        Dim ClockSource As Integer '// clock source
        Dim bClockOutput As Integer '// used or not the clock 
        Dim TimeoutForNpt As Integer '// 100us timeout of ad read nozero
    End Structure

    ''' <summary>
    ''' Seven Integers make a 28-byte block passed by reference, so their order must stay as
    ''' declared. In a new structure the zero fields equal PCI8606_FUNCMODE_COUNTER,
    ''' PCI8606_CLOCKSRC_LOCAL_CLK, PCI8606_GATEMODE_UNUSE_0, PCI8606_OUTPUTDIR_NEGATIVE and
    ''' PCI8606_OUTPUTTYPE_TOGGLE.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Structure PCI8606_PARA_CNT
        Dim FunctionMode As Integer '// function mode  (pci_8606_COUNTER or pci_8606_TIMER)
        Dim ClockSource As Integer '// clock source     (pci_8606_LOCAL_CLK or pci_8606_CLOCK_IN)
        Dim GateMode As Integer '// gate mode         (8 modes)
        Dim bEnableBuffer As Integer '// enable cache (pci_8606_VALID or pci_8606_INVALID)
        Dim OutputDir As Integer '// output direction (pci_8606_NEGATIVE or pci_8606_POSITIVE)
        Dim bCoutinue As Integer '// coutinue status  (pci_8606_VALID or pci_8606_INVALID)
        Dim OutputType As Integer '// output type      (pci_8606_TOGGLE or pci_8606_PULSE)
    End Structure

    ''' <summary>
    ''' Eight Integers make a 32-byte block passed by reference to PCI8606_GetDevStatusProAD, so the
    ''' field order must stay as declared.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Structure PCI8606_STATUS_AD
        Dim bNotEmpty As Integer '// ad buffer status --- not empty
        Dim bHalf As Integer '// ad buffer status --- half filled
        Dim bDynamic_Overflow As Integer '// data overflow status
        Dim bStatic_Overflow As Integer '// data overflow status
        Dim bConverting As Integer '// ad is converting or not
        Dim bTriggerFlag As Integer '// trigger flag or not (pci_8606_VALID)
        Dim nTriggerPos As Integer '// trigger position (0~4095)
        Dim nRemainWords As Integer '// the remain samples in the buffer words
    End Structure

    ''' <summary>
    ''' The 66 Integer fields, laid out in order, make a 264-byte block. iCurSegmentID sits at
    ''' offset 0 and bSegmentStsN at 4 + 4*N, so bSegmentSts63 is at 256 and bBufferOverflow at 260.
    ''' Adding, removing or reordering a field shifts every later offset the native side sees.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Structure PCI8606_STATUS_DMA
        Dim iCurSegmentID As Integer '// the info of current segmentid
        Dim bSegmentSts0 As Integer '// the info of segment 0
        Dim bSegmentSts1 As Integer '// the info of segment 1
        Dim bSegmentSts2 As Integer '// the info of segment 2
        Dim bSegmentSts3 As Integer '// the info of segment 3
        Dim bSegmentSts4 As Integer '// the info of segment 4
        Dim bSegmentSts5 As Integer '// the info of segment 5
        Dim bSegmentSts6 As Integer '// the info of segment 6
        Dim bSegmentSts7 As Integer '// the info of segment 7
        Dim bSegmentSts8 As Integer '// the info of segment 8
        Dim bSegmentSts9 As Integer '// the info of segment 9
        Dim bSegmentSts10 As Integer '// the info of segment 10
        Dim bSegmentSts11 As Integer '// the info of segment 11
        Dim bSegmentSts12 As Integer '// the info of segment 12
        Dim bSegmentSts13 As Integer '// the info of segment 13
        Dim bSegmentSts14 As Integer '// the info of segment 14
        Dim bSegmentSts15 As Integer '// the info of segment 15
        Dim bSegmentSts16 As Integer '// the info of segment 16
        Dim bSegmentSts17 As Integer '// the info of segment 17
        Dim bSegmentSts18 As Integer '// the info of segment 18
        Dim bSegmentSts19 As Integer '// the info of segment 19
        Dim bSegmentSts20 As Integer '// the info of segment 20
        Dim bSegmentSts21 As Integer '// the info of segment 21
        Dim bSegmentSts22 As Integer '// the info of segment 22
        Dim bSegmentSts23 As Integer '// the info of segment 23
        Dim bSegmentSts24 As Integer '// the info of segment 24
        Dim bSegmentSts25 As Integer '// the info of segment 25
        Dim bSegmentSts26 As Integer '// the info of segment 26
        Dim bSegmentSts27 As Integer '// the info of segment 27
        Dim bSegmentSts28 As Integer '// the info of segment 28
        Dim bSegmentSts29 As Integer '// the info of segment 29
        Dim bSegmentSts30 As Integer '// the info of segment 30
        Dim bSegmentSts31 As Integer '// the info of segment 31
        Dim bSegmentSts32 As Integer '// the info of segment 32
        Dim bSegmentSts33 As Integer '// the info of segment 33
        Dim bSegmentSts34 As Integer '// the info of segment 34
        Dim bSegmentSts35 As Integer '// the info of segment 35
        Dim bSegmentSts36 As Integer '// the info of segment 36
        Dim bSegmentSts37 As Integer '// the info of segment 37
        Dim bSegmentSts38 As Integer '// the info of segment 38
        Dim bSegmentSts39 As Integer '// the info of segment 39
        Dim bSegmentSts40 As Integer '// the info of segment 40
        Dim bSegmentSts41 As Integer '// the info of segment 41
        Dim bSegmentSts42 As Integer '// the info of segment 42
        Dim bSegmentSts43 As Integer '// the info of segment 43
        Dim bSegmentSts44 As Integer '// the info of segment 44
        Dim bSegmentSts45 As Integer '// the info of segment 45
        Dim bSegmentSts46 As Integer '// the info of segment 46
        Dim bSegmentSts47 As Integer '// the info of segment 47
        Dim bSegmentSts48 As Integer '// the info of segment 48
        Dim bSegmentSts49 As Integer '// the info of segment 49
        Dim bSegmentSts50 As Integer '// the info of segment 50
        Dim bSegmentSts51 As Integer '// the info of segment 51
        Dim bSegmentSts52 As Integer '// the info of segment 52
        Dim bSegmentSts53 As Integer '// the info of segment 53
        Dim bSegmentSts54 As Integer '// the info of segment 54
        Dim bSegmentSts55 As Integer '// the info of segment 55
        Dim bSegmentSts56 As Integer '// the info of segment 56
        Dim bSegmentSts57 As Integer '// the info of segment 57
        Dim bSegmentSts58 As Integer '// the info of segment 58
        Dim bSegmentSts59 As Integer '// the info of segment 59
        Dim bSegmentSts60 As Integer '// the info of segment 60
        Dim bSegmentSts61 As Integer '// the info of segment 61
        Dim bSegmentSts62 As Integer '// the info of segment 62
        Dim bSegmentSts63 As Integer '// the info of segment 63
        Dim bBufferOverflow As Integer '// data overflow status
    End Structure


    '======================================================
#End Region '-- for Structure/Union Definition --//
    '======================================================


    '==========================================
#Region "Device Operate Function Declaration"
    '==========================================

    Declare Function PCI8606_CreateDevice Lib "PCI8606" (ByVal DeviceLgcID As IntPtr) As IntPtr

    Declare Function PCI8606_CreateDeviceEx Lib "PCI8606" (ByVal DevicePhysID As Integer) As IntPtr

    Declare Function PCI8606_GetDeviceCount Lib "PCI8606" (ByVal hDevice As IntPtr) As Integer

    ''' <summary>
    ''' Both IDs come back through ByRef. Pass variables, not expressions, or the returned values
    ''' are lost.
    ''' </summary>
    Declare Function PCI8606_GetDeviceCurrentID Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef DeviceLgcID As Integer, ByRef DevicePhysID As Integer) As Integer

    Declare Function PCI8606_ListDeviceDlg Lib "PCI8606" (ByVal hDevice As IntPtr) As Integer

    Declare Function PCI8606_ReleaseDevice Lib "PCI8606" (ByVal hDevice As IntPtr) As Integer

    Declare Function PCI8606_SetDevFrequencyAD Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal nFrequency As Integer) As Integer

    Declare Function PCI8606_GetDevTriggerPos Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef nTriggerPos As UInteger) As Integer


    '=================================================================
#End Region '-- for Device Operate Function Declaration --//
    '=================================================================


    '===========================================================================================================================================
#Region "AD Conversion ProMode(without dma) Operate Function Declaration"
    '===========================================================================================================================================

    Declare Function PCI8606_InitDeviceProAD Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef pADPara As PCI8606_PARA_AD) As Integer

    Declare Function PCI8606_StartDeviceProAD Lib "PCI8606" (ByVal hDevice As IntPtr) As Integer

    ''' <summary>
    ''' ADBuffer is passed by reference, so the native side receives the address of one Short. Pass
    ''' the first element of a Short array that holds at least nReadSizeWords elements.
    ''' </summary>
    Declare Function PCI8606_ReadDeviceProAD_Npt Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef ADBuffer As Short, ByVal nReadSizeWords As Integer, ByRef nRetSizeWords As Integer) As Integer

    Declare Function PCI8606_GetDevStatusProAD Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef pADStatus As PCI8606_STATUS_AD) As Integer

    ''' <summary>
    ''' Same buffer rule as PCI8606_ReadDeviceProAD_Npt: pass the first element of a Short array of
    ''' at least nReadSizeWords elements.
    ''' </summary>
    Declare Function PCI8606_ReadDeviceProAD_Half Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef ADBuffer As Short, ByVal nReadSizeWords As Integer, ByRef nRetSizeWords As Integer) As Integer

    Declare Function PCI8606_StopDeviceProAD Lib "PCI8606" (ByVal hDevice As IntPtr) As Integer

    Declare Function PCI8606_ReleaseDeviceProAD Lib "PCI8606" (ByVal hDevice As IntPtr) As Integer


    '====================================================================================================================================
#End Region '-- for AD Conversion ProMode(without dma) Operate Function Declaration --//
    '====================================================================================================================================


    '================================================================================================================================
#Region "AD Conversion DmaMode(based on dma) Operate Function Declaration"
    '================================================================================================================================

    ''' <summary>
    ''' ADBuffer is the address of nReadSizeWords Shorts, which DMA fills after the call returns,
    ''' so keep that memory pinned or unmanaged until PCI8606_ReleaseDeviceDmaAD.
    ''' </summary>
    Declare Function PCI8606_InitDeviceDmaAD Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef hDmaEvent As IntPtr, ByVal ADBuffer As IntPtr, ByVal nReadSizeWords As Integer, ByVal nSegmentCount As Integer, ByVal nSegmentSizeWords As Integer, ByRef pADPara As PCI8606_PARA_AD) As Integer

    Declare Function PCI8606_StartDeviceDmaAD Lib "PCI8606" (ByVal hDevice As IntPtr) As Integer

    Declare Function PCI8606_GetDevStatusDmaAD Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef pDMAStatus As PCI8606_STATUS_DMA) As Integer

    Declare Function PCI8606_SetDevStatusDmaAD Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal iClrBufferID As Integer) As Integer

    Declare Function PCI8606_StopDeviceDmaAD Lib "PCI8606" (ByVal hDevice As IntPtr) As Integer

    Declare Function PCI8606_ReleaseDeviceDmaAD Lib "PCI8606" (ByVal hDevice As IntPtr) As Integer

    Declare Function PCI8606_SaveParaAD Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef pADPara As PCI8606_PARA_AD) As Integer

    Declare Function PCI8606_LoadParaAD Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef pADPara As PCI8606_PARA_AD) As Integer

    Declare Function PCI8606_ResetParaAD Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef pADPara As PCI8606_PARA_AD) As Integer


    '=================================================================================================================================
#End Region '-- for AD Conversion DmaMode(based on dma) Operate Function Declaration --//
    '=================================================================================================================================


    '==============================================================================================================================================================
#Region "Couner Timer Subsystem Operate Function Declaration"
    '==============================================================================================================================================================

    Declare Function PCI8606_InitDeviceCNT Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef pCNTPara As PCI8606_PARA_CNT) As Integer

    ''' <summary>
    ''' The result is UInteger, unlike most functions here, so it is never negative and a check for
    ''' less than zero never fires.
    ''' </summary>
    Declare Function PCI8606_SetLCLKFreqCNT Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal Frequency As Double) As UInteger

    Declare Function PCI8606_SetDeviceCNT Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal CNTVal As UInteger, ByVal WidthVal As UInteger) As Integer

    ''' <summary>
    ''' The function result and both ByRef outputs are UInteger. Assigning them to Integer under
    ''' Option Strict needs an explicit conversion, and that conversion overflows above 2147483647.
    ''' </summary>
    Declare Function PCI8606_GetDeviceCNT Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef pCNTVal As UInteger, ByRef pWidthVal As UInteger) As UInteger

    ''' <summary>
    ''' Boolean parameters use the default 4-byte Win32 BOOL marshaling, so any nonzero value
    ''' written by the native side reads as True.
    ''' </summary>
    Declare Function PCI8606_GetDevStatusCNT Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef bOverflow As Boolean, ByRef bBufferRefresh As Boolean, ByRef bBufferLost As Boolean) As Integer

    ''' <summary>
    ''' The three flags go out as 4-byte BOOL values, with True sent as 1 and False as 0.
    ''' </summary>
    Declare Function PCI8606_ClrDevStatusCNT Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal bClrOverflow As Boolean, ByVal bClrBufferRefresh As Boolean, ByVal bClrBufferLost As Boolean) As Integer

    Declare Function PCI8606_ReleaseDeviceCNT Lib "PCI8606" (ByVal hDevice As IntPtr) As Integer


    '==============================================================================================================================
#End Region '-- for Couner Timer Subsystem Operate Function Declaration --//
    '==============================================================================================================================


    '=============================================================================================================================================================
#Region "IO Channel Operate Function Declaration"
    '=============================================================================================================================================================

    Declare Function PCI8606_GetDeviceDI Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef bDISts As Byte) As Integer

    Declare Function PCI8606_SetDeviceDO Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef bDOSts As Byte) As Integer

    Declare Function PCI8606_RetDeviceDO Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef bDOSts As Byte) As Integer


    '==========================================================================================================================================================
#End Region '-- for IO Operate Function Declaration --//
    '==========================================================================================================================================================


    '==========================================================================================================================================================
#Region "Device Register/Port Operate Function Declaration"
    '==========================================================================================================================================================

    Declare Function PCI8606_GetDeviceAddr Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef LinearAddr As Integer, ByRef PhysAddr As Integer, ByVal RegisterID As Integer) As Integer

    Declare Function PCI8606_GetDeviceBar Lib "PCI8606" (ByVal hDevice As IntPtr, ByRef pulPCIBar As Integer) As Integer

    Declare Function PCI8606_WriteRegisterByte Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal LinearAddr As Integer, ByVal OffsetBytes As Integer, ByVal Value As Byte) As Integer

    Declare Function PCI8606_WriteRegisterWord Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal LinearAddr As Integer, ByVal OffsetBytes As Integer, ByVal Value As Integer) As Integer

    ''' <summary>
    ''' A VB hex literal up to &amp;HFFFFFFFF without a suffix is an Integer, so &amp;H80000000 can
    ''' be passed here directly. It arrives as the same 32 bits, whose Integer value is -2147483648.
    ''' </summary>
    Declare Function PCI8606_WriteRegisterUInt32 Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal LinearAddr As Integer, ByVal OffsetBytes As Integer, ByVal Value As Integer) As Integer

    Declare Function PCI8606_ReadRegisterByte Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal LinearAddr As Integer, ByVal OffsetBytes As Integer) As Byte

    Declare Function PCI8606_ReadRegisterWord Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal LinearAddr As Integer, ByVal OffsetBytes As Integer) As Integer

    ''' <summary>
    ''' The result is a signed Integer, so a value with the top bit set reads as negative, and all
    ''' 32 bits set reads as -1. Test bits with And rather than with a less-than or greater-than
    ''' comparison.
    ''' </summary>
    Declare Function PCI8606_ReadRegisterUInt32 Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal LinearAddr As Integer, ByVal OffsetBytes As Integer) As Integer

    Declare Function PCI8606_WritePortByte Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal nPort As Integer, ByVal Value As Byte) As Integer

    Declare Function PCI8606_WritePortWord Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal nPort As Integer, ByVal Value As Integer) As Integer

    Declare Function PCI8606_WritePortUInt32 Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal nPort As Integer, ByVal Value As Integer) As Integer

    Declare Function PCI8606_ReadPortByte Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal nPort As Integer) As Byte

    Declare Function PCI8606_ReadPortWord Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal nPort As Integer) As Integer

    ''' <summary>
    ''' The same signed-result rule applies as for PCI8606_ReadRegisterUInt32: all 32 bits set reads
    ''' as -1.
    ''' </summary>
    Declare Function PCI8606_ReadPortUInt32 Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal nPort As Integer) As Integer


    '==========================================================================================================================================================
#End Region '-- for Device Register/Port Operate Function Declaration --//
    '==========================================================================================================================================================


    '==========================================================================================================================================================
#Region "Other Function Declaration"
    '==========================================================================================================================================================

    Declare Function PCI8606_CreateSystemEvent Lib "PCI8606" () As IntPtr

    Declare Function PCI8606_ReleaseSystemEvent Lib "PCI8606" (ByVal hEvent As IntPtr) As Integer

    ''' <summary>
    ''' strParaName is marshaled as an ANSI string, so characters outside the system code page may
    ''' not reach the native side unchanged.
    ''' </summary>
    Declare Function PCI8606_SaveParaInt Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal strParaName As String, ByVal nValue As Integer) As Integer

    Declare Function PCI8606_LoadParaInt Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal strParaName As String, ByVal nDefaultVal As Integer) As Integer

    Declare Function PCI8606_SaveParaString Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal strParaName As String, ByVal strParaVal As String) As Integer

    Declare Function PCI8606_LoadParaString Lib "PCI8606" (ByVal hDevice As IntPtr, ByVal strParaName As String, ByVal strParaVal As String, ByVal strDefaultVal As String) As Integer

    ''' <summary>
    ''' The result is UInteger, and both string arguments are marshaled as ANSI.
    ''' </summary>
    Declare Function PCI8606_GetLastErrorEx Lib "PCI8606" (ByVal strFuncName As String, ByVal strErrorMsg As String) As UInteger


    '==========================================================================================================================================================
#End Region '-- for Other Function Declaration --//
    '==========================================================================================================================================================


    '==========================================================================================================================================================
#Region "Deprecated Function Declaration"
    '==========================================================================================================================================================

    Declare Function PCI8606_RemoveLastErrorEx Lib "PCI8606" (ByVal strFuncName As String) As Integer


    '==========================================================================================================================================================
#End Region '-- for Deprecated Function Declaration --//
    '==========================================================================================================================================================

End Module
