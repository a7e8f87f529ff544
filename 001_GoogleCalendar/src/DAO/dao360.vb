Imports GoogleCalendar
Imports System.Runtime.InteropServices
Imports System.Reflection

Namespace Global.DAO

#Region "Collections"
    <ComImport, _
    Guid("000000A0-0000-0010-8000-00AA006D2EA4"), _
    TypeIdentifier()> _
    Public Interface _Collection
    End Interface

    <ComImport, _
    Guid("000000A2-0000-0010-8000-00AA006D2EA4"), _
    TypeIdentifier()> _
    Public Interface _DynaCollection
        Inherits _Collection
    End Interface

    ''' <summary>
    ''' Embedded COM types: GUIDs and DispIds must match the DAO type library, and only the members
    ''' declared here are callable.
    ''' </summary>
    <ComImport, _
    Guid("00000073-0000-0010-8000-00AA006D2EA4"), _
    TypeIdentifier()> _
    Public Interface Databases
        Inherits _Collection
        ''' <summary>
        ''' DispId 0 makes Item the default member, so a collection can be indexed by name or
        ''' position.
        ''' </summary>
        <DispId(0)> _
        Default Shadows ReadOnly Property Item(<[In]()> <MarshalAs(UnmanagedType.Struct)> ByVal Index As Object) As Database
    End Interface

    <ComImport, _
    Guid("0000004B-0000-0010-8000-00AA006D2EA4"), _
    TypeIdentifier()> _
    Public Interface TableDefs
        Inherits _DynaCollection
        <DispId(0)> _
        Default Shadows ReadOnly Property Item(<[In]()> <MarshalAs(UnmanagedType.Struct)> ByVal Index As Object) As TableDef
    End Interface

    <ComImport, _
    Guid("00000053-0000-0010-8000-00AA006D2EA4"), _
    TypeIdentifier()> _
    Public Interface Fields
        Inherits _DynaCollection
        <DispId(0)> _
        Default Shadows ReadOnly Property Item(<[In]()> <MarshalAs(UnmanagedType.Struct)> ByVal Index As Object) As Field
    End Interface

#End Region

