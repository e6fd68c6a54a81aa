' Declares the native entry points of cancomm.dll for a CAN board: opening and releasing the
' board, setting the bit rate, managing nodes and their operational state, SDO reads and writes,
' PDO setup and reads, emergency objects, event callbacks and a timestamp. QD_InitBoard writes a
' board handle through its ByRef argument, and every other entry point except QD_TimeStamp takes
' that handle as its first argument. Results come back as Short status values, and data comes back
' through ByRef arguments or caller-supplied byte arrays. The constants give the values these
' calls take for bit-rate selection.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices

Friend Class CANCOMM
    ''' <summary>
    ''' Values for the baudtable argument of QD_InitInterface. They are Integer while that parameter
    ''' is Byte, so under Option Strict On callers must convert them explicitly.
    ''' </summary>
    Public Const COP_k_BAUD_CIA As Integer = 0
    Public Const COP_k_BAUD_STZP As Integer = 1

    ''' <summary>
    ''' Values for the baudrate argument of QD_InitInterface, running from 0 for the fastest rate to
    ''' 8 for the slowest. Like the table constants, they need an explicit conversion to Byte.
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

    ''' <summary>
    ''' boardhdl is an output. The handle written here is the one the other board calls expect. The
    ''' Short result is the call's status.
    ''' </summary>
    <DllImport("cancomm.dll", EntryPoint:="QD_InitBoard", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_InitBoard(ByRef boardhdl As UInt16, ByVal board_type As UInt16, _
        ByVal base_address As UInt16, ByVal irq_num As Byte, ByVal o_download As Byte) As Short
    End Function
    <DllImport("cancomm.dll", EntryPoint:="QD_ReleaseBoard", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Sub QD_ReleaseBoard(ByVal boardhdl As UInt16)
    End Sub
    ''' <summary>
    ''' Takes one of the table constants and one of the rate constants, both narrowed to Byte.
    ''' </summary>
    <DllImport("cancomm.dll", EntryPoint:="QD_InitInterface", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_InitInterface(ByVal boardhdl As UInt16, ByVal baudtable As Byte, _
                                ByVal baudrate As Byte) As Short
    End Function
    <DllImport("cancomm.dll", EntryPoint:="QD_AddNode", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_AddNode(ByVal boardhdl As UInt16, ByVal node_no As Byte, _
        ByVal profil As UInt16, ByVal dev_type As UInt16, ByVal guardtime As UInt16, _
        ByVal lifetime As UInt16) As Short
    End Function
    <DllImport("cancomm.dll", EntryPoint:="QD_SearchNode", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_SearchNode(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Short
    End Function
    <DllImport("cancomm.dll", EntryPoint:="QD_DeleteNode", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_DeleteNode(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Short
    End Function
    <DllImport("cancomm.dll", EntryPoint:="QD_SetOperational", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_SetOperational(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Short
    End Function
    <DllImport("cancomm.dll", EntryPoint:="QD_SetPreOperational", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_SetPreOperational(ByVal boardhdl As UInt16, ByVal node_no As Byte) As Short
    End Function
    ''' <summary>
    ''' Both arrays are passed as pointers to their first element, so the native side sees no
    ''' managed length. p_txdata must hold at least txlen bytes, and p_cnfdata must be allocated by
    ''' the caller before the call.
    ''' </summary>
    <DllImport("cancomm.dll", EntryPoint:="QD_WriteSDO", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_WriteSDO(ByVal boardhdl As UInt16, ByVal node_no As Integer, _
        ByVal sdo_no As Byte, ByVal idx As UInt16, _
        ByVal subidx As UInt16, ByVal txlen As UInt16, <MarshalAs(UnmanagedType.LPArray)> ByVal p_txdata() As Byte, <MarshalAs(UnmanagedType.LPArray)> ByVal p_cnfdata() As Byte) As Short
    End Function
    ''' <summary>
    ''' p_rxlen is ByRef, so the native side can report how many bytes it placed in p_rxdat. Both
    ''' buffers must already be allocated and large enough.
    ''' </summary>
    <DllImport("cancomm.dll", EntryPoint:="QD_ReadSDO", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_ReadSDO(ByVal boardhdl As UInt16, ByVal node_no As Byte, _
        ByVal sdo_no As Byte, ByVal idx As UInt16, ByVal subidx As UInt16, ByRef p_rxlen As UInt16, _
        <MarshalAs(UnmanagedType.LPArray)> ByVal p_rxdat() As Byte, <MarshalAs(UnmanagedType.LPArray)> ByVal p_cnfdata() As Byte) As Short
    End Function
    ''' <summary>
    ''' This is the only entry point that needs no board handle.
    ''' </summary>
    <DllImport("cancomm.dll", EntryPoint:="QD_TimeStamp", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_TimeStamp() As Double
    End Function

    ''' <summary>
    ''' The native side keeps these delegates for later calls. The managed delegate objects
    ''' therefore have to stay referenced for as long as callbacks can arrive, or the garbage
    ''' collector may reclaim them.
    ''' </summary>
    <DllImport("cancomm.dll", EntryPoint:="QD_DefineCallbacks", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_DefineCallbacks( _
                    ByVal boardhdl As UInt16, _
                    ByVal RxPDOCallback As COP_t_EventCallback, _
                    ByVal EmergencyCallback As COP_t_EventCallback, _
                    ByVal NetEventCallback As COP_t_EventCallback, _
                    ByVal SynchCallback As COP_t_EventCallback) _
               As Short
    End Function
    <DllImport("cancomm.dll", EntryPoint:="QD_CreatePDO", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_CreatePDO( _
                    ByVal boardhdl As UInt16, _
                    ByVal node_no As Byte, _
                    ByVal pdo_no As Byte, _
                    ByVal pdo_type As UInt16, _
                    ByVal mode As UInt16, _
                    ByVal length As UInt16, _
                    ByVal prio As UInt16, _
                    ByVal cop_id As UInt16, _
                    ByVal inhibittime As UInt16 _
              ) As Short
    End Function

    ''' <summary>
    ''' Every argument after the handle is an output. The node, PDO number, length and timestamp
    ''' come back by reference, and the payload is written into p_rxdat, which the caller supplies.
    ''' PDOData keeps an 8-byte buffer for this payload.
    ''' </summary>
    <DllImport("cancomm.dll", EntryPoint:="QD_ReadPDOEx", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_ReadPDOEx( _
                    ByVal boardhdl As UInt16, _
                    ByRef node_no As Byte, _
                    ByRef pdo_no As Byte, _
                    ByRef rxlen As Byte, _
                    <MarshalAs(UnmanagedType.LPArray)> ByVal p_rxdat() As Byte, _
                    ByRef TimeStamp As Double _
                 ) As Short
    End Function

    ''' <summary>
    ''' The node, error value and error register are returned by reference. The extra error bytes
    ''' are copied into the caller's p_err_data array.
    ''' </summary>
    <DllImport("cancomm.dll", EntryPoint:="QD_GetEmergencyObj", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Shared Function QD_GetEmergencyObj( _
                    ByVal boardhdl As UInt16, _
                    ByRef node_no As Byte, _
                    ByRef err_value As UInt16, _
                    ByRef err_register As Byte, _
                    <MarshalAs(UnmanagedType.LPArray)> ByVal p_err_data() As Byte _
                  ) As Short
    End Function

End Class
