' Exposes an Act! database to COM callers as a session object that logs in, writes new contacts,
' groups and companies, and reads existing ones back through a cursor. Writing runs NewRecord to
' pick the record type, parent and target record, then SetValue or SetValues to fill fields in
' memory, then PostRecord to save and link it. Reading runs BeginImport to load a whole list and
' pick the fields, then the Move methods, BOF and EOF position RecordIndex while GetValue or
' GetValues read from it. All of this state lives in instance fields, so calls must come in these
' orders on one instance. Most methods catch exceptions and store the message for ErrorText
' instead of throwing, so callers check ErrorText after each call.
Option Explicit On 

Imports Act.Framework
Imports Act.Framework.Companies
Imports Act.Framework.Contacts
Imports Act.Framework.Groups
Imports Act.Framework.Lookups
Imports Act.Framework.MutableEntities
Imports Act.Shared
Imports Act.Shared.Collections
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Xml

''' <summary>
''' ClassInterfaceType.None means COM clients see only the members of IACTFunctions, and the ProgId
''' lets script or late-bound callers create the object by name.
''' </summary>
<ClassInterface(ClassInterfaceType.None), _
ProgId("RENRELIN.ACTFunctions"), _
Guid("1281678A-D180-4831-80FE-7CF01E2C6A6C")> _
Public Class ACTFunctions
    Implements IACTFunctions