#Region "Objects"
    <ComImport, _
    Guid("0000000A-0000-0010-8000-00AA006D2EA4"), _
    TypeIdentifier()> _
    Public Interface _DAO
    End Interface

    <ComImport, _
    Guid("00000021-0000-0010-8000-00AA006D2EA4"), _
    TypeIdentifier()> _
    Public Interface _DBEngine
        Inherits _DAO
        Function OpenDatabase( _
           <[In]()> <MarshalAs(UnmanagedType.BStr)> ByVal Name As String, _
           <[In](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Options As Object = Nothing, _
           <[In](), MarshalAs(UnmanagedType.Struct)> Optional ByVal [ReadOnly] As Object = Nothing, _
           <[In](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Connect As Object = Nothing) As Database
    End Interface

    ''' <summary>
    ''' New DBEngine creates the COM class DBEngineClass, which the Access database engine
    ''' registers.
    ''' </summary>
    <ComImport, _
    Guid("00000021-0000-0010-8000-00AA006D2EA4"), _
    CoClass(GetType(DBEngineClass)), _
    TypeIdentifier()> _
    Public Interface DBEngine
        Inherits _DBEngine
    End Interface

    ''' <summary>
    ''' Declaring no class interface means the engine object is reached only through the DBEngine
    ''' interface, never through members of this class.
    ''' </summary>
    <ComImport, _
    Guid("00000100-0000-0010-8000-00AA006D2EA4"), _
    ClassInterface(ClassInterfaceType.None)> _
    Public Class DBEngineClass
    End Class

    ''' <summary>
    ''' TableDef declares no members here, so a table definition taken from TableDefs exposes
    ''' nothing further through this interface.
    ''' </summary>
    <ComImport, _
    Guid("00000049-0000-0010-8000-00AA006D2EA4"), _
    TypeIdentifier()> _
    Public Interface TableDef
        Inherits _DAO
    End Interface

    ''' <summary>
    ''' DefaultMember and DispId 0 both point at Value, so a field can be read or assigned as a
    ''' whole; Object is marshaled as a VARIANT.
    ''' </summary>
    <ComImport, _
    Guid("00000051-0000-0010-8000-00AA006D2EA4"), _
    DefaultMember("Value"), _
    TypeIdentifier()> _
    Public Interface Field
        Inherits _DAO
        <DispId(0)> _
        Property Value() As <MarshalAs(UnmanagedType.Struct)> Object
    End Interface

    ''' <summary>
    ''' The values are powers of two. Visual Basic widens the enum to Integer implicitly, so a
    ''' member can be passed straight to Recordset.Update.
    ''' </summary>
    Public Enum UpdateTypeEnum
        dbUpdateRegular = 1
        dbUpdateCurrentRecord = 2
        ''' <summary>
        ''' The Update default of 1 equals dbUpdateRegular.
        ''' </summary>
        dbUpdateBatch = 4
    End Enum

    ''' <summary>
    ''' Shadows hides the same-named members of the base interface so these declarations are used.
    ''' </summary>
    <ComImport, _
    Guid("00000071-0000-0010-8000-00AA006D2EA4"), _
    DefaultMember("TableDefs"), _
    TypeIdentifier()> _
    Public Interface Database
        Inherits _DAO
        ''' <summary>
        ''' DispId 0 and DefaultMember both name TableDefs, so a Database indexed without a member
        ''' name resolves to its table definitions.
        ''' </summary>
        <DispId(0)> _
        Shadows ReadOnly Property TableDefs() As TableDefs
        <DispId(1610809358)> _
        Shadows Sub Close()
        ''' <summary>
        ''' Name may be a table name, query name or SQL text. Type, Options and LockEdit go to DAO
        ''' as VARIANTs, so any value type may be passed.
        ''' </summary>
        <DispId(1610809383)> _
        Shadows Function OpenRecordset( _
           <[In]()> <MarshalAs(UnmanagedType.BStr)> ByVal Name As String, _
           <[In](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Type As Object = Nothing, _
           <[In](), MarshalAs(UnmanagedType.Struct)> Optional ByVal Options As Object = Nothing, _
           <[In](), MarshalAs(UnmanagedType.Struct)> Optional ByVal LockEdit As Object = Nothing) As Recordset
    End Interface

    ''' <summary>
    ''' The usual order is OpenRecordset, then MoveFirst and MoveNext until EOF; to change data,
    ''' AddNew or Edit, set field values, then Update; Close when done.
    ''' </summary>
    <ComImport, _
    Guid("00000031-0000-0010-8000-00AA006D2EA4"), _
    DefaultMember("Fields"), _
    TypeIdentifier()> _
    Public Interface Recordset
        Inherits _DAO
        ''' <summary>
        ''' On an empty recordset EOF is already True, so check it before calling MoveFirst, which
        ''' raises an error when there are no records.
        ''' </summary>
        <DispId(105)> _
        Shadows ReadOnly Property EOF() As Boolean
        <DispId(0)> _
        Shadows ReadOnly Property Fields() As Fields
        ''' <summary>
        ''' AddNew starts a new-record buffer. Nothing is written until Update, and moving away
        ''' first discards the buffer.
        ''' </summary>
        <DispId(132)> _
        Shadows Sub AddNew()
        <DispId(133)> _
        Shadows Sub Close()
        ''' <summary>
        ''' Edit copies the current record into the edit buffer. Field assignments reach the table
        ''' only through a following Update.
        ''' </summary>
        <DispId(136)> _
        Shadows Sub Edit()
        <DispId(141)> _
        Shadows Sub MoveFirst()
        ''' <summary>
        ''' MoveNext past the last record leaves EOF True. Loops must test EOF after each move
        ''' rather than counting records.
        ''' </summary>
        <DispId(143)> _
        Shadows Sub MoveNext()
        ''' <summary>
        ''' Defaults of 1 and False apply when the caller omits the arguments.
        ''' </summary>
        <DispId(168)> _
        Shadows Sub Update( _
           <[In]()> Optional ByVal UpdateType As Integer = 1, _
           <[In]()> Optional ByVal Force As Boolean = False)
    End Interface

#End Region

End Namespace
