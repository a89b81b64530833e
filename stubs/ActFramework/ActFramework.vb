' Stand-in for the Act.Framework SDK, which no package registry serves: it keeps each database in
' one DataSet XML file and has only the members that the two RENRELIN parts call.
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Lookups
Imports Act.Framework.MutableEntities
Imports Act.Shared.Collections

Namespace Act.Framework

    Public Class ActFramework
        Private Db As Database

        Public Sub LogOn(ByVal databaseFile As String, ByVal userName As String, ByVal password As String)
            ' The stand-in has no user accounts, so the password is not checked.
            If String.IsNullOrEmpty(userName) Then Throw New ArgumentException("The user name is empty.")
            If String.IsNullOrEmpty(databaseFile) Then Throw New ArgumentException("The database name is empty.")
            Db = New Database(databaseFile)
        End Sub

        ''' <summary>
        ''' The stand-in serves every host from this machine: databaseName is the file.
        ''' </summary>
        Public Sub LogOn(ByVal userName As String, ByVal password As String, ByVal host As String, ByVal databaseName As String)
            LogOn(databaseName, userName, password)
        End Sub

        Public Sub LogOff()
            Db = Nothing
        End Sub

        Private Function Open() As Database
            If Db Is Nothing Then Throw New InvalidOperationException("Nobody is logged on.")
            Return Db
        End Function

        Public ReadOnly Property Contacts As ContactManager
            Get
                Return New ContactManager(Open())
            End Get
        End Property

        Public ReadOnly Property Groups As GroupManager
            Get
                Return New GroupManager(Open())
            End Get
        End Property

        Public ReadOnly Property Companies As CompanyManager
            Get
                Return New CompanyManager(Open())
            End Get
        End Property

        Public ReadOnly Property Lookups As LookupManager
            Get
                Return New LookupManager(Open())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One database: a DataSet of text fields, read from its file and written back on every save.
    ''' </summary>
    Friend Class Database
        Friend ReadOnly Data As New DataSet("ActDatabase")
        Private ReadOnly FileName As String

        Friend Sub New(ByVal fileName As String)
            Me.FileName = fileName
            AddTable("TBL_CONTACT", "ID", "CONTACT", "FIRSTNAME", "LASTNAME", "EMAIL", "COMPANYID")
            AddTable("TBL_GROUP", "ID", "NAME", "PARENTID")
            AddTable("TBL_COMPANY", "ID", "NAME", "PARENTID")
            AddTable("TBL_GROUP_CONTACT", "GROUPID", "CONTACTID")
            If IO.File.Exists(fileName) Then Data.ReadXml(fileName, XmlReadMode.IgnoreSchema) Else Save()
        End Sub

        Private Sub AddTable(ByVal name As String, ByVal ParamArray columns() As String)
            Dim table As DataTable = Data.Tables.Add(name)
            For Each column As String In columns
                table.Columns.Add(column, GetType(String))
            Next
        End Sub

        Friend Sub Save()
            Data.WriteXml(FileName)
        End Sub

        ''' <summary>
        ''' The column that field names as TABLE.COLUMN, in any case, when it is one of table's.
        ''' </summary>
        Friend Function Column(ByVal table As String, ByVal field As String) As DataColumn
            Dim parts() As String = If(field, "").Split("."c)
            If Data.Tables.Contains(table) AndAlso parts.Length = 2 AndAlso String.Equals(parts(0), table, StringComparison.OrdinalIgnoreCase) AndAlso Data.Tables(table).Columns.Contains(parts(1)) Then
                Return Data.Tables(table).Columns(parts(1))
            End If
            Throw New ArgumentException("Unknown field """ & field & """ in " & table & ".")
        End Function

        ''' <summary>
        ''' A new, unsaved row with a new ID.
        ''' </summary>
        Friend Function NewRow(ByVal table As String) As DataRow
            Dim row As DataRow = Data.Tables(table).NewRow()
            row("ID") = Guid.NewGuid().ToString()
            Return row
        End Function

        Friend Function Records(Of T)(ByVal table As String, ByVal make As Func(Of DataRow, T)) As List(Of T)
            Return Data.Tables(table).Rows.Cast(Of DataRow)().Select(make).ToList()
        End Function
    End Class

