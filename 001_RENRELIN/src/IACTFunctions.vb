''' <summary>
''' Declares a COM contract that is exposed only through IDispatch, so callers bind late by name and
''' dispatch ID rather than through a vtable, and the fixed GUID gives the interface a stable
''' identity for registration. Its members cover logging in and out, building and posting records
''' field by field or from one XML string, opening a table for reading and moving through its rows,
''' and reading values, counts and error text. Every argument and result is a String, Integer or
''' Boolean, all of which script callers can pass as variants.
''' </summary>
<Global.System.Runtime.InteropServices.GuidAttribute("951FCF80-0395-4D7D-A1C1-32D596835607"), Global.System.Runtime.InteropServices.InterfaceTypeAttribute(Global.System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface IACTFunctions
''' <summary>
''' The DispIds 1 to 23 are the numbers that late-bound callers resolve member names to, so changing
''' or reusing one breaks any client that has stored it. Shared is written in brackets because it is
''' a Visual Basic keyword.
''' </summary>
<Global.System.Runtime.InteropServices.DispIdAttribute(1)> _
Sub Login(ByVal [Shared] As Boolean, ByVal Username As String, ByVal Password As String, ByVal DBHost As String, ByVal DBName As String)
<Global.System.Runtime.InteropServices.DispIdAttribute(2)> _
Sub LogOut()
<Global.System.Runtime.InteropServices.DispIdAttribute(3)> _
Function Command(ByVal Name As String, ByVal StringCommand As String, ByVal IntCommand As Integer) As String
<Global.System.Runtime.InteropServices.DispIdAttribute(4)> _
Function GetAvailableGroups() As String
<Global.System.Runtime.InteropServices.DispIdAttribute(5)> _
Sub BeginExport()
<Global.System.Runtime.InteropServices.DispIdAttribute(6)> _
Sub EndExport()
<Global.System.Runtime.InteropServices.DispIdAttribute(7)> _
Sub NewRecord(ByVal ParentRecord As String, ByVal RecordType As String, ByVal NewRecordName As String)
<Global.System.Runtime.InteropServices.DispIdAttribute(8)> _
Function PostRecord() As String
<Global.System.Runtime.InteropServices.DispIdAttribute(9)> _
Sub SetValue(ByVal Name As String, ByVal Value As String)
<Global.System.Runtime.InteropServices.DispIdAttribute(10)> _
Sub SetValues(ByVal XML As String)
''' <summary>
''' FieldsNeeded is a single string, so any list of fields has to be packed into it by the caller.
''' </summary>
<Global.System.Runtime.InteropServices.DispIdAttribute(11)> _
Sub BeginImport(ByVal TableName As String, ByVal FieldsNeeded As String)
<Global.System.Runtime.InteropServices.DispIdAttribute(12)> _
Sub EndImport()
<Global.System.Runtime.InteropServices.DispIdAttribute(13)> _
Function GetValue(ByVal Name As String) As String
<Global.System.Runtime.InteropServices.DispIdAttribute(14)> _
Function GetValues() As String
<Global.System.Runtime.InteropServices.DispIdAttribute(15)> _
Sub MoveNext()
<Global.System.Runtime.InteropServices.DispIdAttribute(16)> _
Sub MoveLast()
<Global.System.Runtime.InteropServices.DispIdAttribute(17)> _
Sub MoveFirst()
<Global.System.Runtime.InteropServices.DispIdAttribute(18)> _
Sub MovePrev()
<Global.System.Runtime.InteropServices.DispIdAttribute(19)> _
Function ErrorText() As String
<Global.System.Runtime.InteropServices.DispIdAttribute(20)> _
Function RecordCount() As Integer
<Global.System.Runtime.InteropServices.DispIdAttribute(21)> _
Function BOF() As Boolean
<Global.System.Runtime.InteropServices.DispIdAttribute(22)> _
Function EOF() As Boolean
<Global.System.Runtime.InteropServices.DispIdAttribute(23)> _
Function GetCompany(ByVal CompanyName As String) As String
End Interface
