' Stand-in for the Act.Framework SDK (see ActFramework.vb): companies.
Imports Act.Framework.MutableEntities
Imports Act.Shared.Collections

Namespace Act.Framework.Companies

    Public Class Company
        Inherits NamedEntity(Of Company)

        Friend Sub New(ByVal db As Database, ByVal row As DataRow)
            MyBase.New(db, row)
        End Sub
    End Class

    Public Class CompanyList
        Inherits ReadOnlyCollection(Of Company)

        Friend Sub New(ByVal companies As IList(Of Company))
            MyBase.New(companies)
        End Sub
    End Class

    Public Class CompanyFieldDescriptor
        Inherits FieldDescriptor

        Friend Sub New(ByVal column As DataColumn)
            MyBase.New(column)
        End Sub
    End Class

    Public Class CompanyManager
        Private ReadOnly Db As Database

        Friend Sub New(ByVal db As Database)
            Me.Db = db
        End Sub

        Public Function GetCompanies(ByVal sort() As SortCriteria) As CompanyList
            Return New CompanyList(SortCriteria.Sort(Db.Records("TBL_COMPANY", Function(row) New Company(Db, row)), sort))
        End Function

        Public Function GetCompaniesByID(ByVal sort() As SortCriteria, ByVal ParamArray ids() As Guid) As CompanyList
            Return New CompanyList(GetCompanies(sort).Where(Function(company) ids.Contains(company.ID)).ToList())
        End Function

        Public Function CreateCompany() As Company
            Return New Company(Db, Db.NewRow("TBL_COMPANY"))
        End Function

        ''' <summary>
        ''' isRealName is ignored, so name must be TABLE.COLUMN; in the Act SDK the flag tells a
        ''' real column name from a display name.
        ''' </summary>
        Public Function GetCompanyFieldDescriptor(ByVal name As String, ByVal isRealName As Boolean) As CompanyFieldDescriptor
            Return New CompanyFieldDescriptor(Db.Column("TBL_COMPANY", name))
        End Function
    End Class

End Namespace
