''' <summary>
''' Exposes the functions of the native dshdr2.dll library as shared members, together with the
''' constants that are passed to them or returned by them. A caller-owned DSHMSG record is passed by
''' reference to the message and item functions, so native code reads and fills the same memory the
''' caller holds. Transaction ids come out through the ByRef trid arguments of D_SendRequest,
''' D_PollPort and D_PollDevice. They go back in by value to D_Receive, D_SendResponse and
''' D_FreeTrid. The item functions take the message plus an icode from the ITEM_ constants, and many
''' of them differ only in managed type while sharing one native entry point. The class keeps no
''' state of its own.
''' </summary>
Public Class dshdr2
    ''' <summary>
    ''' Passed ByRef, so the native side sees this record in place. The default sequential layout
    ''' means field order and types must match the native structure byte for byte. Every field is
    ''' four bytes in a 32-bit process, where IntPtr is four bytes, so the record is 11 × 4 = 44
    ''' bytes there.
    ''' </summary>
    Structure DSHMSG
        Public s As UInt32
        Public f As UInt32
        Public wbit As UInt32
        Public length As Int32
        ''' <summary>
        ''' Only the address is marshaled, not the memory behind it, and the garbage collector does
        ''' not track that memory.
        ''' </summary>
        Public buffer As IntPtr
        Public errorx As Int32
        Public nextx As Int32
        ''' <summary>
        ''' Like buffer, this is a raw address, so nothing in the marshaling copies or frees the
        ''' text it points at.
        ''' </summary>
        Public txtp As IntPtr
        Public txtc As Int32
        Public work As Int32
        Public work2 As Int32
    End Structure

    '-------------------------------------------------------------------------------------
    ' Application Manage program interface Functions
    '-------------------------------------------------------------------------------------
    Declare Function D_StartDriver Lib "dshdr2.dll" Alias "_D_StartDriver@4" (ByVal ConfigFile() As Byte) As Int32
    Declare Function D_StartDriver Lib "dshdr2.dll" Alias "_D_StartDriver@4" (ByVal ConfigFile As String) As Int32
    Declare Function D_StopDriver Lib "dshdr2.dll" Alias "_D_StopDriver@0" () As Int32
    ''' <summary>
    ''' Port numbers pass straight through, and the library reports problems through return codes
    ''' such as EI_PORT_UNDEFINED or EI_PORT_ALREADY_OPENED rather than exceptions.
    ''' </summary>
    Declare Function D_StartPort Lib "dshdr2.dll" Alias "_D_StartPort@4" (ByVal ptno As Int32) As Int32
    Declare Function D_StopPort Lib "dshdr2.dll" Alias "_D_StopPort@4" (ByVal ptno As Int32) As Int32
    ''' <summary>
    ''' Device numbers given here are the same dvno values later passed to D_SendRequest,
    ''' D_PollDevice and D_CheckReady.
    ''' </summary>
    Declare Function D_StartDevice Lib "dshdr2.dll" Alias "_D_StartDevice@4" (ByVal dvno As Int32) As Int32
    Declare Function D_StopDevice Lib "dshdr2.dll" Alias "_D_StopDevice@4" (ByVal dvno As Int32) As Int32

    '-------------------------------------------------------------------------------------
    ' Application Message Interface Function
    '-------------------------------------------------------------------------------------
    Declare Function D_SendRequest Lib "dshdr2.dll" Alias "_D_SendRequest@12" (ByVal dvno As Int32, ByRef msg As DSHMSG, ByRef tridptr As Int32) As Int32
    ''' <summary>
    ''' Takes the trid by value, so it needs an id that an earlier call wrote out, such as the ByRef
    ''' trid of D_PollPort or D_PollDevice.
    ''' </summary>
    Declare Function D_SendResponse Lib "dshdr2.dll" Alias "_D_SendResponse@8" (ByRef msg As DSHMSG, ByVal trid As Int32) As Int32
    ''' <summary>
    ''' The trid goes in by value and the result lands in the caller's DSHMSG through the ByRef msg.
    ''' </summary>
    Declare Function D_Receive Lib "dshdr2.dll" Alias "_D_Receive@8" (ByVal trid As Int32, ByRef msg As DSHMSG) As Int32
    Declare Function D_PollPort Lib "dshdr2.dll" Alias "_D_PollPort@16" (ByVal ptno As Int32, ByRef dvno As Int32, ByRef msg As DSHMSG, ByRef trid As Int32) As Int32
    Declare Function D_PollDevice Lib "dshdr2.dll" Alias "_D_PollDevice@12" (ByVal dvno As Int32, ByRef msg As DSHMSG, ByRef trid As Int32) As Int32
    ''' <summary>
    ''' Takes a trid produced by the request or poll calls and hands it back to the library by
    ''' value.
    ''' </summary>
    Declare Function D_FreeTrid Lib "dshdr2.dll" Alias "_D_FreeTrid@4" (ByVal trid As Int32) As Int32

    '-------------------------------------------------------------------------------------
    ' Application Item Access Interface Function
    '-------------------------------------------------------------------------------------
    Declare Function D_InitItemGet Lib "dshdr2.dll" Alias "_D_InitItemGet@4" (ByRef msg As DSHMSG) As Int32
    ' Alias names for Get Item
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByVal data() As Byte, ByVal size As Int32) As Int32
    End Function
    ''' <summary>
    ''' Binds the same _D_GetItem@16 entry as every other overload here. An IntPtr is passed as is,
    ''' so the caller must supply unmanaged memory of at least size bytes, since the pointer carries
    ''' no length of its own.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByVal data As System.IntPtr, ByVal size As Int32) As Int32
    End Function
    ''' <summary>
    ''' Visual Basic overload resolution picks the marshaling by the argument's type. A Byte
    ''' variable matches this ByRef overload, while a Byte array matches the ByVal data() overload
    ''' above.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Byte, ByVal size As Int32) As Int32
    End Function
    ''' <summary>
    ''' CharSet.Ansi converts the String to ANSI bytes before the call.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByVal data As String, ByVal size As Int32) As Int32
    End Function
    ''' <summary>
    ''' Default Boolean marshaling uses a four-byte value, not one byte, so this overload and a
    ''' one-byte Byte overload hand the library data of different widths.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Boolean, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Short, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Int32, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Long, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As UShort, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As UInt32, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As ULong, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Single, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_GetItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_GetItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Double, ByVal size As Int32) As Int32
    End Function
    ' Alias names for Get Item
    Declare Function D_GetItem_A Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByVal data As String, ByVal size As Int32) As Int32
    ''' <summary>
    ''' Named aliases of the same entry let a caller choose the marshaled type by name instead of
    ''' relying on overload resolution. D_GetItem_B, D_GetItem_U1 and the Byte form of
    ''' D_GetItem_BOOL have identical parameter lists.
    ''' </summary>
    Declare Function D_GetItem_B Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Byte, ByVal size As Int32) As Int32
    ''' <summary>
    ''' D_GetItem_BOOL is overloaded. This form passes one Byte, while the form declared further
    ''' down passes a Boolean marshaled as four bytes, so the two are not interchangeable.
    ''' </summary>
    Declare Function D_GetItem_BOOL Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Byte, ByVal size As Int32) As Int32
    ''' <summary>
    ''' Reads into SByte, whereas D_PutItem_I1 below takes Byte.
    ''' </summary>
    Declare Function D_GetItem_I1 Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As SByte, ByVal size As Int32) As Int32
    Declare Function D_GetItem_I2 Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Int16, ByVal size As Int32) As Int32
    Declare Function D_GetItem_I4 Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Int32, ByVal size As Int32) As Int32
    ''' <summary>
    ''' Int64 and UInt64 are passed by address, so their eight bytes never go on the stack.
    ''' </summary>
    Declare Function D_GetItem_I8 Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Int64, ByVal size As Int32) As Int32
    Declare Function D_GetItem_U1 Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Byte, ByVal size As Int32) As Int32
    Declare Function D_GetItem_U2 Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As UInt16, ByVal size As Int32) As Int32
    Declare Function D_GetItem_U4 Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As UInt32, ByVal size As Int32) As Int32
    Declare Function D_GetItem_U8 Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As UInt64, ByVal size As Int32) As Int32
    Declare Function D_GetItem_F4 Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Single, ByVal size As Int32) As Int32
    Declare Function D_GetItem_F8 Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Double, ByVal size As Int32) As Int32
    ''' <summary>
    ''' Second overload of D_GetItem_BOOL; a Boolean argument selects this one and a Byte argument
    ''' selects the earlier one.
    ''' </summary>
    Declare Function D_GetItem_BOOL Lib "dshdr2.dll" Alias "_D_GetItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Boolean, ByVal size As Int32) As Int32

    Declare Function D_GetItemByPos Lib "dshdr2.dll" Alias "_D_GetItemByPos@20" (ByRef msg As DSHMSG, ByVal pos As Int32, ByVal icode As Int32, ByVal data() As Byte, ByVal size As Int32) As Int32
    ''' <summary>
    ''' Takes the same ByRef DSHMSG that the D_PutItem calls then receive.
    ''' </summary>
    Declare Function D_InitItemPut Lib "dshdr2.dll" Alias "_D_InitItemPut@4" (ByRef msg As DSHMSG) As Int32
    ' Alias names for Put Item
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByVal data() As Byte, ByVal size As Int32) As Int32
    End Function
    ''' <summary>
    ''' Mirrors the D_GetItem overloads against _D_PutItem@16. Each data argument travels as an
    ''' address, because a ByVal Int64 would push eight bytes and make the stack total 20, not 16.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByVal data As System.IntPtr, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Byte, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByVal data As String, ByVal size As Int32) As Int32
    End Function
    ''' <summary>
    ''' Like the Get form, the Boolean is marshaled as a four-byte value.
    ''' </summary>
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Boolean, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Short, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Int32, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Long, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As UShort, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As UInt32, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As ULong, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Single, ByVal size As Int32) As Int32
    End Function
    <System.Runtime.InteropServices.DllImportAttribute("dshdr2.dll", EntryPoint:="_D_PutItem@16", CharSet:=System.Runtime.InteropServices.CharSet.Ansi)> _
    Overloads Shared Function D_PutItem(ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Double, ByVal size As Int32) As Int32
    End Function
    ' Alias names for Put Item
    Declare Function D_PutItem_A Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByVal data As String, ByVal size As Int32) As Int32
    Declare Function D_PutItem_B Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Byte, ByVal size As Int32) As Int32
    Declare Function D_PutItem_BOOL Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Byte, ByVal size As Int32) As Int32
    ''' <summary>
    ''' Takes Byte rather than SByte, so a signed value has to be converted to its byte pattern
    ''' before the call.
    ''' </summary>
    Declare Function D_PutItem_I1 Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Byte, ByVal size As Int32) As Int32
    Declare Function D_PutItem_I2 Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Int16, ByVal size As Int32) As Int32
    Declare Function D_PutItem_I4 Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Int32, ByVal size As Int32) As Int32
    Declare Function D_PutItem_I8 Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Int64, ByVal size As Int32) As Int32
    Declare Function D_PutItem_U1 Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Byte, ByVal size As Int32) As Int32
    Declare Function D_PutItem_U2 Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As UInt16, ByVal size As Int32) As Int32
    Declare Function D_PutItem_U4 Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As UInt32, ByVal size As Int32) As Int32
    Declare Function D_PutItem_U8 Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As UInt64, ByVal size As Int32) As Int32
    Declare Function D_PutItem_F4 Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Single, ByVal size As Int32) As Int32
    Declare Function D_PutItem_F8 Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Double, ByVal size As Int32) As Int32
    Declare Function D_PutItem_BOOL Lib "dshdr2.dll" Alias "_D_PutItem@16" (ByRef msg As DSHMSG, ByVal icode As Int32, ByRef data As Boolean, ByVal size As Int32) As Int32

    ''' <summary>
    ''' Same five-argument shape as D_GetItemByPos, and likewise only a Byte() form exists.
    ''' </summary>
    Declare Function D_PutItemByPos Lib "dshdr2.dll" Alias "_D_PutItemByPos@20" (ByRef msg As DSHMSG, ByVal pos As Int32, ByVal icode As Int32, ByVal data() As Byte, ByVal size As Int32) As Int32

    '-------------------------------------------------------------------------------------
    ' Other 
    '-------------------------------------------------------------------------------------
    Declare Function D_GetItemCodeSize Lib "dshdr2.dll" Alias "_D_GetItemCodeSize@4" (ByVal icode As Int32) As Int32
    ''' <summary>
    ''' Unlike D_GetItemCodeSize, this takes the message itself plus a maxcount.
    ''' </summary>
    Declare Function D_GetItemSize Lib "dshdr2.dll" Alias "_D_GetItemSize@12" (ByRef msg As DSHMSG, ByVal icode As Int32, ByVal maxcount As Int32) As Int32
    ''' <summary>
    ''' Returns an Int32 status. Note that EI_NOT_READY shares the value 1 with EI_POLL_TRUE.
    ''' </summary>
    Declare Function D_CheckReady Lib "dshdr2.dll" Alias "_D_CheckReady@4" (ByVal dvno As Int32) As Int32

    ''' <summary>
    ''' Declared without As, so each constant is typed as Integer from its literal.
    ''' </summary>
    Public Const AVAILABLE_TRID = 1
    Public Const AVAILABLE_MEMORY = 2
    '-------------------------------------------------------------------------------------
    ' define for Item Code
    '-------------------------------------------------------------------------------------
    Public Const ITEM_L = 0
    ''' <summary>
    ''' Item codes reach the library unchanged as icode, so these values must stay exactly as the
    ''' library defines them. They are not in ascending order by type. For example, ITEM_I8 is 24
    ''' while ITEM_I1 is 25.
    ''' </summary>
    Public Const ITEM_A = 16
    Public Const ITEM_J = 17
    Public Const ITEM_B = 8
    Public Const ITEM_I1 = 25
    Public Const ITEM_I2 = 26
    Public Const ITEM_I4 = 28
    Public Const ITEM_I8 = 24
    Public Const ITEM_U1 = 41
    Public Const ITEM_U2 = 42
    Public Const ITEM_U4 = 44
    Public Const ITEM_U8 = 40
    Public Const ITEM_F4 = 36
    Public Const ITEM_F8 = 32
    ''' <summary>
    ''' Differs from ITEM_B by one. D_GetItem_B and D_GetItem_BOOL are separate names even though
    ''' one overload of each passes a Byte.
    ''' </summary>
    Public Const ITEM_BOOL = 9
    Public Const ICODE_END = 61

    '-------------------------------------------------------------------------------------
    ' define for Error Code
    '-------------------------------------------------------------------------------------
    Public Const EI_NORMAL As Integer = 0
    ''' <summary>
    ''' The non-negative status values run from 0 to 3. Every constant from EI_ERROR down is
    ''' negative, so a test of result &lt; 0 catches each failure code listed here.
    ''' </summary>
    Public Const EI_POLL_TRUE As Integer = 1
    Public Const EI_SEND_OK As Integer = 2
    Public Const EI_SEND_W2_OK As Integer = 3

    Public Const EI_ERROR As Integer = -1
    Public Const EI_DVR_NOT_OPENED As Integer = -2
    Public Const EI_DVR_ALREADY_OPENED As Integer = -3
    Public Const EI_DEVICE_NOT_OPENED As Integer = -4
    Public Const EI_DEVICE_ALREADY_OPENED As Integer = -5
    Public Const EI_DEVICE_UNDEFINED As Integer = -6
    Public Const EI_PORT_NOT_OPENED As Integer = -7
    Public Const EI_PORT_ALREADY_OPENED As Integer = -8
    Public Const EI_PORT_UNDEFINED As Integer = -9
    Public Const EI_POLL_FALSE As Integer = -10
    Public Const EI_SEND_FAIL As Integer = -11
    ''' <summary>
    ''' Both this and EI_TRID_NOT_FOUND come from calls that take a trid, so the id passed in must
    ''' be one the library handed out.
    ''' </summary>
    Public Const EI_TRID_BUSY As Integer = -12
    Public Const EI_TRID_NOT_FOUND As Integer = -13
    Public Const EI_TR_TIMEOUT As Integer = -14
    Public Const EI_ABORT As Integer = -15
    Public Const EI_DATA_ITEM_ERR As Integer = -16
    Public Const EI_TYPE_ERR As Integer = -17
    Public Const EI_ITEM_POS_ERR As Integer = -18
    Public Const EI_ARRAY_SIZE_ERR As Integer = -19
    Public Const EI_MSG_FORMAT_ERR As Integer = -20
    Public Const EI_MSG_SIZE_ERR As Integer = -21
    ''' <summary>
    ''' Pairs with EI_SEND_W2_OK above, one sign on each side.
    ''' </summary>
    Public Const EI_SEND_W2_FAIL As Integer = -22

    ''' <summary>
    ''' Has the same value as EI_POLL_TRUE, so a returned 1 can only be read in light of which call
    ''' returned it.
    ''' </summary>
    Public Const EI_NOT_READY As Integer = 1
    '
    ' Debug Information Item Code
    '
    Public Const TCPIP_NOT_CONNECTED = 0
    ''' <summary>
    ''' These three values overlap numerically with the EI_ and DSH_P_ constants, so a value means
    ''' something only together with the item or parameter it belongs to.
    ''' </summary>
    Public Const HSMS_NOT_SELECTED = 1
    Public Const HSMS_SELECTED = 2

    ''' <summary>
    ''' Each of the three DSH_P_ pairs reuses 0 and 1, so a value is meaningful only with the
    ''' parameter it is passed for.
    ''' </summary>
    Public Const DSH_P_SECS = 0
    Public Const DSH_P_HSMS = 1
    Public Const DSH_P_EQUPMENT = 0
    Public Const DSH_P_HOST = 1
    Public Const DSH_P_ACTIVE = 0
    Public Const DSH_P_PASSIVE = 1

    '-------------------------------------------------------------------------------------
    ' Global declare function
    '-------------------------------------------------------------------------------------
    Declare Function D_ChangePortInfo Lib "dshdr2.dll" Alias "_D_ChangePortInfo@12" (ByVal ptno As Int32, ByVal PortParaId As Int32, ByVal para As Int32) As Int32
    Declare Function D_ChangeDeviceInfo Lib "dshdr2.dll" Alias "_D_ChangeDeviceInfo@12" (ByVal dvno As Int32, ByVal DeviceParaId As Int32, ByVal para As Int32) As Int32
    ''' <summary>
    ''' The event is passed as a raw handle. The marshaler keeps no owning .NET object alive, so the
    ''' caller must keep whatever owns the handle alive while the library may still signal it.
    ''' </summary>
    Declare Function D_SetPortEvent Lib "dshdr2.dll" Alias "_D_SetPortEvent@8" (ByVal ptno As Int32, ByVal Evt As System.IntPtr) As Int32
    Declare Function D_SetDeviceEvent Lib "dshdr2.dll" Alias "_D_SetDeviceEvent@8" (ByVal dvno As Int32, ByVal Evt As System.IntPtr) As Int32
    ''' <summary>
    ''' tvalue and the handle are the only arguments, and D_StopTimer takes just the handle. The
    ''' handle is therefore what identifies the timer.
    ''' </summary>
    Declare Function D_StartTimer Lib "dshdr2.dll" Alias "_D_StartTimer@8" (ByVal tvalue As Int32, ByVal Evt As System.IntPtr) As Int32
    Declare Function D_StopTimer Lib "dshdr2.dll" Alias "_D_StopTimer@4" (ByVal Evt As System.IntPtr) As Int32

    ''' <summary>
    ''' Same entry as D_GetDebugInfo, but the second argument is the address of one Int32, so the
    ''' library writes a single integer into the caller's variable.
    ''' </summary>
    Declare Function D_GetDebugInfo_trid Lib "dshdr2.dll" Alias "_D_GetDebugInfo@8" (ByVal item_info As Int32, ByRef value As Int32) As Int32
    ''' <summary>
    ''' The Byte() and IntPtr forms pass a bare pointer with no length, so the buffer must be large
    ''' enough for whatever the library writes for that item_info.
    ''' </summary>
    Declare Function D_GetDebugInfo Lib "dshdr2.dll" Alias "_D_GetDebugInfo@8" (ByVal item_info As Int32, ByVal value() As Byte) As Int32
    Declare Function D_GetDebugInfo Lib "dshdr2.dll" Alias "_D_GetDebugInfo@8" (ByVal item_info As Int32, ByVal value As System.IntPtr) As Int32

    Declare Sub D_SetLogFile Lib "dshdr2.dll" Alias "_D_SetLogFile@8" (ByVal NewFileName() As Byte, ByVal OldFileName() As Byte)
    ''' <summary>
    ''' Both file names are converted to ANSI, as with D_StartDriver.
    ''' </summary>
    Declare Sub D_SetLogFile Lib "dshdr2.dll" Alias "_D_SetLogFile@8" (ByVal NewFileName As String, ByVal OldFileName As String)
    Declare Sub D_SetLogPara Lib "dshdr2.dll" Alias "_D_SetLogPara@8" (ByVal max_line As Int32, ByVal margine As Int32)
    ''' <summary>
    ''' Only a Byte() form is declared, so text must be encoded to bytes before it is logged.
    ''' </summary>
    Declare Sub D_PrintLog Lib "dshdr2.dll" Alias "_D_PrintLog@4" (ByVal s() As Byte)
    Declare Sub D_LogFormat Lib "dshdr2.dll" Alias "_D_LogFormat@4" (ByVal dsh_fmt As Int32)
    Declare Sub D_GetSerialNo Lib "dshdr2.dll" Alias "_D_GetSerialNo@4" (ByVal buff() As Byte)
    Declare Sub D_GetSerialNo Lib "dshdr2.dll" Alias "_D_GetSerialNo@4" (ByVal buff As System.IntPtr)

End Class
