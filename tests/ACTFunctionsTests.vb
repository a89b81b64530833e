''' <summary>
''' Drives RENRELIN.ACTFunctions through IACTFunctions, as a COM client does, on a new database
''' file of the Act.Framework stand-in. Built once against each part.
''' </summary>
Public Class ACTFunctionsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own temporary folder and
    ''' database file, and no test sees another's records.
    ''' </summary>
    Private ReadOnly Folder As String = Directory.CreateTempSubdirectory("renrelin").FullName
    Private ReadOnly DatabaseFile As String = Path.Combine(Folder, "test.xml")
    Private ReadOnly Act As IACTFunctions = New ACTFunctions()

    ''' <summary>
    ''' Every test therefore starts logged on with an export already begun; tests that read call
    ''' BeginImport themselves.
    ''' </summary>
    Public Sub New()
        Act.Login(False, "Chris", "", "", DatabaseFile)
        Act.BeginExport()
    End Sub

    ''' <summary>
    ''' Runs after each test and removes the folder with the database file in it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>
    ''' NewRecord, SetValues with fields given as name, value, name, value…, then PostRecord.
    ''' </summary>
    Private Function Post(ByVal parent As String, ByVal recordType As String, ByVal name As String, ByVal ParamArray fields() As String) As String
        ' Names and values go into the XML unescaped, so they must hold no markup characters, and
        ' fields must come in pairs, since fields(i + 1) is read for each name. For example,
        ' ("TBL_COMPANY.NAME", "Acme") gives
        ' <NewDataSet><Field><FieldName>TBL_COMPANY.NAME</FieldName><Value>Acme</Value></Field></NewDataSet>.
        Act.NewRecord(parent, recordType, name)
        Dim xml As String = "<NewDataSet>"
        For i As Integer = 0 To fields.Length - 1 Step 2
            xml &= "<Field><FieldName>" & fields(i) & "</FieldName><Value>" & fields(i + 1) & "</Value></Field>"
        Next
        Act.SetValues(xml & "</NewDataSet>")
        Assert.Equal("", Act.ErrorText())
        Dim id As String = Act.PostRecord()
        Assert.Equal("", Act.ErrorText())
        Return id
    End Function

    ''' <summary>
    ''' One field of the record with that ID, read through BeginImport and GetValue.
    ''' </summary>
    Private Function Read(ByVal table As String, ByVal id As String, ByVal field As String) As String
        ' Walks the records from the first and matches the ID field of the field's own table: for
        ' "TBL_COMPANY.PARENTID" it compares "TBL_COMPANY.ID" with id. It gives Nothing when no
        ' record matches, and it leaves the cursor on the matching record.
        Act.BeginImport(table, "")
        For i As Integer = 1 To Act.RecordCount()
            If Act.GetValue(field.Split("."c)(0) & ".ID") = id Then Return Act.GetValue(field)
            Act.MoveNext()
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Parses the XML that ACTFunctions returns and takes its first table, so columns are found by
    ''' name.
    ''' </summary>
    Private Shared Function Table(ByVal xml As String) As DataTable
        Dim data As New DataSet
        data.ReadXml(New StringReader(xml))
        Return data.Tables(0)
    End Function

    <Fact>
    Public Sub LogsOnBothWaysToOneDatabaseAndOff()
        ' Expects a second session, logged on with True, a password and a host where the
        ' constructor passed False, to see the group the first session posted, since both name the
        ' same file.
        Dim groupId As String = Post(Nothing, "Group", "Customers", "TBL_GROUP.NAME", "Customers")
        Dim other As IACTFunctions = New ACTFunctions()
        other.Login(True, "Chris", "secret", "localhost", DatabaseFile)
        Assert.Equal("", other.ErrorText())
        Assert.Equal(groupId, CStr(Table(other.GetAvailableGroups()).Rows(0)("GroupID")))
        other.LogOut()
        Assert.Equal("", other.ErrorText())
    End Sub

    <Fact>
    Public Sub ListsGroupsSortedByName()
        ' Posting beta before Alpha means a list left in posting order would fail the check on the
        ' order.
        Dim beta As String = Post(Nothing, "Group", "beta", "TBL_GROUP.NAME", "beta")
        Dim alpha As String = Post(Nothing, "Group", "Alpha", "TBL_GROUP.NAME", "Alpha")
        Dim xml As String = Act.GetAvailableGroups()
        Assert.StartsWith("<GroupList_DataSet>", xml)
        Dim groups As DataTable = Table(xml)
        Assert.Equal("GroupList_DataTable", groups.TableName)
        Assert.Equal({"Alpha", "beta"}, groups.Rows.Cast(Of DataRow).Select(Function(row) row("Group")))
        Assert.Equal({alpha, beta}, groups.Rows.Cast(Of DataRow).Select(Function(row) row("GroupID")))
    End Sub

    <Fact>
    Public Sub WritesCompaniesUnderTheirParentAndReusesThemByName()
        Dim acme As String = Post(Nothing, "Company", "Acme", "TBL_COMPANY.NAME", "Acme")
        ' The parent "acme" is given in lower case and the record type as "Companies", and the
        ' test expects both to reach the Acme company.
        Dim west As String = Post("acme", "Companies", "Acme West", "TBL_COMPANY.NAME", "Acme West")
        Assert.Equal(acme, Read("Companies", west, "TBL_COMPANY.PARENTID"))
        ' No Holdings company exists yet, so the test expects posting under it to create Holdings
        ' and file Acme East beneath it.
        Dim east As String = Post("Holdings", "Company", "Acme East", "TBL_COMPANY.NAME", "Acme East")
        Dim holdings As String = Act.GetCompany("Holdings")
        Assert.Equal(holdings, Read("Companies", east, "TBL_COMPANY.PARENTID"))
        ' A company posted under a name that exists, here in other case, gives back the existing
        ' ID, so the count is 4: Acme, Acme West, Holdings and Acme East.
        Assert.Equal(west, Post(Nothing, "Company", "ACME WEST", "TBL_COMPANY.NAME", "Acme West"))
        Act.BeginImport("Companies", "")
        Assert.Equal(4, Act.RecordCount())
    End Sub

    <Fact>
    Public Sub WritesGroupsAndFilesContactsIntoTheirGroup()
        Dim acme As String = Post(Nothing, "Company", "Acme", "TBL_COMPANY.NAME", "Acme")
        ' Customers does not exist yet; the test reads Key's parent and checks that a group named
        ' Customers was made for it.
        Dim key As String = Post("Customers", "Group", "Key", "TBL_GROUP.NAME", "Key")
        Dim customers As String = Read("Groups", key, "TBL_GROUP.PARENTID")
        Assert.Equal("Customers", Read("Groups", customers, "TBL_GROUP.NAME"))
        ' As with companies, reposting a group by an existing name in other case yields the
        ' existing ID rather than a new group.
        Assert.Equal(key, Post("customers", "Group", "KEY", "TBL_GROUP.NAME", "Key"))
        Act.BeginExport()
        ' The parent name is in capitals and the company field in lower case; the contact is
        ' expected to be filed under Customers and to keep its company link.
        Dim ann As String = Post("CUSTOMERS", "Contact", "", "TBL_CONTACT.FIRSTNAME", "Ann", "tbl_contact.companyid", acme)
        Act.EndExport()
        Assert.Equal("", Act.ErrorText())
        Assert.Equal("Ann", Read("Contacts", ann, "TBL_CONTACT.FIRSTNAME"))
        Assert.Equal(acme, Read("Contacts", ann, "TBL_CONTACT.COMPANYID"))
        Act.BeginImport("Groups", "")
        ' Two groups, Customers and Key, show that neither the contact's parent nor the repost
        ' added a group.
        Assert.Equal(2, Act.RecordCount())
        Dim database As New DataSet
        database.ReadXml(DatabaseFile)
        ' Reads the file directly to check that exactly one membership row was written, in
        ' GROUPID, CONTACTID order, linking Customers and Ann.
        Dim member As DataRow = Assert.Single(database.Tables("TBL_GROUP_CONTACT").Rows.Cast(Of DataRow))
        Assert.Equal({customers, ann}, member.ItemArray)
    End Sub

    <Fact>
    Public Sub ReadsRecordsWithACursor()
        For Each name As String In {"Ann", "Bob", "Cy"}
            Post(Nothing, "Contact", "", "TBL_CONTACT.FIRSTNAME", name, "TBL_CONTACT.LASTNAME", "Lee")
        Next
        Act.BeginImport("Contacts", "TBL_CONTACT.FIRSTNAME;TBL_CONTACT.EMAIL")
        Assert.Equal(3, Act.RecordCount())
        Assert.True(Act.BOF())
        Assert.False(Act.EOF())
        Assert.Equal("Ann", Act.GetValue("TBL_CONTACT.FIRSTNAME"))
        Act.MoveNext()
        Assert.False(Act.BOF())
        Assert.Equal("Bob", Act.GetValue("TBL_CONTACT.FIRSTNAME"))
        ' EOF is true on the last record here, not past it: GetValue still reads Cy's last name
        ' "Lee", and MovePrev clears EOF again.
        Act.MoveLast()
        Assert.True(Act.EOF())
        Assert.Equal("Lee", Act.GetValue("TBL_CONTACT.LASTNAME"))
        Act.MovePrev()
        Assert.False(Act.EOF())
        ' GetValues returns one row for the current record, with columns in the order given to
        ' BeginImport; EMAIL was never set and reads "".
        Dim values As DataTable = Table(Act.GetValues())
        Assert.Equal({"TBL_CONTACT.FIRSTNAME", "TBL_CONTACT.EMAIL"}, values.Columns.Cast(Of DataColumn).Select(Function(column) column.ColumnName))
        Assert.Equal({"Bob", ""}, Assert.Single(values.Rows.Cast(Of DataRow)).ItemArray)
        Act.MoveFirst()
        Assert.True(Act.BOF())
        Act.EndImport()
        Assert.Equal("", Act.ErrorText())
    End Sub

    <Fact>
    Public Sub FindsACompanyByNameIgnoringCase()
        Post(Nothing, "Company", "Bolt", "TBL_COMPANY.NAME", "Bolt")
        Dim acme As String = Post(Nothing, "Company", "Acme", "TBL_COMPANY.NAME", "Acme")
        ' A name in mixed case still finds Acme among two companies; a name with no match gives ""
        ' rather than Nothing, and sets no error.
        Assert.Equal(acme, Act.GetCompany("aCME"))
        Assert.Equal("", Act.GetCompany("Acme West"))
        Assert.Equal("", Act.ErrorText())
    End Sub

    <Fact>
    Public Sub ReportsLogOnErrors()
        Dim other As IACTFunctions = New ACTFunctions()
        ' An empty user name makes the log-on fail, and the failure shows only in ErrorText.
        other.Login(False, "", "", "", DatabaseFile)
        Assert.StartsWith("Error logging onto database.", other.ErrorText())
        Act.LogOut()
        ' After LogOut a call gives Nothing, and ErrorText holds both its own prefix and the
        ' underlying message about being logged on.
        Assert.Null(Act.GetAvailableGroups())
        Assert.StartsWith("Error getting group list.", Act.ErrorText())
        Assert.Contains("logged on", Act.ErrorText())
    End Sub

    <Fact>
    Public Sub ReportsUnknownFieldsAndRefusesADtd()
        Act.NewRecord(Nothing, "Contact", "")
        Act.SetValues("<NewDataSet><Field><FieldName>TBL_CONTACT.SHOESIZE</FieldName><Value>9</Value></Field></NewDataSet>")
        Assert.StartsWith("Error setting multiple values.", Act.ErrorText())
        ' A field of another table is refused on a contact record, just as an unknown column is.
        Act.SetValue("TBL_GROUP.NAME", "Ann")
        Assert.StartsWith("Error setting value for field ""TBL_GROUP.NAME"".", Act.ErrorText())
        ' An XML with a DOCTYPE and an entity is refused as a whole; Read then shows FIRSTNAME is
        ' still "", so no value from it reached the record, and PostRecord still succeeds after
        ' the failed calls.
        Act.SetValues("<!DOCTYPE NewDataSet [<!ENTITY n ""Ann"">]><NewDataSet><Field><FieldName>TBL_CONTACT.FIRSTNAME</FieldName><Value>&n;</Value></Field></NewDataSet>")
        Assert.StartsWith("Error setting multiple values.", Act.ErrorText())
        Dim id As String = Act.PostRecord()
        Assert.Equal("", Read("Contacts", id, "TBL_CONTACT.FIRSTNAME"))
        ' Reading an unknown field gives Nothing and sets ErrorText with the field's name.
        Assert.Null(Act.GetValue("TBL_CONTACT.SHOESIZE"))
        Assert.StartsWith("Error getting value for field ""TBL_CONTACT.SHOESIZE"".", Act.ErrorText())
    End Sub

    <Fact>
    Public Sub SetsAValueOnTheNewRecordAndMovesToTheLastGroup()
        Post(Nothing, "Contact", "", "TBL_CONTACT.FIRSTNAME", "Ann")
        ' An import left open on Contacts does not stop a company record from being made, set
        ' field by field through SetValue, and posted.
        Act.BeginImport("Contacts", "")
        Act.NewRecord(Nothing, "Company", "Acme West")
        Act.SetValue("TBL_COMPANY.NAME", "Acme West")
        Assert.Equal("", Act.ErrorText())
        Dim west As String = Act.PostRecord()
        Assert.Equal(west, Act.GetCompany("Acme West"))
        For Each name As String In {"A", "B", "C"}
            Post(Nothing, "Group", name, "TBL_GROUP.NAME", name)
        Next
        Act.BeginImport("Groups", "")
        ' MoveLast reaches the last of the three groups posted, C, and sets EOF as with contacts.
        Act.MoveLast()
        Assert.True(Act.EOF())
        Assert.Equal("C", Act.GetValue("TBL_GROUP.NAME"))
    End Sub

End Class
