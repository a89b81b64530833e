''' <summary>
''' The library's start: creates RENRELIN.ACTFunctions and calls it through IACTFunctions, as a COM
''' client does, on the database file named by the first argument (the Act.Framework stand-in).
''' </summary>
Module Program

    Private ReadOnly Act As IACTFunctions = New ACTFunctions()

    ''' <summary>
    ''' Prints what the last call left in ErrorText, if anything.
    ''' </summary>
    Private Sub Check()
        If Act.ErrorText() <> "" Then Console.WriteLine("ErrorText: " & Act.ErrorText())
    End Sub

    Private Function Fields(ByVal ParamArray namesAndValues() As String) As String
        Dim xml As String = "<NewDataSet>"
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            xml &= "<Field><FieldName>" & namesAndValues(i) & "</FieldName><Value>" & namesAndValues(i + 1) & "</Value></Field>"
        Next
        Return xml & "</NewDataSet>"
    End Function

    Sub Main(ByVal args() As String)
        Act.Login(False, "Chris", "", "", args(0)) : Check()

        Act.BeginExport() : Check()
        Act.NewRecord(Nothing, "Company", "Acme") : Check()
        Act.SetValues(Fields("TBL_COMPANY.NAME", "Acme")) : Check()
        Dim companyId As String = Act.PostRecord() : Check()
        Act.NewRecord("Customers", "Contact", "") : Check()
        Act.SetValues(Fields("TBL_CONTACT.FIRSTNAME", "Ann", "TBL_CONTACT.LASTNAME", "Lee", "TBL_CONTACT.COMPANYID", companyId)) : Check()
        Act.PostRecord() : Check()
        Act.EndExport() : Check()

        Console.WriteLine(Act.GetAvailableGroups()) : Check()

        Act.BeginImport("Contacts", "TBL_CONTACT.FIRSTNAME;TBL_CONTACT.LASTNAME;TBL_CONTACT.COMPANYID") : Check()
        For i As Integer = 1 To Act.RecordCount()
            Console.WriteLine(Act.GetValues()) : Check()
            Act.MoveNext()
        Next
        Act.EndImport()

        Console.WriteLine("Acme: " & Act.GetCompany("Acme")) : Check()
        Act.LogOut() : Check()
    End Sub

End Module
