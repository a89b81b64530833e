' Stand-in for the Act.Framework SDK (see ActFramework.vb): groups and their static members.
Imports Act.Framework.Contacts
Imports Act.Framework.MutableEntities
Imports Act.Shared.Collections

Namespace Act.Framework.Groups

    Public Class Group
        Inherits NamedEntity(Of Group)

        Friend Sub New(ByVal db As Database, ByVal row As DataRow)
            MyBase.New(db, row)
        End Sub

        ''' <summary>
        ''' Adds each contact that is not yet a member, and writes the file.
        ''' </summary>
        Public Sub AppendStaticContacts(ByVal contacts As ContactList)
            Dim members As DataTable = Db.Data.Tables("TBL_GROUP_CONTACT")
            Dim groupId As String = ID.ToString()
            For Each contact As Contact In contacts
                Dim contactId As String = contact.ID.ToString()
                If Not members.Rows.Cast(Of DataRow)().Any(Function(m) CStr(m("GROUPID")) = groupId AndAlso CStr(m("CONTACTID")) = contactId) Then
                    members.Rows.Add(groupId, contactId)
                End If
            Next
            Db.Save()
        End Sub
    End Class

    Public Class GroupList
        Inherits ReadOnlyCollection(Of Group)

        Friend Sub New(ByVal groups As IList(Of Group))
            MyBase.New(groups)
        End Sub
    End Class

    Public Class GroupFieldDescriptor
        Inherits FieldDescriptor

        Friend Sub New(ByVal column As DataColumn)
            MyBase.New(column)
        End Sub
    End Class

    Public Class GroupManager
        Private ReadOnly Db As Database

        Friend Sub New(ByVal db As Database)
            Me.Db = db
        End Sub

        Public Function GetGroups(ByVal sort() As SortCriteria) As GroupList
            Return New GroupList(SortCriteria.Sort(Db.Records("TBL_GROUP", Function(row) New Group(Db, row)), sort))
        End Function

        Public Function CreateGroup() As Group
            Return New Group(Db, Db.NewRow("TBL_GROUP"))
        End Function

        ''' <summary>
        ''' isRealName is ignored, so name must be TABLE.COLUMN; in the Act SDK the flag tells a
        ''' real column name from a display name.
        ''' </summary>
        Public Function GetGroupFieldDescriptor(ByVal name As String, ByVal isRealName As Boolean) As GroupFieldDescriptor
            Return New GroupFieldDescriptor(Db.Column("TBL_GROUP", name))
        End Function
    End Class

End Namespace