#Region "Global Variables"

    ''' <summary>
    ''' Message from the most recent failed call; most public methods reset it on entry, so it
    ''' reflects only the last call made.
    ''' </summary>
    Private strErrorText As String = ""
    Private intRecordCount As Integer = 0
    Private boolIsEOF As Boolean = False
    Private boolIsBOF As Boolean = True
    ''' <summary>
    ''' Zero-based cursor into whichever list BeginImport loaded; the Move methods change it without
    ''' bounds checks, so GetValue and GetValues throw (and record an error) when it is out of
    ''' range.
    ''' </summary>
    Private RecordIndex As Integer = 0
    ''' <summary>
    ''' Only one of these three lists is filled per BeginImport, chosen by RecordType; the others
    ''' keep whatever an earlier BeginImport left in them.
    ''' </summary>
    Private cList As ContactList
    Private gList As GroupList
    Private compList As CompanyList
    ''' <summary>
    ''' One framework session per instance; every lookup, create and update below goes through it,
    ''' so Login must succeed before any other data call.
    ''' </summary>
    Private ACTFM As New ActFramework
    ''' <summary>
    ''' The record being built between NewRecord and PostRecord; only the one matching NewRecordType
    ''' is used by SetValue, SetValues and PostRecord.
    ''' </summary>
    Private NewContact As Contact
    Private NewGroup As Group
    Private NewCompany As Company
    ''' <summary>
    ''' Set by NewRecord and read by SetValue, SetValues and PostRecord to choose which of the three
    ''' record fields to act on.
    ''' </summary>
    Private NewRecordType As NewRecordTypeEnum
    ''' <summary>
    ''' Parent targets chosen by NewRecord from ParentRecord; PostRecord uses the group for contacts
    ''' and groups and the company for companies.
    ''' </summary>
    Private DestinationGroup As Group
    Private DestinationCompany As Company
    ''' <summary>
    ''' Holds "Contact", "Group" or "Company" after BeginImport; read methods test it with the same
    ''' case-insensitive substring checks, and while it is Nothing none of them match.
    ''' </summary>
    Private RecordType As String
    ''' <summary>
    ''' Field names requested by BeginImport, in caller order; Nothing means GetValues returns an
    ''' empty table.
    ''' </summary>
    Private ReturnFields As ArrayList

    Private boxes As Integer
    Private TenCount As Integer
    ''' <summary>
    ''' Guids gathered for EndExport to add to DestinationGroup in one batch; BeginExport creates it
    ''' empty.
    ''' </summary>
    Private NewRecordIDs As ArrayList

#End Region

#Region "Enumerations"

    ''' <summary>
    ''' Contact is the first member and so has value 0, which makes it the value NewRecordType holds
    ''' before any NewRecord call.
    ''' </summary>
    Private Enum NewRecordTypeEnum
        Contact
        Company
        Group
    End Enum

#End Region

#Region "Helper Functions"

    Private Sub ClearErrors()

        strErrorText = ""

    End Sub


#End Region

#Region "Public Functions"

    ''' <summary>
    ''' Shared selects the four-argument LogOn with host and database name; otherwise the
    ''' three-argument LogOn is called with DBName first. Failure is reported only through
    ''' ErrorText.
    ''' </summary>
    Public Sub Login(ByVal [Shared] As Boolean, _
    ByVal Username As String, _
    ByVal Password As String, _
    ByVal DBHost As String, _
    ByVal DBName As String) Implements IACTFunctions.Login

        ClearErrors()

        ' Null arguments from COM callers are turned into empty strings so the LogOn overloads
        ' always receive strings.
        If Username Is Nothing Then Username = ""
        If Password Is Nothing Then Password = ""
        If DBHost Is Nothing Then DBHost = ""
        If DBName Is Nothing Then DBName = ""


        If [Shared] = True Then
            Try
                ACTFM.LogOn(Username, Password, DBHost, DBName)
            Catch ex As Exception
                strErrorText = "Error logging onto shared database.  " & ex.Message
            End Try
        Else
            Try
                ACTFM.LogOn(DBName, Username, Password)
            Catch ex As Exception
                strErrorText = "Error logging onto database.  " & ex.Message
            End Try
        End If

    End Sub


    Public Sub LogOut() Implements IACTFunctions.LogOut

        ClearErrors()

        Try
            ACTFM.LogOff()
        Catch ex As Exception
            strErrorText = "Error logging out.  " & ex.Message
        End Try

    End Sub


    ''' <summary>
    ''' Ignores all its arguments and always returns an empty string.
    ''' </summary>
    Public Function Command(ByVal Name As String, ByVal StringCommand As String, ByVal IntCommand As Integer) As String Implements IACTFunctions.Command

        Return ""

    End Function


    ''' <summary>
    ''' Returns the groups as DataSet XML with one GroupList_DataTable element per group holding
    ''' Group and GroupID children, in ascending name order. On failure it returns Nothing and sets
    ''' ErrorText.
    ''' </summary>
    Public Function GetAvailableGroups() As String Implements IACTFunctions.GetAvailableGroups

        ClearErrors()

        Dim NewGroupList As GroupList
        Dim CurrentGroup As Group
        Dim DSet As DataSet
        Dim DTable As DataTable
        Dim DRow As DataRow
        Dim DCol As DataColumn
        Dim sortCriterias(0) As SortCriteria

        Try
            ' The sort is built from the descriptor of the TBL_GROUP.NAME field, so the framework
            ' returns the list already ordered by name.
            sortCriterias(0) = New SortCriteria(ACTFM.Groups.GetGroupFieldDescriptor("TBL_GROUP.NAME", True), ListSortDirection.Ascending)
            NewGroupList = ACTFM.Groups.GetGroups(sortCriterias)
            DSet = New DataSet
            DSet.DataSetName = "GroupList_DataSet"

            DTable = New DataTable
            DTable.TableName = "GroupList_DataTable"

            DCol = New DataColumn
            DCol.Caption = "Group"
            DCol.ColumnName = "Group"
            DTable.Columns.Add(DCol)

            DCol = New DataColumn
            DCol.Caption = "GroupID"
            DCol.ColumnName = "GroupID"
            DTable.Columns.Add(DCol)

            DSet.Tables.Add(DTable)

            For Each CurrentGroup In NewGroupList
                DRow = DTable.NewRow()
                DRow.Item("Group") = CurrentGroup.Name.ToString()
                DRow.Item("GroupID") = CurrentGroup.ID.ToString()
                DTable.Rows.Add(DRow)
            Next

            ' GetXml writes the rows without a schema; with two groups the result holds two
            ' GroupList_DataTable elements inside a GroupList_DataSet root.
            Return DSet.GetXml()
        Catch ex As Exception
            strErrorText = "Error getting group list.  " & ex.Message
        End Try


    End Function


    ''' <summary>
    ''' Must run before EndExport, which reads NewRecordIDs and would fail on Nothing if a
    ''' destination group is set.
    ''' </summary>
    Public Sub BeginExport() Implements IACTFunctions.BeginExport

        ClearErrors()

        NewRecordIDs = New ArrayList()

    End Sub

    ''' <summary>
    ''' Adds every Guid in NewRecordIDs to DestinationGroup as static members and saves the group;
    ''' with no destination group it does nothing. Exceptions here are not caught, so they reach the
    ''' COM caller.
    ''' </summary>
    Public Sub EndExport() Implements IACTFunctions.EndExport

        ClearErrors()

        If Not DestinationGroup Is Nothing Then

            Dim iterator As Integer
            Dim IDsToAdd() As Guid
            ' ReDim to Count - 1 gives exactly Count slots; for three stored IDs the array holds
            ' indices 0 to 2.
            ReDim IDsToAdd(NewRecordIDs.Count - 1)
            For iterator = 0 To NewRecordIDs.Count - 1
                IDsToAdd(iterator) = CType(NewRecordIDs(iterator), Guid)
            Next

            Dim contactsToAdd As ContactList = ACTFM.Contacts.GetContactsByID(Nothing, IDsToAdd)

            DestinationGroup.AppendStaticContacts(contactsToAdd)
            DestinationGroup.Update()

        End If

    End Sub


    ''' <summary>
    ''' Prepares the next record for PostRecord: decides its type, resolves or creates the parent
    ''' named by ParentRecord, and either reuses an existing company or group with the name
    ''' NewRecordName or starts a fresh one. NewRecordName is used only for that lookup and is not
    ''' written to a new record; the caller sets the name through SetValue or SetValues.
    ''' </summary>
    Public Sub NewRecord(ByVal ParentRecord As String, ByVal RecordType As String, ByVal NewRecordName As String) Implements IACTFunctions.NewRecord

        ClearErrors()

        Try
            ' The tests are case-insensitive substring matches taken in order, so "Contact" or
            ' "CONTACTS" gives Contact and "Companies" gives Company. If nothing matches,
            ' NewRecordType keeps its value from the previous call.
            If InStr(RecordType, "contact", CompareMethod.Text) <> 0 Then
                NewRecordType = NewRecordTypeEnum.Contact
            ElseIf InStr(RecordType, "group", CompareMethod.Text) <> 0 Then
                NewRecordType = NewRecordTypeEnum.Group
            ElseIf InStr(RecordType, "compan", CompareMethod.Text) <> 0 Then
                NewRecordType = NewRecordTypeEnum.Company
            End If

            ' A ParentRecord that is Nothing clears both destinations, but an empty or blank one
            ' skips this block and leaves the destinations from the previous call in place.
            If Not ParentRecord Is Nothing Then
                If Len(Trim(ParentRecord)) > 0 Then
                    Select Case NewRecordType

                        ' Contacts and groups both take a group as parent: a contact becomes a
                        ' static member of it, a group becomes its subgroup.
                        Case NewRecordTypeEnum.Contact, NewRecordTypeEnum.Group

                            Dim GroupList As GroupList = ACTFM.Groups.GetGroups(Nothing)
                            Dim iterator As Integer
                            Dim groupFound As Boolean = False
                            For iterator = 0 To GroupList.Count - 1
                                ' Names are compared after upper-casing, so "sales" finds "Sales";
                                ' the first matching group in the list wins.
                                If UCase(GroupList.Item(iterator).Name.ToString()) = UCase(ParentRecord) Then
                                    groupFound = True
                                    DestinationGroup = GroupList.Item(iterator)
                                    Exit For
                                End If
                            Next

                            ' With no match a new group named ParentRecord is created and saved at
                            ' once, so it exists even if the later record is never posted.
                            If groupFound = False Then
                                ' Create New Group
                                Dim newGrp As Group = ACTFM.Groups.CreateGroup()
                                newGrp.Name = ParentRecord
                                newGrp.Update()
                                DestinationGroup = newGrp
                            End If

                        Case NewRecordTypeEnum.Company

                            Dim CompanyList As CompanyList = ACTFM.Companies.GetCompanies(Nothing)
                            Dim iterator As Integer
                            Dim companyFound As Boolean = False
                            For iterator = 0 To CompanyList.Count - 1
                                If UCase(CompanyList.Item(iterator).Name.ToString()) = UCase(ParentRecord) Then
                                    companyFound = True
                                    DestinationCompany = CompanyList.Item(iterator)
                                    Exit For
                                End If
                            Next

                            ' With no match a new company named ParentRecord is created and saved
                            ' at once, as for groups above.
                            If companyFound = False Then
                                ' Create New Company
                                Dim newCom As Company = ACTFM.Companies.CreateCompany()
                                newCom.Name = ParentRecord
                                newCom.Update()
                                DestinationCompany = newCom
                            End If

                    End Select
                End If
            Else
                DestinationGroup = Nothing
                DestinationCompany = Nothing
            End If

            ' Companies and groups are matched by name first, so posting a name that already
            ' exists updates that record instead of adding a duplicate; contacts are always
            ' created new.
            Select Case NewRecordType
                Case NewRecordTypeEnum.Company

                    Dim CompanyList As CompanyList = ACTFM.Companies.GetCompanies(Nothing)
                    Dim iterator As Integer
                    Dim returnCompany As Company = Nothing
                    For iterator = 0 To CompanyList.Count - 1
                        If (UCase(CompanyList.Item(iterator).Name.ToString()) = UCase(NewRecordName)) Then
                            returnCompany = CompanyList.Item(iterator)
                            Exit For
                        End If
                    Next

                    If (returnCompany Is Nothing) Then
                        NewCompany = ACTFM.Companies.CreateCompany()
                    Else
                        NewCompany = returnCompany
                    End If

                Case NewRecordTypeEnum.Contact
                    NewContact = ACTFM.Contacts.CreateContact()
                Case NewRecordTypeEnum.Group

                    Dim GroupList As GroupList = ACTFM.Groups.GetGroups(Nothing)
                    Dim iterator As Integer
                    Dim returnGroup As Group = Nothing
                    For iterator = 0 To GroupList.Count - 1
                        If (UCase(GroupList.Item(iterator).Name.ToString()) = UCase(NewRecordName)) Then
                            returnGroup = GroupList.Item(iterator)
                            Exit For
                        End If
                    Next

                    If (returnGroup Is Nothing) Then
                        NewGroup = ACTFM.Groups.CreateGroup()
                    Else
                        NewGroup = returnGroup
                    End If

            End Select
        Catch ex As Exception
            strErrorText = "Error creating a new record.  " & ex.Message
        End Try


    End Sub


    ''' <summary>
    ''' Saves the record prepared by NewRecord, then links it to its destination, and returns its
    ''' Guid as a string. If anything throws, tmpRecordId is never assigned, so Nothing is returned
    ''' and ErrorText holds the message; a failure in the linking step comes after Update, so the
    ''' record is already saved even though no ID comes back.
    ''' </summary>
    Public Function PostRecord() As String Implements IACTFunctions.PostRecord

        ClearErrors()

        Dim recordId As Guid
        Dim tmpRecordId As String
        Try
            Select Case NewRecordType
                Case NewRecordTypeEnum.Company
                    ' Update runs before SetParent so the new company has been saved before it is
                    ' attached to DestinationCompany.
                    NewCompany.Update()
                    If Not DestinationCompany Is Nothing Then
                        NewCompany.SetParent(DestinationCompany)
                    End If
                    recordId = NewCompany.ID
                Case NewRecordTypeEnum.Contact
                    NewContact.Update()
                    If Not DestinationGroup Is Nothing Then
                        ' The single contact is wrapped in a ContactList because
                        ' AppendStaticContacts takes a list, and the group is updated so the new
                        ' membership is saved.
                        DestinationGroup.AppendStaticContacts(ACTFM.Contacts.GetContactAsContactList(NewContact))
                        DestinationGroup.Update()
                    End If
                    recordId = NewContact.ID
                Case NewRecordTypeEnum.Group
                    NewGroup.Update()
                    If Not DestinationGroup Is Nothing Then
                        NewGroup.SetParent(DestinationGroup)
                    End If
                    recordId = NewGroup.ID
            End Select

            tmpRecordId = recordId.ToString()

        Catch ex As Exception
            strErrorText = "Error posting record to database.  " & ex.Message
        End Try

        Return tmpRecordId

    End Function


    ''' <summary>
    ''' Writes one field of the pending record in memory; nothing reaches the database until
    ''' PostRecord calls Update. Name is a field name as the framework's field descriptors accept
    ''' it, such as the TBL_ prefixed names used elsewhere here.
    ''' </summary>
    Public Sub SetValue(ByVal Name As String, ByVal Value As String) Implements IACTFunctions.SetValue

        ClearErrors()

        Try
            If NewRecordType = NewRecordTypeEnum.Contact Then
                Dim FieldDesc As ContactFieldDescriptor = ACTFM.Contacts.GetContactFieldDescriptor(Name, True)
                FieldDesc.SetValue(NewContact, Value)
                FieldDesc = Nothing
            ElseIf NewRecordType = NewRecordTypeEnum.Group Then
                Dim FieldDesc As GroupFieldDescriptor = ACTFM.Groups.GetGroupFieldDescriptor(Name, True)
                FieldDesc.SetValue(NewGroup, Value)
                FieldDesc = Nothing
            ElseIf NewRecordType = NewRecordTypeEnum.Company Then
                Dim FieldDesc As CompanyFieldDescriptor = ACTFM.Companies.GetCompanyFieldDescriptor(Name, True)
                FieldDesc.SetValue(NewCompany, Value)
                FieldDesc = Nothing
            End If
        Catch ex As Exception
            strErrorText = "Error setting value for field """ & Name & """.  " & ex.Message
        End Try

    End Sub


    ''' <summary>
    ''' Applies many fields at once from XML that reads into a table with FieldName and Value
    ''' columns, for example a root holding repeated Field elements, each with FieldName
    ''' TBL_CONTACT.FIRSTNAME and Value Ann. Rows are applied in order and the first failing row
    ''' stops the rest, leaving earlier rows applied.
    ''' </summary>
    Public Sub SetValues(ByVal XML As String) Implements IACTFunctions.SetValues

        ClearErrors()

        Dim dsXMLInput As New DataSet
        Dim dtXMLInput As DataTable
        Dim drColumn As DataRow
        Dim srXMLInput As New System.IO.StringReader(XML)
        Dim CompanyFieldDesc As CompanyFieldDescriptor
        Dim ContactFieldDesc As ContactFieldDescriptor
        Dim ContactCompany As Company
        Dim GroupFieldDesc As GroupFieldDescriptor
        Dim xmlSettings As New XmlReaderSettings
        ' Prohibiting DTDs and clearing the resolver makes the reader reject DTDs and never fetch
        ' external resources while parsing.
        xmlSettings.DtdProcessing = DtdProcessing.Prohibit
        xmlSettings.XmlResolver = Nothing

        Try

            Select Case NewRecordType
                Case NewRecordTypeEnum.Company
                    dsXMLInput.ReadXml(XmlReader.Create(srXMLInput, xmlSettings))
                    ' Only the first table of the parsed DataSet is used; any other tables in the
                    ' XML are ignored.
                    dtXMLInput = dsXMLInput.Tables(0)

                    Dim iterator As Integer
                    For iterator = 0 To dtXMLInput.Rows.Count - 1
                        drColumn = dtXMLInput.Rows(iterator)

                        CompanyFieldDesc = ACTFM.Companies.GetCompanyFieldDescriptor(CStr(drColumn("FieldName")), True)
                        CompanyFieldDesc.SetValue(Me.NewCompany, drColumn("Value"))
                    Next

                Case NewRecordTypeEnum.Contact
                    dsXMLInput.ReadXml(XmlReader.Create(srXMLInput, xmlSettings))
                    dtXMLInput = dsXMLInput.Tables(0)

                    Dim iterator As Integer
                    For iterator = 0 To dtXMLInput.Rows.Count - 1
                        drColumn = dtXMLInput.Rows(iterator)

                        ' The company link is not a plain field: its Value must be a company Guid
                        ' string, the first company found by that ID is fetched, and
                        ' SetCompanyLink attaches the contact to it. The field name is matched
                        ' case-insensitively.
                        If UCase(drColumn("FieldName")) = "TBL_CONTACT.COMPANYID" Then
                            ContactCompany = ACTFM.Companies.GetCompaniesByID(Nothing, New Guid(CType(drColumn("Value"), String)))(0)
                            ACTFM.Contacts.SetCompanyLink(Me.NewContact, ContactCompany)
                        Else
                            ContactFieldDesc = ACTFM.Contacts.GetContactFieldDescriptor(CStr(drColumn("FieldName")), True)
                            ContactFieldDesc.SetValue(Me.NewContact, drColumn("Value"))
                        End If
                    Next

                Case NewRecordTypeEnum.Group
                    dsXMLInput.ReadXml(XmlReader.Create(srXMLInput, xmlSettings))
                    dtXMLInput = dsXMLInput.Tables(0)

                    Dim iterator As Integer
                    For iterator = 0 To dtXMLInput.Rows.Count - 1
                        drColumn = dtXMLInput.Rows(iterator)

                        GroupFieldDesc = ACTFM.Groups.GetGroupFieldDescriptor(CStr(drColumn("FieldName")), True)
                        GroupFieldDesc.SetValue(Me.NewGroup, drColumn("Value"))
                    Next
            End Select

        Catch ex As Exception
            strErrorText = "Error setting multiple values.  " & ex.Message
        End Try

    End Sub


    ''' <summary>
    ''' Loads every record of the chosen type into memory and resets the cursor to the first one.
    ''' TableName uses the same case-insensitive substring tests as NewRecord; if none matches,
    ''' RecordType and the lists keep their earlier values.
    ''' </summary>
    Public Sub BeginImport(ByVal TableName As String, ByVal FieldsNeeded As String) Implements IACTFunctions.BeginImport

        ClearErrors()

        If InStr(TableName, "contact", CompareMethod.Text) <> 0 Then
            cList = ACTFM.Contacts.GetContacts(Nothing)
            RecordType = "Contact"
        ElseIf InStr(TableName, "group", CompareMethod.Text) <> 0 Then
            gList = ACTFM.Groups.GetGroups(Nothing)
            RecordType = "Group"
        ElseIf InStr(TableName, "compan", CompareMethod.Text) <> 0 Then
            compList = ACTFM.Companies.GetCompanies(Nothing)
            RecordType = "Company"
        End If

        If Not FieldsNeeded Is Nothing Then
            If FieldsNeeded <> "" Then
                ' FieldsNeeded is semicolon-separated, so
                ' "TBL_CONTACT.FIRSTNAME;TBL_CONTACT.LASTNAME" gives two entries, kept in that
                ' order for the GetValues columns.
                Dim strArray() As String = FieldsNeeded.Split(";")
                ReturnFields = New ArrayList()
                Dim iterator As Integer
                For iterator = 0 To strArray.Length - 1
                    ReturnFields.Add(strArray(iterator))
                Next iterator

            Else
                ReturnFields = Nothing
            End If
        Else
            ReturnFields = Nothing
        End If

        RecordIndex = 0

    End Sub

    ''' <summary>
    ''' Only clears ErrorText; the loaded lists, RecordType and cursor stay as they are.
    ''' </summary>
    Public Sub EndImport() Implements IACTFunctions.EndImport

        ClearErrors()

    End Sub

    ''' <summary>
    ''' Reads one named field from the record at RecordIndex in the list BeginImport loaded and
    ''' converts it to a string. On failure, including an out-of-range cursor, it returns Nothing
    ''' and sets ErrorText.
    ''' </summary>
    Public Function GetValue(ByVal Name As String) As String Implements IACTFunctions.GetValue

        ClearErrors()

        Dim Value As String

        Try
            If InStr(RecordType, "contact", CompareMethod.Text) <> 0 Then
                Dim FieldDesc As ContactFieldDescriptor = ACTFM.Contacts.GetContactFieldDescriptor(Name, True)
                Value = CType(FieldDesc.GetValue(cList.Item(RecordIndex)), String)
                FieldDesc = Nothing
            ElseIf InStr(RecordType, "group", CompareMethod.Text) <> 0 Then
                Dim FieldDesc As GroupFieldDescriptor = ACTFM.Groups.GetGroupFieldDescriptor(Name, True)
                Value = CType(FieldDesc.GetValue(gList.Item(RecordIndex)), String)
                FieldDesc = Nothing
            ElseIf InStr(RecordType, "compan", CompareMethod.Text) <> 0 Then
                Dim FieldDesc As CompanyFieldDescriptor = ACTFM.Companies.GetCompanyFieldDescriptor(Name, True)
                Value = CType(FieldDesc.GetValue(compList.Item(RecordIndex)), String)
                FieldDesc = Nothing
            End If

            Return Value

        Catch ex As Exception
            strErrorText = "Error getting value for field """ & Name & """.  " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Returns the current record's requested fields as DataSet XML with one column per name in
    ''' ReturnFields and a single row. If no fields were requested the table has no columns or rows,
    ''' so the XML holds no row data.
    ''' </summary>
    Public Function GetValues() As String Implements IACTFunctions.GetValues

        ClearErrors()

        Dim iterator As Integer
        Dim DSet As New DataSet
        Dim DTable As New DataTable
        Dim DCol As DataColumn
        Dim DRow As DataRow
        Dim ContactFieldDesc As ContactFieldDescriptor
        Dim GroupFieldDesc As GroupFieldDescriptor
        Dim CompanyFieldDesc As CompanyFieldDescriptor
        Try
            DSet.DataSetName = "Return Values DataSet"
            DTable.TableName = "Return Values DataTable"

            If Not ReturnFields Is Nothing Then
                If ReturnFields.Count > 0 Then
                    For iterator = 0 To ReturnFields.Count - 1
                        DCol = New DataColumn
                        DCol.Caption = CStr(ReturnFields.Item(iterator))
                        DCol.ColumnName = CStr(ReturnFields.Item(iterator))
                        DTable.Columns.Add(DCol)
                    Next

                    DRow = DTable.NewRow()

                    For iterator = 0 To ReturnFields.Count - 1
                        If InStr(RecordType, "contact", CompareMethod.Text) <> 0 Then
                            ' These lookups pass False where SetValue and GetValue pass True to
                            ' the descriptor methods, so the same field name is resolved through a
                            ' different argument here.
                            ContactFieldDesc = ACTFM.Contacts.GetContactFieldDescriptor(CStr(ReturnFields.Item(iterator)), False)
                            ' The columns are created without a type, so they default to string
                            ' and each value is stored in string form.
                            DRow.Item(ReturnFields.Item(iterator)) = ContactFieldDesc.GetValue(cList.Item(RecordIndex))
                            ContactFieldDesc = Nothing
                        ElseIf InStr(RecordType, "group", CompareMethod.Text) <> 0 Then
                            GroupFieldDesc = ACTFM.Groups.GetGroupFieldDescriptor(CStr(ReturnFields.Item(iterator)), False)
                            DRow.Item(ReturnFields.Item(iterator)) = GroupFieldDesc.GetValue(gList.Item(RecordIndex))
                            GroupFieldDesc = Nothing
                        ElseIf InStr(RecordType, "compan", CompareMethod.Text) <> 0 Then
                            CompanyFieldDesc = ACTFM.Companies.GetCompanyFieldDescriptor(CStr(ReturnFields.Item(iterator)), False)
                            DRow.Item(ReturnFields.Item(iterator)) = CompanyFieldDesc.GetValue(compList.Item(RecordIndex))
                            CompanyFieldDesc = Nothing
                        End If
                    Next

                    DTable.Rows.Add(DRow)

                End If
            End If

            DSet.Tables.Add(DTable)

            Return DSet.GetXml()

        Catch ex As Exception
            strErrorText = "Error getting values from current record.  " & ex.Message
        End Try

    End Function

    ''' <summary>
    ''' Finds a company whose NAME equals CompanyName through a framework lookup and returns the
    ''' first match's ID, or an empty string when none match. It does not call ClearErrors, so
    ''' ErrorText may still show an earlier failure after a successful call; on an exception it
    ''' returns Nothing.
    ''' </summary>
    Public Function GetCompany(ByVal CompanyName As String) As String Implements IACTFunctions.GetCompany

        Try

            Dim criteriaField As String = "NAME"
            Dim tableName As String = "TBL_COMPANY"

            Dim CompField As CriteriaColumn = ACTFM.Lookups.GetCriteriaColumn(tableName, criteriaField, True)

            Dim CommCriteria(0) As Criteria
            ' A single criterion: no logical operator to join, TBL_COMPANY.NAME compared with
            ' Equal to CompanyName.
            CommCriteria(0) = _
            New Criteria(LogicalOperator.None, 0, 0, CompField, OperatorEnum.Equal, CompanyName)

            Dim LookupComp As CompanyLookup = ACTFM.Lookups.LookupCompaniesReplace(CommCriteria)
            Dim companyResults As CompanyList = LookupComp.GetCompanies(Nothing)

            Dim ReturnComp As Company
            If (Not (companyResults Is Nothing)) And (companyResults.Count > 0) Then
                ReturnComp = companyResults.Item(0)
            Else
                ReturnComp = Nothing
            End If

            If ReturnComp Is Nothing Then
                Return ""
            Else
                Return ReturnComp.ID.ToString()
            End If

        Catch ex As Exception
            strErrorText = "Error getting company """ & CompanyName & """.  " & ex.Message
        End Try


    End Function

    ''' <summary>
    ''' Advances the cursor with no upper bound check; callers test EOF before moving.
    ''' </summary>
    Public Sub MoveNext() Implements IACTFunctions.MoveNext
        ClearErrors()

        RecordIndex = RecordIndex + 1

    End Sub


    Public Sub MoveLast() Implements IACTFunctions.MoveLast

        ClearErrors()

        ' Positions on the last record; for a list of 5 this sets index 4, and for an empty list
        ' it sets -1.
        RecordIndex = RecordCount() - 1
    End Sub


    Public Sub MoveFirst() Implements IACTFunctions.MoveFirst

        ClearErrors()

        RecordIndex = 0

    End Sub


    ''' <summary>
    ''' Steps back with no lower bound check; callers test BOF before moving.
    ''' </summary>
    Public Sub MovePrev() Implements IACTFunctions.MovePrev

        ClearErrors()

        RecordIndex = RecordIndex - 1

    End Sub


    ''' <summary>
    ''' Counts the list of the current RecordType. Before any BeginImport, RecordType is Nothing,
    ''' InStr returns 0 for every test, and the function returns 0.
    ''' </summary>
    Public Function RecordCount() As Integer Implements IACTFunctions.RecordCount

        If InStr(RecordType, "contact", CompareMethod.Text) <> 0 Then
            Return cList.Count
        ElseIf InStr(RecordType, "group", CompareMethod.Text) <> 0 Then
            Return gList.Count
        ElseIf InStr(RecordType, "compan", CompareMethod.Text) <> 0 Then
            Return compList.Count
        End If

    End Function


    ''' <summary>
    ''' True only when the cursor is exactly 0, which includes an empty list; a negative index gives
    ''' False.
    ''' </summary>
    Public Function BOF() As Boolean Implements IACTFunctions.BOF

        If RecordIndex = 0 Then
            Return True
        Else
            Return False
        End If

    End Function


    ''' <summary>
    ''' True while the cursor is on the last record, not past it: with 3 contacts it is True at
    ''' index 2. A caller loop therefore reads the current record and then checks EOF before
    ''' MoveNext. With no RecordType set, none of the branches match and it returns False.
    ''' </summary>
    Public Function EOF() As Boolean Implements IACTFunctions.EOF

        If InStr(RecordType, "contact", CompareMethod.Text) <> 0 Then
            If RecordIndex = cList.Count - 1 Then
                Return True
            Else
                Return False
            End If
        ElseIf InStr(RecordType, "group", CompareMethod.Text) <> 0 Then
            If RecordIndex = gList.Count - 1 Then
                Return True
            Else
                Return False
            End If
        ElseIf InStr(RecordType, "compan", CompareMethod.Text) <> 0 Then
            If RecordIndex = compList.Count - 1 Then
                Return True
            Else
                Return False
            End If
        End If

    End Function


    ''' <summary>
    ''' Returns the message stored by the most recent failing call, or an empty string after a call
    ''' that cleared it and succeeded.
    ''' </summary>
    Public Function ErrorText() As String Implements IACTFunctions.ErrorText

        Return strErrorText

    End Function

#End Region

End Class
