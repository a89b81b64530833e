' Wraps a single framework connection (ACTFM) behind a COM-visible object that reports failures
' through ErrorText rather than by throwing. Import reads existing records: BeginImport loads one
' full contact, group or company list and picks the fields to return, MoveNext, MovePrev,
' MoveFirst and MoveLast shift a shared index, and GetValue or GetValues read the record at that
' index. Export writes records: BeginExport starts an ID list, and each record goes through
' NewRecord, then SetValue or SetValues, then PostRecord. EndExport adds every contact posted
' since BeginExport to the destination group. Both paths assume Login has already succeeded on the
' same instance.
Imports Act
Imports Act.Framework
Imports Act.[Shared].Collections
Imports System.IO
Imports System.Xml


''' <summary>
''' Keeps all session state in private fields, so one instance serves one caller doing one import or
''' one export at a time. A second import or export on the same instance replaces the state of the
''' first.
''' </summary>
<System.Runtime.InteropServices.ProgId("RENRELIN.ACTFunctions"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.Guid("7F989EA5-7085-415D-8596-6E481DFFD668")> Public Class ACTFunctions
    Implements IACTFunctions

    ''' <summary>
    ''' Holds the message of the most recent failure. Methods that start with ClearErrors reset it,
    ''' so a caller must read ErrorText straight after the call it wants to check.
    ''' </summary>
    Private strErrorText As String = ""
    Private intRecordCount As Integer = 0
    Private boolIsEOF As Boolean = False
    Private boolIsBOF As Boolean = True
    ''' <summary>
    ''' Zero-based cursor into whichever list BeginImport filled. The Move methods change it without
    ''' bounds checks, so an index out of range only shows up later, when GetValue or GetValues
    ''' fails.
    ''' </summary>
    Private RecordIndex As Integer = 0

    ' Variables to hold the record collections
    Private cList As Contacts.ContactList
    ''' <summary>
    ''' Only the list that matches RecordType is read. The other lists keep whatever an earlier
    ''' BeginImport loaded.
    ''' </summary>
    Private gList As Groups.GroupList
    Private compList As Companies.CompanyList

    ' Act Framework connection
    Private ACTFM As New ActFramework

    ' Variables to handle new records
    Private NewContact As Contacts.Contact
    ''' <summary>
    ''' Record being built between NewRecord and PostRecord. NewRecordType decides which of the
    ''' three is in use.
    ''' </summary>
    Private NewGroup As Groups.Group
    Private NewCompany As Companies.Company
    ''' <summary>
    ''' Defaults to Contact (0), so a NewRecord call whose type text matches nothing keeps the type
    ''' from the previous call, or Contact on the first call.
    ''' </summary>
    Private NewRecordType As NewRecordTypeEnum
    Private Enum NewRecordTypeEnum
        Contact = 0
        Company = 1
        Group = 2
    End Enum
    ''' <summary>
    ''' Set by NewRecord from its ParentRecord argument. A group or company record is attached to it
    ''' in PostRecord, while contacts are added to DestinationGroup only in EndExport.
    ''' </summary>
    Private DestinationGroup As Groups.Group
    Private DestinationCompany As Companies.Company
    ''' <summary>
    ''' Holds exactly "Contact", "Group" or "Company" once BeginImport has matched a table. Readers
    ''' still test it with InStr, so while it is Nothing none of their branches run.
    ''' </summary>
    Private RecordType As String
    ''' <summary>
    ''' Field names from BeginImport's FieldsNeeded, in the order given. They become the column
    ''' names of GetValues' one-row result.
    ''' </summary>
    Private ReturnFields As ArrayList

    Private boxes As Integer

    ' Variables to handle the new record import
    Private NewRecordIDs As ArrayList

    Private Sub ClearErrors()
        strErrorText = ""
    End Sub


