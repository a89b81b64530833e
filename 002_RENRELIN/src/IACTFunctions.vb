' Declares the COM contract that late-bound clients use to reach the implementing class, with
' members grouped as session, export, import-cursor and status calls. Each member carries a fixed
' DispId, so clients that dispatch by number keep working as long as those numbers stay unchanged.
Imports System.Xml
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic

Imports ACT.Framework
Imports ACT.Framework.Tree
Imports ACT.Framework.Data
Imports ACT.Framework.Objects

''' <summary>
''' InterfaceIsIDispatch exposes these members only through IDispatch late binding, and the Guid
''' identifies the interface to COM, so changing either breaks registered clients.
''' </summary>
<Guid("DD5D3738-58DF-4DDE-8345-C01E6F419CFE"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface IACTFunctions
    ''' <summary>
    ''' Shared is bracketed because it is a VB keyword used here as a parameter name.
    ''' </summary>
    <DispId(1)> Sub Login(ByVal [Shared] As Boolean, ByVal Username As String, ByVal Password As String, ByVal DBHost As String, ByVal DBName As String)
    <DispId(2)> Sub LogOut()
    <DispId(3)> Function Command(ByVal Name As String, ByVal StringCommand As String, ByVal IntCommand As Integer) As String
    <DispId(4)> Function GetAvailableGroups() As String

    <DispId(5)> Sub BeginExport()
    <DispId(6)> Sub EndExport()
    <DispId(7)> Sub NewRecord(ByVal ParentRecord As String, ByVal RecordType As String, ByVal NewRecordName As String)
    <DispId(8)> Function PostRecord() As String
    <DispId(9)> Sub SetValue(ByVal Name As String, ByVal Value As String)
    <DispId(10)> Sub SetValues(ByVal XML As String)

    <DispId(11)> Sub BeginImport(ByVal TableName As String, ByVal FieldsNeeded As String)
    <DispId(12)> Sub EndImport()
    <DispId(13)> Function GetValue(ByVal Name As String) As String
    <DispId(14)> Function GetValues() As String
    <DispId(15)> Sub MoveNext()
    <DispId(16)> Sub MoveLast()
    <DispId(17)> Sub MoveFirst()
    <DispId(18)> Sub MovePrev()

    <DispId(19)> Function ErrorText() As String
    <DispId(20)> Function RecordCount() As Integer
    <DispId(21)> Function BOF() As Boolean
    <DispId(22)> Function EOF() As Boolean

    ''' <summary>
    ''' DispIds run from 1 to 23 without gaps, so a new member should take an unused number rather
    ''' than reuse one.
    ''' </summary>
    <DispId(23)> Function GetCompany(ByVal CompanyName As String) As String

End Interface
