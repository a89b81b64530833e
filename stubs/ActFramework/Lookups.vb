' Stand-in for the Act.Framework SDK (see ActFramework.vb): looking companies up by their fields.
Imports Act.Framework.Companies
Imports Act.Shared.Collections

Namespace Act.Framework.Lookups

    Public Enum LogicalOperator
        None = 0
    End Enum

    Public Enum OperatorEnum
        Equal = 3
    End Enum

    Public Class CriteriaColumn
        Friend ReadOnly Column As DataColumn

        Friend Sub New(ByVal column As DataColumn)
            Me.Column = column
        End Sub
    End Class

    ''' <summary>
    ''' One condition of a lookup: the column's field equals value. Equal is the only operator.
    ''' </summary>
    Public Class Criteria
        Friend ReadOnly Column As CriteriaColumn
        Friend ReadOnly Value As Object

        ''' <summary>
        ''' The logical operator, the parentheses and the operator are ignored here, so the criteria
        ''' always join by AND on equality, unlike the Act SDK, which builds the lookup from them.
        ''' </summary>
        Public Sub New(ByVal logical As LogicalOperator, ByVal openParentheses As Integer, ByVal closeParentheses As Integer, ByVal column As CriteriaColumn, ByVal [operator] As OperatorEnum, ByVal value As Object)
            Me.Column = column
            Me.Value = value
        End Sub
    End Class

    Public Class CompanyLookup
        Private ReadOnly Companies As List(Of Company)

        Friend Sub New(ByVal companies As List(Of Company))
            Me.Companies = companies
        End Sub

        Public Function GetCompanies(ByVal sort() As SortCriteria) As CompanyList
            Return New CompanyList(SortCriteria.Sort(Companies, sort))
        End Function
    End Class

    Public Class LookupManager
        Private ReadOnly Db As Database

        Friend Sub New(ByVal db As Database)
            Me.Db = db
        End Sub

        Public Function GetCriteriaColumn(ByVal tableName As String, ByVal fieldName As String, ByVal isRealName As Boolean) As CriteriaColumn
            Return New CriteriaColumn(Db.Column(tableName, tableName & "." & fieldName))
        End Function

        ''' <summary>
        ''' The companies whose fields equal every criterion's value, ignoring case.
        ''' </summary>
        Public Function LookupCompaniesReplace(ByVal criteria() As Criteria) As CompanyLookup
            Dim companies As CompanyList = New CompanyManager(Db).GetCompanies(Nothing)
            Return New CompanyLookup(companies.Where(Function(company) criteria.All(Function(criterion) String.Equals(company.Field(criterion.Column.Column.ColumnName), Convert.ToString(criterion.Value), StringComparison.OrdinalIgnoreCase))).ToList())
        End Function
    End Class

End Namespace