End Namespace

Namespace Act.Framework.MutableEntities

    ''' <summary>
    ''' The base of Contact, Group and Company: one row of the database.
    ''' </summary>
    Public MustInherit Class MutableEntity
        Friend ReadOnly Db As Database
        Friend ReadOnly Row As DataRow

        Friend Sub New(ByVal db As Database, ByVal row As DataRow)
            Me.Db = db
            Me.Row = row
        End Sub

        Public ReadOnly Property ID As Guid
            Get
                Return New Guid(Field("ID"))
            End Get
        End Property

        ''' <summary>
        ''' Saves the record, adding it when it is new, and writes the file.
        ''' </summary>
        Public Sub Update()
            If Row.RowState = DataRowState.Detached Then Row.Table.Rows.Add(Row)
            Db.Save()
        End Sub

        ''' <summary>
        ''' A field never set reads "".
        ''' </summary>
        Friend Property Field(ByVal column As String) As String
            Get
                Return If(IsDBNull(Row(column)), "", CStr(Row(column)))
            End Get
            Set(ByVal value As String)
                Row(column) = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The base of Group and Company: a named record that can sit under a parent of its own kind.
    ''' </summary>
    Public MustInherit Class NamedEntity(Of T As MutableEntity)
        Inherits MutableEntity

        Friend Sub New(ByVal db As Database, ByVal row As DataRow)
            MyBase.New(db, row)
        End Sub

        Public Property Name As String
            Get
                Return Field("NAME")
            End Get
            Set(ByVal value As String)
                Field("NAME") = value
            End Set
        End Property

        Public Sub SetParent(ByVal parent As T)
            Field("PARENTID") = parent.ID.ToString()
            Db.Save()
        End Sub
    End Class

    ''' <summary>
    ''' The base of the three field descriptors: reads and writes one field of a record.
    ''' </summary>
    Public MustInherit Class FieldDescriptor
        Inherits PropertyDescriptor
        Private ReadOnly Column As String

        Friend Sub New(ByVal column As DataColumn)
            MyBase.New(column.Table.TableName & "." & column.ColumnName, Nothing)
            Me.Column = column.ColumnName
        End Sub

        Public Overrides Function GetValue(ByVal component As Object) As Object
            Return CType(component, MutableEntity).Field(Column)
        End Function

        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)
            CType(component, MutableEntity).Field(Column) = Convert.ToString(value)
        End Sub

        Public Overrides ReadOnly Property ComponentType As Type
            Get
                Return GetType(MutableEntity)
            End Get
        End Property

        Public Overrides ReadOnly Property PropertyType As Type
            Get
                Return GetType(String)
            End Get
        End Property

        Public Overrides ReadOnly Property IsReadOnly As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean
            Return False
        End Function

        Public Overrides Sub ResetValue(ByVal component As Object)
        End Sub

        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean
            Return True
        End Function
    End Class

End Namespace

Namespace Act.Shared.Collections

    Public Class SortCriteria
        Private ReadOnly Descriptor As PropertyDescriptor
        Private ReadOnly Direction As ListSortDirection

        Public Sub New(ByVal descriptor As PropertyDescriptor, ByVal direction As ListSortDirection)
            Me.Descriptor = descriptor
            Me.Direction = direction
        End Sub

        ''' <summary>
        ''' The records in their order, or, with criteria, sorted by each criterion's field in its
        ''' direction, ignoring case.
        ''' </summary>
        Friend Shared Function Sort(Of T)(ByVal records As IEnumerable(Of T), ByVal criteria() As SortCriteria) As List(Of T)
            If criteria IsNot Nothing Then
                For i As Integer = criteria.Length - 1 To 0 Step -1
                    Dim criterion As SortCriteria = criteria(i)
                    Dim key As Func(Of T, String) = Function(record) CStr(criterion.Descriptor.GetValue(record))
                    If criterion.Direction = ListSortDirection.Ascending Then
                        records = records.OrderBy(key, StringComparer.OrdinalIgnoreCase)
                    Else
                        records = records.OrderByDescending(key, StringComparer.OrdinalIgnoreCase)
                    End If
                Next
            End If
            Return records.ToList()
        End Function
    End Class

End Namespace