#Region "Connection Functions - Public Sub Login(Shared As Boolean, Username As String, Password As String, DBHost As String, DBName As String), Public Sub Logout()"
    ''' <summary>
    ''' A shared login passes username, password, host and database to the four-argument LogOn.
    ''' Otherwise the database name goes first to the three-argument LogOn. Nothing arguments are
    ''' turned into empty strings first, and a failure is recorded in strErrorText instead of being
    ''' thrown.
    ''' </summary>
    Public Sub Login(ByVal [Shared] As Boolean, ByVal Username As String, ByVal Password As String, ByVal DBHost As String, ByVal DBName As String) Implements IACTFunctions.Login
        ClearErrors()
        If Username Is Nothing Then Username = ""
        If Password Is Nothing Then Password = ""
        If DBHost Is Nothing Then DBHost = ""
        If DBName Is Nothing Then DBName = ""
        If [Shared] Then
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
#End Region

    Public Function Command(ByVal Name As String, ByVal StringCommand As String, ByVal IntCommand As Integer) As String Implements IACTFunctions.Command
        Return ""
    End Function

#Region "Exports"
    ''' <summary>
    ''' Returns DataSet XML with one row per group, holding Group (name) and GroupID (the ID as
    ''' text), sorted ascending by TBL_GROUP.NAME. On failure it returns Nothing and sets the error
    ''' text.
    ''' </summary>
    Public Function GetAvailableGroups() As String Implements IACTFunctions.GetAvailableGroups
        ClearErrors()
        Try
            Dim GroupCriteria(0) As [Shared].Collections.SortCriteria
            Dim gl As Groups.GroupList

            GroupCriteria(0) = New [Shared].Collections.SortCriteria(ACTFM.Groups.GetGroupFieldDescriptor("TBL_GROUP.NAME", True), System.ComponentModel.ListSortDirection.Ascending)
            gl = ACTFM.Groups.GetGroups(GroupCriteria)

            ' Create a DataSet
            Dim ds As New DataSet
            ds.DataSetName = "GroupList_DataSet"

            Dim dt As New DataTable
            dt.TableName = "GroupList_DataTable"

            Dim col As DataColumn
            col = New DataColumn
            col.Caption = "Group"
            col.ColumnName = "Group"
            dt.Columns.Add(col)

            col = New DataColumn
            col.Caption = "GroupID"
            col.ColumnName = "GroupID"
            dt.Columns.Add(col)

            ds.Tables.Add(dt)

            Dim row As DataRow
            Dim grp As Groups.Group

            For Each grp In gl ' loops through the groups
                row = dt.NewRow()
                row("Group") = grp.Name.ToString ' Add the group name and ID to the dataset
                row("GroupID") = grp.ID.ToString
                dt.Rows.Add(row)
            Next

            Return ds.GetXml
        Catch ex As Exception
            strErrorText = "Error getting group list.  " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Must run before the first PostRecord of a contact, because PostRecord appends contact IDs to
    ''' this list.
    ''' </summary>
    Public Sub BeginExport() Implements IACTFunctions.BeginExport
        ClearErrors()
        NewRecordIDs = New ArrayList
    End Sub

    ''' <summary>
    ''' Has no Try block, so framework errors here reach the caller directly instead of going to
    ''' ErrorText. Nothing happens unless a DestinationGroup is set. If it is set, every contact ID
    ''' collected since BeginExport is loaded and added as a static member of that one group,
    ''' whichever group the last NewRecord with a parent chose.
    ''' </summary>
    Public Sub EndExport() Implements IACTFunctions.EndExport
        ClearErrors()
        If Not (DestinationGroup Is Nothing) Then
            ' Copies the Guids out of the ArrayList because GetContactsByID takes an array. With
            ' no posted contacts the bound is -1, which gives an empty array.
            Dim newids(NewRecordIDs.Count - 1) As Guid
            Dim i As Integer
            For i = 0 To NewRecordIDs.Count - 1
                newids(i) = CType(NewRecordIDs.Item(i), Guid)
            Next
            Dim contactsToAdd As Contacts.ContactList = ACTFM.Contacts.GetContactsByID(Nothing, newids)
            DestinationGroup.AppendStaticContacts(contactsToAdd)
            DestinationGroup.Update()

        End If
    End Sub
#End Region

    ''' <summary>
    ''' Prepares the record that later SetValue, SetValues and PostRecord calls act on, and picks
    ''' its parent.
    ''' </summary>
    Public Sub NewRecord(ByVal ParentRecord As String, ByVal RecordType As String, ByVal NewRecordName As String) Implements IACTFunctions.NewRecord
        ClearErrors()
        Try
            ' Set the internal record type setting
            If InStr(RecordType, "contact", CompareMethod.Text) Then
                NewRecordType = NewRecordTypeEnum.Contact
            ElseIf InStr(RecordType, "group", CompareMethod.Text) Then
                NewRecordType = NewRecordTypeEnum.Group
            ElseIf InStr(RecordType, "compan", CompareMethod.Text) Then
                NewRecordType = NewRecordTypeEnum.Company
            End If

            ' If ParentRecord is not nothing, get the appropriate DestinationGroup or DestinationCompany
            If Not ParentRecord Is Nothing Then
                ' A ParentRecord that is blank or only spaces skips this block and also the Else
                ' branch. DestinationGroup and DestinationCompany then keep the values from an
                ' earlier call.
                If Len(Trim(ParentRecord)) > 0 Then
                    Select Case NewRecordType
                        ' A contact's parent and a group's parent are both groups. The group is
                        ' found by name, ignoring case, so "sales" matches an existing "Sales". If
                        ' there is no match, a group with that name is created and saved at once.
                        Case NewRecordTypeEnum.Contact, NewRecordTypeEnum.Group ' Need to create a destination group
                            Dim G As Groups.GroupList
                            G = ACTFM.Groups.GetGroups(Nothing)
                            Dim FoundIT As Boolean
                            FoundIT = False
                            Dim i As Integer
                            For i = 0 To G.Count - 1
                                If UCase(G.Item(i).Name.ToString) = UCase(ParentRecord) Then
                                    FoundIT = True
                                    DestinationGroup = G(i)
                                    Exit For
                                End If
                            Next
                            If FoundIT = False Then ' create a new group 
                                Dim g2 As Groups.Group
                                g2 = ACTFM.Groups.CreateGroup
                                g2.Name = ParentRecord
                                g2.Update()
                                DestinationGroup = g2
                            End If
                        ' Finds the parent company by name in the same way, ignoring case, and
                        ' creates and saves a company with that name if none matches.
                        Case NewRecordTypeEnum.Company
                            Dim C As Companies.CompanyList
                            C = ACTFM.Companies.GetCompanies(Nothing)
                            Dim FoundIT As Boolean
                            FoundIT = False
                            Dim i As Integer
                            For i = 0 To C.Count - 1
                                If UCase(C.Item(i).Name.ToString) = UCase(ParentRecord) Then
                                    FoundIT = True
                                    DestinationCompany = C(i)
                                    Exit For
                                End If
                            Next
                            If FoundIT = False Then ' create a new company 
                                Dim C2 As Companies.Company
                                C2 = ACTFM.Companies.CreateCompany
                                C2.Name = ParentRecord
                                C2.Update()
                                DestinationCompany = C2
                            End If

                    End Select

                End If
            Else ' clear them so PostRecord won't try to set a parent record
                DestinationGroup = Nothing
                DestinationCompany = Nothing
            End If

            ' Now take care of creating the new record
            Select Case NewRecordType
                ' An existing company whose name matches NewRecordName, ignoring case, is reused,
                ' so posting edits it instead of adding a duplicate. A newly created company does
                ' not get NewRecordName as its name here, so the name has to come through SetValue
                ' or SetValues.
                Case NewRecordTypeEnum.Company
                    Dim C As Companies.CompanyList
                    C = ACTFM.Companies.GetCompanies(Nothing)
                    Dim c2 As Companies.Company
                    Dim i As Integer
                    For i = 0 To C.Count - 1
                        If UCase(C.Item(i).Name.ToString) = UCase(NewRecordName) Then
                            c2 = C.Item(i)
                            Exit For
                        End If
                    Next
                    If c2 Is Nothing Then
                        NewCompany = ACTFM.Companies.CreateCompany
                    Else
                        NewCompany = c2
                    End If
                ' Contacts are always created new, and NewRecordName is not used for them.
                Case NewRecordTypeEnum.Contact
                    NewContact = ACTFM.Contacts.CreateContact()

                ' Works like the company case: a group with a matching name is reused, otherwise a
                ' new one is created, and a new group's name still has to be set through SetValue
                ' or SetValues.
                Case NewRecordTypeEnum.Group
                    Dim G As Groups.GroupList
                    G = ACTFM.Groups.GetGroups(Nothing)
                    Dim g2 As Groups.Group
                    Dim i As Integer
                    For i = 0 To G.Count - 1
                        If UCase(G.Item(i).Name.ToString) = UCase(NewRecordName) Then
                            g2 = G.Item(i)
                            Exit For
                        End If
                    Next
                    If g2 Is Nothing Then
                        NewGroup = ACTFM.Groups.CreateGroup
                    Else
                        NewGroup = g2
                    End If
            End Select

        Catch ex As Exception
            strErrorText = "Error creating a new record.  " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Saves the record that NewRecord prepared and returns its ID as Guid text. On failure it
    ''' returns Nothing and sets the error text. The record is saved with Update before SetParent is
    ''' called, so the parent link is applied to a record that is already stored.
    ''' </summary>
    Public Function PostRecord() As String Implements IACTFunctions.PostRecord
        ClearErrors()
        Dim NewId As Guid
        Try

            ' Now take care of creating the new record
            Select Case NewRecordType
                Case NewRecordTypeEnum.Company
                    NewCompany.Update()
                    If Not DestinationCompany Is Nothing Then
                        NewCompany.SetParent(DestinationCompany)
                    End If
                    NewId = NewCompany.ID

                Case NewRecordTypeEnum.Contact
                    NewContact.Update()
                    NewId = NewContact.ID
                    ' Only contact IDs are collected, because only contacts are linked to their
                    ' group later, in EndExport. If BeginExport was not called, this line fails
                    ' and the call returns Nothing.
                    NewRecordIDs.Add(NewId)
                Case NewRecordTypeEnum.Group
                    NewGroup.Update()
                    If Not DestinationGroup Is Nothing Then
                        NewGroup.SetParent(DestinationGroup)
                    End If
                    NewId = NewGroup.ID
            End Select
            Return NewId.ToString
        Catch ex As Exception
            strErrorText = "Error posting record to database.  " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up the field descriptor for the current NewRecordType and writes Value into the
    ''' unsaved record. Field names are qualified by table, as in "TBL_GROUP.NAME". Nothing is
    ''' stored until PostRecord.
    ''' </summary>
    Public Sub SetValue(ByVal Name As String, ByVal Value As String) Implements IACTFunctions.SetValue
        ClearErrors()
        Try
            ' This sub will set a field's value to the specified text.
            ' Figure out what record type we are dealing with
            Dim ConDesc As Contacts.ContactFieldDescriptor
            Dim GroupDesc As Groups.GroupFieldDescriptor
            Dim compDesc As Companies.CompanyFieldDescriptor

            If NewRecordType = NewRecordTypeEnum.Contact Then
                ConDesc = ACTFM.Contacts.GetContactFieldDescriptor(Name, True)
                ConDesc.SetValue(NewContact, Value)

                ConDesc = Nothing

            ElseIf NewRecordType = NewRecordTypeEnum.Group Then
                GroupDesc = ACTFM.Groups.GetGroupFieldDescriptor(Name, True)
                GroupDesc.SetValue(NewGroup, Value)

                GroupDesc = Nothing
            ElseIf NewRecordType = NewRecordTypeEnum.Company Then
                compDesc = ACTFM.Companies.GetCompanyFieldDescriptor(Name, True)
                compDesc.SetValue(NewCompany, Value)
                compDesc = Nothing
            End If
        Catch ex As Exception
            strErrorText = "Error setting value for field """ & Name & """.  " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Expects XML whose first table has FieldName and Value columns, one row per field. Rows are
    ''' applied in order, so if one row fails, the rows before it stay applied to the record and the
    ''' rows after it are skipped.
    ''' </summary>
    Public Sub SetValues(ByVal XML As String) Implements IACTFunctions.SetValues
        ' This sub accepts an XML DataSet of FieldName and Value rows.  Each value
        ' is written to the matching field of the new record.
        ClearErrors()
        Dim i As Integer
        Dim dsValues As New DataSet
        Dim srInData As New StringReader(XML)
        Dim xrSettings As New XmlReaderSettings
        ' With DTD processing prohibited, input that contains a DTD makes ReadXml throw, which is
        ' reported as an error. Setting the resolver to Nothing stops external references from
        ' being fetched.
        xrSettings.DtdProcessing = DtdProcessing.Prohibit
        xrSettings.XmlResolver = Nothing
        Try
            If NewRecordType = NewRecordTypeEnum.Company Then

                ' Write the XML to the record
                dsValues.ReadXml(XmlReader.Create(srInData, xrSettings))
                ' Only the first table is used. XML that yields no table makes this index throw,
                ' and the caught error is reported.
                Dim tbl As DataTable = dsValues.Tables.Item(0)
                Dim row As DataRow

                For i = 0 To tbl.Rows.Count - 1
                    row = tbl.Rows.Item(i)

                    Dim compDesc As Companies.CompanyFieldDescriptor
                    compDesc = ACTFM.Companies.GetCompanyFieldDescriptor(row("FieldName"), True)
                    compDesc.SetValue(Me.NewCompany, row("Value"))
                Next
            ElseIf NewRecordType = NewRecordTypeEnum.Contact Then

                ' Write the XML to the record
                dsValues.ReadXml(XmlReader.Create(srInData, xrSettings))
                Dim tbl As DataTable = dsValues.Tables.Item(0)
                Dim row As DataRow

                For i = 0 To tbl.Rows.Count - 1
                    row = tbl.Rows.Item(i)
                    ' The field name is compared in upper case, so "tbl_contact.companyid" also
                    ' takes this branch. Its Value must be Guid text, and the company with that ID
                    ' is linked with SetCompanyLink instead of through a field descriptor.
                    Select Case UCase(row("FieldName"))
                        Case "TBL_CONTACT.COMPANYID"
                            Dim Comp As Companies.Company
                            Comp = ACTFM.Companies.GetCompaniesByID(Nothing, New Guid() {New Guid(CStr(row("Value")))})(0)
                            ACTFM.Contacts.SetCompanyLink(NewContact, Comp)
                        Case Else


                            Dim conDesc As Contacts.ContactFieldDescriptor
                            conDesc = ACTFM.Contacts.GetContactFieldDescriptor(row("FieldName"), True)
                            conDesc.SetValue(Me.NewContact, row("Value"))

                    End Select


                Next

            ElseIf NewRecordType = NewRecordTypeEnum.Group Then

                ' Write the XML to the record
                dsValues.ReadXml(XmlReader.Create(srInData, xrSettings))
                Dim tbl As DataTable = dsValues.Tables.Item(0)
                Dim row As DataRow

                For i = 0 To tbl.Rows.Count - 1
                    row = tbl.Rows.Item(i)
                    Dim grpDesc As Groups.GroupFieldDescriptor
                    grpDesc = ACTFM.Groups.GetGroupFieldDescriptor(row("FieldName"), True)
                    grpDesc.SetValue(Me.NewGroup, row("Value"))

                Next

            End If
        Catch ex As Exception
            strErrorText = "Error setting multiple values.  " & ex.Message
        End Try
    End Sub
#Region "Import"
    ''' <summary>
    ''' Loads every record of the matched type and resets the cursor to 0. A TableName that matches
    ''' nothing leaves RecordType and the lists from the previous call unchanged.
    ''' </summary>
    Public Sub BeginImport(ByVal TableName As String, ByVal FieldsNeeded As String) Implements IACTFunctions.BeginImport
        ClearErrors()
        If InStr(TableName, "contact", CompareMethod.Text) Then
            cList = ACTFM.Contacts.GetContacts(Nothing)
            RecordType = "Contact"
        ElseIf InStr(TableName, "group", CompareMethod.Text) Then
            gList = ACTFM.Groups.GetGroups(Nothing)
            RecordType = "Group"
        ElseIf InStr(TableName, "compan", CompareMethod.Text) Then
            compList = ACTFM.Companies.GetCompanies(Nothing)
            RecordType = "Company"

        End If

        If Not FieldsNeeded Is Nothing Then
            If Not FieldsNeeded = "" Then
                ' Splits on semicolons and keeps empty entries. For example, "A;B;C" gives three
                ' return fields, and "A;;B" also gives three, with an empty middle one.
                Dim fields() As String = FieldsNeeded.Split(";")

                ReturnFields = New ArrayList
                Dim i As Integer
                For i = 0 To fields.Length - 1
                    ReturnFields.Add(fields(i))
                Next
            Else
                ReturnFields = Nothing
            End If
        Else
            ReturnFields = Nothing
        End If
        ' Reset the record index
        RecordIndex = 0

    End Sub

    Public Sub EndImport() Implements IACTFunctions.EndImport
        ClearErrors()
    End Sub

    ''' <summary>
    ''' Reads one field of the record at RecordIndex. If RecordType is unset it returns Nothing
    ''' without an error. An index out of range also returns Nothing, but sets the error text.
    ''' </summary>
    Public Function GetValue(ByVal Name As String) As String Implements IACTFunctions.GetValue
        ClearErrors()
        Try

            Dim strRet As String
            ' This function will get a field's value from the current record.
            ' Figure out what record type we are dealing with
            Dim ConDesc As Contacts.ContactFieldDescriptor
            Dim GroupDesc As Groups.GroupFieldDescriptor
            Dim compDesc As Companies.CompanyFieldDescriptor

            If InStr(RecordType, "contact", CompareMethod.Text) Then
                ConDesc = ACTFM.Contacts.GetContactFieldDescriptor(Name, True)
                strRet = ConDesc.GetValue(cList.Item(RecordIndex))

                ConDesc = Nothing

            ElseIf InStr(RecordType, "group", CompareMethod.Text) Then
                GroupDesc = ACTFM.Groups.GetGroupFieldDescriptor(Name, True)
                strRet = GroupDesc.GetValue(gList.Item(RecordIndex))

                GroupDesc = Nothing
            ElseIf InStr(RecordType, "compan", CompareMethod.Text) Then
                compDesc = ACTFM.Companies.GetCompanyFieldDescriptor(Name, True)
                strRet = compDesc.GetValue(compList.Item(RecordIndex))
                compDesc = Nothing
            End If
            Return strRet
        Catch ex As Exception
            strErrorText = "Error getting value for field """ & Name & """.  " & ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a one-row DataSet whose columns are the ReturnFields, filled from the record at
    ''' RecordIndex, and returns its XML. If no fields were requested, the table has no columns or
    ''' rows.
    ''' </summary>
    Public Function GetValues() As String Implements IACTFunctions.GetValues
        ClearErrors()
        Try

            Dim ds As New DataSet
            Dim dt As New DataTable
            Dim dr As DataRow

            ds.DataSetName = "Return Values DataSet"
            dt.TableName = "Return Values DataTable"

            ' Loop through ReturnField and fill the return values
            Dim i As Integer
            Dim col As DataColumn
            Dim conDesc As Contacts.ContactFieldDescriptor
            Dim GroupDesc As Groups.GroupFieldDescriptor
            Dim compDesc As Companies.CompanyFieldDescriptor


            If Not ReturnFields Is Nothing Then
                If ReturnFields.Count > 0 Then

                    For i = 0 To ReturnFields.Count - 1
                        col = New DataColumn
                        col.Caption = ReturnFields.Item(i)
                        col.ColumnName = ReturnFields.Item(i)
                        dt.Columns.Add(col)
                    Next

                    dr = dt.NewRow()
                    For i = 0 To ReturnFields.Count - 1
                        If InStr(RecordType, "contact", CompareMethod.Text) Then
                            ' These lookups pass False as the second argument, while GetValue and
                            ' SetValue pass True, so the same field name may resolve differently
                            ' here.
                            conDesc = ACTFM.Contacts.GetContactFieldDescriptor(ReturnFields.Item(i), False)
                            dr.Item(ReturnFields.Item(i)) = conDesc.GetValue(cList.Item(RecordIndex))
                            conDesc = Nothing
                        ElseIf InStr(RecordType, "group", CompareMethod.Text) Then
                            GroupDesc = ACTFM.Groups.GetGroupFieldDescriptor(ReturnFields.Item(i), False)
                            dr.Item(ReturnFields.Item(i)) = GroupDesc.GetValue(gList.Item(RecordIndex))
                            GroupDesc = Nothing
                        ElseIf InStr(RecordType, "compan", CompareMethod.Text) Then
                            compDesc = ACTFM.Companies.GetCompanyFieldDescriptor(ReturnFields.Item(i), False)
                            dr.Item(ReturnFields.Item(i)) = compDesc.GetValue(compList.Item(RecordIndex))
                            compDesc = Nothing
                        End If
                    Next
                    dt.Rows.Add(dr)
                End If
            End If


            ds.Tables.Add(dt)
            Return ds.GetXml
        Catch ex As Exception
            strErrorText = "Error getting values from current record.  " & ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks up companies whose TBL_COMPANY.NAME equals CompanyName and returns the first match's
    ''' ID as text. It returns "" when there is no match and Nothing on error. It does not call
    ''' ClearErrors.
    ''' </summary>
    Public Function GetCompany(ByVal CompanyName As String) As String Implements IACTFunctions.GetCompany
        Try
            Dim CriteriaField As String = "NAME"
            Dim CriteriaTable As String = "TBL_COMPANY"
            Dim LookupCol As Lookups.CriteriaColumn

            LookupCol = ACTFM.Lookups.GetCriteriaColumn(CriteriaTable, CriteriaField, True)
            Dim arrCrit(0) As Lookups.Criteria
            arrCrit(0) = New Lookups.Criteria(Lookups.LogicalOperator.None, 0, 0, LookupCol, Lookups.OperatorEnum.Equal, CompanyName)
            Dim CL As Companies.CompanyList
            Dim C As Companies.Company
            CL = ACTFM.Lookups.LookupCompaniesReplace(arrCrit).GetCompanies(Nothing)
            If Not CL Is Nothing And CL.Count > 0 Then
                C = CL.Item(0)
            Else
                C = Nothing
            End If

            If C Is Nothing Then
                Return ""
            Else
                Return C.ID.ToString
            End If
        Catch ex As Exception
            strErrorText = "Error getting company """ & CompanyName & """.  " & ex.Message
            Return Nothing
        End Try
    End Function

    Public Sub MoveNext() Implements IACTFunctions.MoveNext
        ClearErrors()
        RecordIndex += 1
    End Sub

    Public Sub MoveLast() Implements IACTFunctions.MoveLast
        ClearErrors()
        ' Depends on RecordCount, so with zero records, or no RecordType, the index becomes -1.
        RecordIndex = RecordCount() - 1
    End Sub

    Public Sub MoveFirst() Implements IACTFunctions.MoveFirst
        ClearErrors()
        RecordIndex = 0
    End Sub

    Public Sub MovePrev() Implements IACTFunctions.MovePrev
        ClearErrors()
        RecordIndex = RecordIndex - 1
    End Sub

    ''' <summary>
    ''' When RecordType matches nothing, the function ends without a Return and VB gives back the
    ''' default, 0.
    ''' </summary>
    Public Function RecordCount() As Integer Implements IACTFunctions.RecordCount
        If InStr(RecordType, "contact", CompareMethod.Text) Then
            Return cList.Count
        ElseIf InStr(RecordType, "group", CompareMethod.Text) Then
            Return gList.Count
        ElseIf InStr(RecordType, "compan", CompareMethod.Text) Then
            Return compList.Count
        End If

    End Function

    ''' <summary>
    ''' True only when the cursor is on the first record. It does not mean the cursor has moved
    ''' before the first record: after MovePrev from 0 the index is -1 and this returns False.
    ''' </summary>
    Public Function BOF() As Boolean Implements IACTFunctions.BOF
        If RecordIndex = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' True when the cursor is on the last record, not past it. For example, with 3 records it is
    ''' True at index 2, so a loop must read the current record before it tests EOF. For an empty
    ''' list, Count - 1 is -1, so EOF is False at index 0.
    ''' </summary>
    Public Function EOF() As Boolean Implements IACTFunctions.EOF
        If InStr(RecordType, "contact", CompareMethod.Text) Then
            If RecordIndex = cList.Count - 1 Then
                Return True
            Else
                Return False
            End If
        ElseIf InStr(RecordType, "group", CompareMethod.Text) Then
            If RecordIndex = gList.Count - 1 Then
                Return True
            Else
                Return False
            End If
        ElseIf InStr(RecordType, "compan", CompareMethod.Text) Then
            If RecordIndex = compList.Count - 1 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

#End Region

    ''' <summary>
    ''' Returns the message saved by the last failing call, or "" if the most recent clearing call
    ''' succeeded.
    ''' </summary>
    Public Function ErrorText() As String Implements IACTFunctions.ErrorText
        Return strErrorText
    End Function
End Class
