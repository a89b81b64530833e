' Stand-in for the Act.Framework SDK (see ActFramework.vb): contacts.
Imports Act.Framework.Companies
Imports Act.Framework.MutableEntities
Imports Act.Shared.Collections

Namespace Act.Framework.Contacts

    Public Class Contact
        Inherits MutableEntity

        Friend Sub New(ByVal db As Database, ByVal row As DataRow)
            MyBase.New(db, row)
        End Sub
    End Class

    Public Class ContactList
        Inherits ReadOnlyCollection(Of Contact)

        Friend Sub New(ByVal contacts As IList(Of Contact))
            MyBase.New(contacts)
        End Sub
    End Class

    Public Class ContactFieldDescriptor
        Inherits FieldDescriptor

        Friend Sub New(ByVal column As DataColumn)
            MyBase.New(column)
        End Sub
    End Class

    Public Class ContactManager
        Private ReadOnly Db As Database

        Friend Sub New(ByVal db As Database)
            Me.Db = db
        End Sub

        Public Function GetContacts(ByVal sort() As SortCriteria) As ContactList
            Return New ContactList(SortCriteria.Sort(Db.Records("TBL_CONTACT", Function(row) New Contact(Db, row)), sort))
        End Function

        Public Function GetContactsByID(ByVal sort() As SortCriteria, ByVal ParamArray ids() As Guid) As ContactList
            Return New ContactList(GetContacts(sort).Where(Function(contact) ids.Contains(contact.ID)).ToList())
        End Function

        Public Function CreateContact() As Contact
            Return New Contact(Db, Db.NewRow("TBL_CONTACT"))
        End Function

        ''' <summary>
        ''' isRealName is ignored, so name must be TABLE.COLUMN; in the Act SDK the flag tells a
        ''' real column name from a display name.
        ''' </summary>
        Public Function GetContactFieldDescriptor(ByVal name As String, ByVal isRealName As Boolean) As ContactFieldDescriptor
            Return New ContactFieldDescriptor(Db.Column("TBL_CONTACT", name))
        End Function

        Public Sub SetCompanyLink(ByVal contact As Contact, ByVal company As Company)
            contact.Field("COMPANYID") = company.ID.ToString()
        End Sub

        Public Function GetContactAsContactList(ByVal contact As Contact) As ContactList
            Return New ContactList({contact})
        End Function
    End Class

End Namespace
