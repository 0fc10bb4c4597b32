' Runs a session against one Sage 200 company: OpenConnection connects the helper and returns a
' new key, and every other public method first reapplies the stored company and refuses any key
' that does not match. The key, the company name and the cached invoice, credit note and journal
' lists are Shared, so all API instances see them, while each instance has its own Sage200Helper.
' Invoice and journal checks only search the cached lists, so PopulateInvoiceList or
' PopulateJournalList must run first with the same key. The Validate and Populate methods
' disconnect the helper when they catch an exception, while the Post methods return the message
' and leave the connection as it is.
Imports Sage200APIHelper.Objects
Imports Sage200APIHelper.Helpers

Public Class API
#Region "Public Methods"
    ''' <summary>
    ''' Shared, so it holds the time of the latest call on any instance, including calls that are
    ''' then refused for a bad key.
    ''' </summary>
    Public Shared Property LastActivity As Date

    ''' <summary>
    ''' Session key made by OpenConnection; it stays Nothing until the first successful open, and
    ''' until then every key check fails.
    ''' </summary>
    Private Shared _key As String
    Private Shared _companyName As String
    ''' <summary>
    ''' Filled by PopulateInvoiceList and searched by ValidateClientInvoice; these lists keep what
    ''' was fetched until the next populate call replaces them.
    ''' </summary>
    Private Shared _salesInvoiceList As List(Of BaseSage200SalesObject)
    Private Shared _creditNoteList As List(Of BaseSage200SalesObject)
    Private Shared _journalList As List(Of Sage200JournalItem)

    ''' <summary>
    ''' Each instance has its own helper, unlike the Shared session fields above.
    ''' </summary>
    Private ReadOnly _sage200Helper As New Sage200Helper

    ''' <summary>
    ''' Closes the connection to Sage
    ''' </summary>
    ''' <returns><see cref="SageAPIResult"/></returns>
    Public Function CloseConnection() As SageAPIResult
        Call UpdateLastActivity()

        'Disconnect from Sage
        If _sage200Helper.Disconnect() Then
            ' The function has no Return, so the caller always gets a default SageAPIResult whose
            ' IsCriticalError is False.
            Console.WriteLine(String.Format("Disconnected from Sage @{0}", Date.Now))
        End If

    End Function

    ''' <summary>
    ''' Opens the connection to Sage for the specified company
    ''' </summary>
    ''' <param name="companyName">The Sage company name</param>
    ''' <returns><see cref="SageAPIResult"/></returns>
    Public Function OpenConnection(companyName As String) As SageAPIResult
        ' Checks further down can leave the method before the new key and company name are kept, so
        ' after a failed open the previous key stays valid for the previous company.
        Call UpdateLastActivity()
        Console.WriteLine(String.Format("Opening Connection to Sage ... @{0}", Date.Now))
        Try
            'Connect to Sage
            _sage200Helper.SetCompany(companyName)
            ' Only the two failure statuses are turned into error results; any other status goes
            ' on to store the company and make a key.
            Dim status As Sage200Constants.ConnectStatus = _sage200Helper.Connect()
            If status = Sage200Constants.ConnectStatus.COMPANY_NAME_INVALID Then Return New SageAPIResult(String.Format("Company name '{0}' is not valid", companyName))
            ' The helper's LastErrorMessage is added after two blank lines, so the caller sees the
            ' cause under the headline.
            If status = Sage200Constants.ConnectStatus.CONNECT_FAIL Then Return New SageAPIResult(String.Format("Failed to connect to Sage for company '{0}'{1}{2}{3}", companyName, vbNewLine, vbNewLine, Sage200Helper.LastErrorMessage))

            _companyName = companyName
            _sage200Helper.SetCompany(_companyName)
        Catch ex As Exception
            ' Gives a message such as "An error occurred while logging in to Sage:", then two
            ' blank lines, then the exception text.
            Return New SageAPIResult(String.Format("{0} logging in to Sage:{1}{2}{3}", AN_ERROR_OCCURRED_WHILE, vbNewLine, vbNewLine, ex.Message))
        End Try

        ' Each successful open replaces the key, so a key from an earlier session stops working;
        ' Guid text without its four hyphens leaves 32 hex characters.
        _key = Guid.NewGuid.ToString.Replace("-", "")

        Return New SageAPIResult With {.Key = _key}

    End Function

    ''' <summary>
    ''' Validates the Customer to see if it exists in Sage
    ''' </summary>
    ''' <param name="key">The security key</param>
    ''' <param name="clientDataRow">The Customer to check see if it exists in Sage</param>
    ''' <returns><see cref="SageAPIResult"/></returns>
    Public Function ValidateCustomer(key As String, clientDataRow As DataRow, clientContactData As DataTable) As SageAPIResult
        Call UpdateLastActivity()
        ' Reapplies the company from the last successful OpenConnection call; until one has run,
        ' this is Nothing, and with no key made yet every key is refused.
        _sage200Helper.SetCompany(_companyName)
        If _key Is Nothing OrElse key <> _key Then Return New SageAPIResult(INVALID_SECURITY_KEY)

        Try
            ' The address and contact properties are named in the exclusion list so the generic
            ' row conversion skips them; the next steps fill them.
            Dim myCustomer = Sage200Helper.ConvertRow(Of Sage200Customer)(clientDataRow, New List(Of String) From {"Sage200CustomerMainAddress", "sage200CustomerContacts"})
            myCustomer.SetCustomerMainAddress(clientDataRow)

            ' Each contact row must have all seven contact columns; a missing column throws and
            ' ends in the catch below.
            For Each contactRow As DataRow In clientContactData.Rows
                With contactRow
                    myCustomer.AddCustomerContact(.Field(Of String)(CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTFIRSTNAME), .Field(Of String)(CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTLASTNAME), .Field(Of String)(CUSTOMER_CONTACT_FIELD_ACCOUNT_SALUTATION),
                                                  .Field(Of String)(CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTTELEPHONECOUNTRYCODE), .Field(Of String)(CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTTELEPHONEAREACODE), .Field(Of String)(CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTTELEPHONESUBSCRIBERNUMBER),
                                                  .Field(Of String)(CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTEMAIL))
                End With
            Next
            'Get Sage Customer
            Dim sageCustomer = Sage200Helper.GetSage200Customer(myCustomer.Reference)

            ' The lookup is by Reference: a match that CompareTo reports as equal gives Identical,
            ' a differing match gives Update, and no match gives Insert.
            If sageCustomer IsNot Nothing Then
                If sageCustomer.CompareTo(myCustomer) Then Return New SageAPIResult(sageStatusID:=SageStatus.Identical)

                Return New SageAPIResult(sageStatusID:=SageStatus.Update)
            End If

            Return New SageAPIResult(sageStatusID:=SageStatus.Insert)

        Catch ex As Exception
            ' Disconnects before reporting the error, but the stored key and company stay set.
            _sage200Helper.Disconnect()
            Return New SageAPIResult(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Populates both the Invoice and the Credit List
    ''' </summary>
    ''' <param name="key">The security key</param>
    ''' <returns><see cref="SageAPIResult"/></returns>
    Public Function PopulateInvoiceList(key As String, sageYearFromDate As Date?, sageYearToDate As Date?) As SageAPIResult
        Call UpdateLastActivity()
        _sage200Helper.SetCompany(_companyName)
        If _key Is Nothing OrElse key <> _key Then Return New SageAPIResult(INVALID_SECURITY_KEY)
        Try
            ' The lists are replaced one after the other; if the credit-note fetch throws, the
            ' invoice list already holds new data while the credit-note list keeps its old
            ' contents.
            _salesInvoiceList = _sage200Helper.GetSalesAccountEntriesList(SALES_INVOICE, sageYearFromDate, sageYearToDate)
            _creditNoteList = _sage200Helper.GetSalesAccountEntriesList(CREDIT_NOTE, sageYearFromDate, sageYearToDate)
        Catch ex As Exception
            _sage200Helper.Disconnect()
            Return New SageAPIResult(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Validates the Invoice to see if it exists in Sage
    ''' </summary>
    ''' <param name="key">The security key</param>
    ''' <param name="clientInvoiceDataRow">The Invoice to check see if it exists in Sage</param>
    ''' <returns><see cref="SageAPIResult"/></returns>
    Public Function ValidateClientInvoice(key As String, clientInvoiceDataRow As DataRow) As SageAPIResult
        Call UpdateLastActivity()
        _sage200Helper.SetCompany(_companyName)
        If _key Is Nothing OrElse key <> _key Then Return New SageAPIResult(INVALID_SECURITY_KEY)
        Try
            ' The conversion skips the properties named in MainExclusionList.
            Dim myInvoice As BaseSage200SalesObject = Sage200Helper.ConvertRow(Of BaseSage200SalesObject)(clientInvoiceDataRow, New BaseSage200SalesObject().MainExclusionList)
            Dim sageInvoice As BaseSage200SalesObject = Nothing

            ' ENTRYTYPE 4 searches the invoice list and 5 the credit-note list; any other value
            ' leaves sageInvoice as Nothing, which gives Insert. A list that was never populated
            ' is Nothing, so Find throws and the catch disconnects.
            If clientInvoiceDataRow.Field(Of Integer)(ENTRYTYPE) = Sage200Constants.SALES_INVOICE Then
                sageInvoice = _salesInvoiceList.Find(Function(x) x.InstrumentNo = myInvoice.InstrumentNo)
            ElseIf clientInvoiceDataRow.Field(Of Integer)(ENTRYTYPE) = Sage200Constants.CREDIT_NOTE Then
                sageInvoice = _creditNoteList.Find(Function(x) x.InstrumentNo = myInvoice.InstrumentNo)
            End If

            ' Matching is on InstrumentNo alone, so this method never returns Update.
            If sageInvoice IsNot Nothing Then Return New SageAPIResult(sageStatusID:=SageStatus.Identical) Else Return New SageAPIResult(sageStatusID:=SageStatus.Insert)

        Catch ex As Exception
            _sage200Helper.Disconnect()
            Return New SageAPIResult(ex.Message)
        End Try
    End Function
    Public Function PopulateJournalList(key As String, sageYearFromDate As Date?, sageYearToDate As Date?) As SageAPIResult
        Call UpdateLastActivity()
        _sage200Helper.SetCompany(_companyName)
        If _key Is Nothing OrElse key <> _key Then Return New SageAPIResult(INVALID_SECURITY_KEY)
        Try
            ' ValidateJournal searches this list, so this call must come first.
            _journalList = _sage200Helper.GetJournalList(sageYearFromDate, sageYearToDate)
        Catch ex As Exception
            _sage200Helper.Disconnect()
            Return New SageAPIResult(ex.Message)
        End Try
    End Function

    Public Function ValidateJournal(key As String, journalDataRow As DataRow) As SageAPIResult
        Call UpdateLastActivity()
        _sage200Helper.SetCompany(_companyName)
        If _key Is Nothing OrElse key <> _key Then Return New SageAPIResult(INVALID_SECURITY_KEY)
        Try
            Dim myJournal As New Sage200JournalItem(journalDataRow)

            ' A line counts as present when the nominal, department, cost centre and narrative
            ' codes all match; amounts are not compared. For example, nominal 4000, department A,
            ' cost centre B and narrative "Rent" at 100 matches a Sage line with the same codes at
            ' 250.
            Dim sageJournal = _journalList.Find(Function(x) x.NominalCode = myJournal.NominalCode AndAlso x.DepartmentCode = myJournal.DepartmentCode AndAlso x.CostCentreCode = myJournal.CostCentreCode AndAlso x.Narrative = myJournal.Narrative)

            If sageJournal IsNot Nothing Then Return New SageAPIResult(sageStatusID:=SageStatus.Identical) Else Return New SageAPIResult(sageStatusID:=SageStatus.Insert)
        Catch ex As Exception
            _sage200Helper.Disconnect()
            Return New SageAPIResult(ex.Message)
        End Try

    End Function


    ''' <summary>
    ''' Posts the Customer to Sage
    ''' </summary>
    ''' <param name="key">The security key</param>
    ''' <param name="clientDataRow">The Customer to post to Sage</param>
    ''' <returns><see cref="SageAPIResult"/></returns>
    Public Function PostCustomer(key As String, clientDataRow As DataRow, clientContactData As DataTable) As SageAPIResult
        Call UpdateLastActivity()
        _sage200Helper.SetCompany(_companyName)
        If _key Is Nothing OrElse key <> _key Then Return New SageAPIResult(INVALID_SECURITY_KEY)

        Try
            ' The constructor builds the customer from the row and the contact table; when Save
            ' returns False, the object's own LastErrorMessage becomes the result.
            Dim mySage200Customer As New Sage200Customer(clientDataRow, clientContactData)

            If Not mySage200Customer.Save() Then Return New SageAPIResult(mySage200Customer.LastErrorMessage)
        Catch ex As Exception
            Return New SageAPIResult(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Posts the Client Invoice to Sage
    ''' </summary>
    ''' <param name="key">The security key</param>
    ''' <param name="invoiceDataRow">The Invoice to post to Sage</param>
    ''' <returns><see cref="SageAPIResult"/></returns>
    Public Function PostClientInvoice(key As String, invoiceDataRow As DataRow, exportTaxData As DataTable, nominalData As DataTable) As SageAPIResult
        Call UpdateLastActivity()
        _sage200Helper.SetCompany(_companyName)
        If _key Is Nothing OrElse key <> _key Then Return New SageAPIResult(INVALID_SECURITY_KEY)

        Try
            Dim mySage200Invoice As BaseSage200SalesObject = Nothing

            ' The type is chosen by ENTRYTYPE as in ValidateClientInvoice; any other value leaves
            ' the variable Nothing, so the next line throws and the catch returns that message.
            If invoiceDataRow.Field(Of Integer)(ENTRYTYPE) = Sage200Constants.SALES_INVOICE Then
                mySage200Invoice = New Sage200SalesInvoice(invoiceDataRow)
            ElseIf invoiceDataRow.Field(Of Integer)(ENTRYTYPE) = Sage200Constants.CREDIT_NOTE Then
                mySage200Invoice = New Sage200CreditNote(invoiceDataRow)
            End If

            ' The posted date is always today, whatever the row holds.
            mySage200Invoice.PostedDate = Date.Today

            For Each exportTaxRow As DataRow In exportTaxData.Rows
                With exportTaxRow
                    ' TAXCODE is read as an Integer and narrowed to Short; a code above 32767
                    ' makes CShort throw an OverflowException, which the catch returns.
                    mySage200Invoice.AddTaxAnalysisItem(.Field(Of Decimal)(CLIENTINVOICE_EXPORTTAX_GOODS), CShort(.Field(Of Integer)(CLIENTINVOICE_EXPORTTAX_TAXCODE)), .Field(Of Decimal)(CLIENTINVOICE_EXPORTTAX_TAXAMOUNT))
                End With
            Next

            For Each nominalRow As DataRow In nominalData.Rows
                With nominalRow
                    mySage200Invoice.AddNominalAnalysisItem(.Field(Of String)(CLIENTINVOICE_NOMINAL_NOMINALCODE), .Field(Of Decimal)(CLIENTINVOICE_NOMINAL_AMOUNT),
                                             .Field(Of String)(CLIENTINVOICE_NOMINAL_COSTCENTRE), .Field(Of String)(CLIENTINVOICE_NOMINAL_DEPARTMENT), .Field(Of String)(CLIENTINVOICE_NOMINAL_NARRATIVE))
                End With
            Next

            If Not mySage200Invoice.Save() Then Return New SageAPIResult(mySage200Invoice.LastErrorMessage)
        Catch ex As Exception
            Return New SageAPIResult(ex.Message)
        End Try

    End Function

    Public Function PostJournal(key As String, journalItemData As DataTable) As SageAPIResult
        Call UpdateLastActivity()
        _sage200Helper.SetCompany(_companyName)
        If _key Is Nothing OrElse key <> _key Then Return New SageAPIResult(INVALID_SECURITY_KEY)

        Try
            ' The whole table becomes one journal, written by a single Save.
            Dim mySage200Journal As New Sage200Journal(journalItemData)

            If Not mySage200Journal.Save() Then Return New SageAPIResult(mySage200Journal.LastErrorMessage)
        Catch ex As Exception
            Return New SageAPIResult(ex.Message)
        End Try
    End Function

    Private Shared Sub UpdateLastActivity()
        LastActivity = Date.Now()
    End Sub

#End Region

End Class
