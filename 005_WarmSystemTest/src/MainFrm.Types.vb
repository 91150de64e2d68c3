' Declares shared types for the test program: operating-mode and status enums nested in the main
' form, three exception types with fixed or default messages, and a CANCOMM class that wraps
' "cancomm.dll" through P/Invoke. The native functions share one board handle. QD_InitBoard writes
' it through its ByRef argument, and every later call, ending with QD_ReleaseBoard, takes it by
' value.
Imports Warm_System_Test.ComObjectClass
Imports Warm_System_Test.CommunicationClass
Imports Warm_System_Test.Constants
Imports Warm_System_Test.SharedObjectsClass
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Partial Public Class MainFrm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only Uninitialized is pinned to 0, and the rest count up from it, so Idle is 1 and
    ''' HeaterMode is 8. Inserting or reordering members changes the numbers behind every later
    ''' name.
    ''' </summary>
    Public Enum TBridgeMode
        Uninitialized = 0
        Idle
        Reset
        GainCal
        Normal
        Diag
        OffsetCal
        LeadResCal
        HeaterMode
    End Enum

    Public Enum THeaterMode
        Disabled = 0
        EnabledFeedback
        DiagOutputOff
        DiagOutputOn
    End Enum

    ''' <summary>
    ''' NoComm is -1, which keeps it apart from the four real states. Those run 0 to 3 in the order
    ''' OffNoError, OnNoError, OffError, OnError.
    ''' </summary>
    Public Enum TCompressorStatus
        NoComm = -1
        OffNoError = 0
        OnNoError
        OffError
        OnError
    End Enum

    ''' <summary>
    ''' No member has an explicit value, so SealCircLoop is 0 and the rest follow in declaration
    ''' order; the same holds for the two enums below.
    ''' </summary>
    Public Enum TCirculationLoopSettings
        SealCircLoop
        FillCircLoop
        VentCircLoop
        PumpCircLoop
        CirculatCircLoop
    End Enum

    Public Enum TChamberGasSettings
        Seal
        Purge
        VentAndSeal
        PumpContinuous
        VentContinuous
        PumpHivac
    End Enum

    Public Enum TBridgeExcitationMode
        ConstantVoltage
        ConstantCurrent
    End Enum

End Class

''' <summary>
''' The message is fixed, so a catch block can identify this exception by its type alone.
''' </summary>
Public Class ApplicationExitException
    Inherits System.ApplicationException

    Sub New()
        MyBase.New("Application is exiting")
    End Sub

End Class

Public Class AbortException
    Inherits System.ApplicationException

    Sub New()
        MyBase.New("Abort requested")
    End Sub

End Class

''' <summary>
''' It declares no constructor, so only the implicit parameterless one exists and the message comes
''' from the base class.
''' </summary>
Public Class TestFailedException
    Inherits ApplicationException
End Class


Public Class CANCOMM


    ' ****** Global constants *************************************************

    Public Const COP_k_BAUD_CIA As Integer = 0
    Public Const COP_k_BAUD_STZP As Integer = 1

    ''' <summary>
    ''' These rate codes are indices from 0 (1000 kB) to 8 (10 kB). They are Integer constants,
    ''' while QD_InitInterface takes Byte arguments for both the table selector and the rate, so
    ''' they need narrowing before the call.
    ''' </summary>
    Public Const COP_k_1000_KB As Integer = 0
    Public Const COP_k_800_KB As Integer = 1
    Public Const COP_k_500_KB As Integer = 2
    Public Const COP_k_250_KB As Integer = 3
    Public Const COP_k_125_KB As Integer = 4
    Public Const COP_k_100_KB As Integer = 5
    Public Const COP_k_50_KB As Integer = 6
    Public Const COP_k_20_KB As Integer = 7
    Public Const COP_k_10_KB As Integer = 8


    ' ****** Global functions, subs and variables *****************************
    Declare Auto Function QD_InitBoard Lib "cancomm.dll" (ByRef boardhdl As UShort, ByVal board_type As UShort, ByVal base_address As UShort, _
                                                          ByVal irq_num As Byte, ByVal o_download As Byte) As Short
    Declare Auto Sub QD_ReleaseBoard Lib "cancomm.dll" (ByVal boardhdl As UShort)
    Declare Auto Function QD_InitInterface Lib "cancomm.dll" (ByVal boardhdl As UShort, ByVal baudtable As Byte, ByVal baudrate As Byte) As Short

    Declare Auto Function QD_AddNode Lib "cancomm.dll" (ByVal boardhdl As UShort, ByVal node_no As Byte, ByVal profil As UShort, ByVal dev_type As UShort, _
                                                     ByVal guardtime As UShort, ByVal lifetime As UShort) As Short
    Declare Auto Function QD_SearchNode Lib "cancomm.dll" (ByVal boardhdl As UShort, ByVal node_no As Byte) As Short
    Declare Auto Function QD_DeleteNode Lib "cancomm.dll" (ByVal boardhdl As UShort, ByVal node_no As Byte) As Short
    Declare Auto Function QD_SetOperational Lib "cancomm.dll" (ByVal boardhdl As UShort, ByVal node_no As Byte) As Short
    Declare Auto Function QD_SetPreOperational Lib "cancomm.dll" (ByVal boardhdl As UShort, ByVal node_no As Byte) As Short

    ''' <summary>
    ''' Both arrays are passed as pointers to their first element, so the native side sees no
    ''' length. The caller must size p_txdata to match txlen and allocate p_cnfdata before the call.
    ''' </summary>
    Declare Auto Function QD_WriteSDO Lib "cancomm.dll" (ByVal boardhdl As UShort, ByVal node_no As Integer, ByVal sdo_no As Byte, _
                                                       ByVal idx As UShort, ByVal subidx As UShort, _
                                                       ByVal txlen As UShort, <MarshalAs(UnmanagedType.LPArray)> ByVal p_txdata() As Byte, _
                                                       <MarshalAs(UnmanagedType.LPArray)> ByVal p_cnfdata() As Byte) As Short

    ''' <summary>
    ''' p_rxlen is passed ByRef so the native side can report how many bytes it wrote into the
    ''' caller-allocated p_rxdat buffer.
    ''' </summary>
    Declare Auto Function QD_ReadSDO Lib "cancomm.dll" (ByVal boardhdl As UShort, ByVal node_no As Byte, ByVal sdo_no As Byte, _
                                                     ByVal idx As UShort, ByVal subidx As UShort, ByRef p_rxlen As UShort, _
                                                     <MarshalAs(UnmanagedType.LPArray)> ByVal p_rxdat() As Byte, <MarshalAs(UnmanagedType.LPArray)> ByVal p_cnfdata() As Byte) As Short

    Declare Auto Function QD_TimeStamp Lib "cancomm.dll" () As Double

End Class
