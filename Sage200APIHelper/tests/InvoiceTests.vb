''' <summary>
''' Posts sales invoices and credit notes with PostClientInvoice and checks them in two ways:
''' directly against the posted sales entries in the ledger, and through ValidateClientInvoice after
''' PopulateInvoiceList has loaded the entries of a date range. Every invoice needs an existing
''' customer, so each test first posts one under its own reference. The header row, tax lines and
''' nominal lines come from the Tables helpers.
''' </summary>
Public Class InvoiceTests

    Private ReadOnly _api As New API

    ''' <summary>
    ''' Opens a key and posts a customer with one contact, so that invoices for this reference have
    ''' a customer to attach to.
    ''' </summary>
    Private Function OpenKeyWithCustomer(reference As String) As String
        Dim key = OpenKey()
        _api.PostCustomer(key, CustomerRow(reference), Contacts({"Ann", "Smith", "Ms", "", "", "", ""}))
        Return key
    End Function

    ''' <summary>
    ''' Looks up the posted entry by its instrument number; it returns Nothing when no entry carries
    ''' that number, and SingleOrDefault throws if two entries do.
    ''' </summary>
    Private Shared Function PostedEntry(instrumentNo As String) As PostedSalesAccountEntry
        Return PostedSalesAccountEntriesFactory.Factory.CreateNew().SingleOrDefault(Function(e) e.InstrumentNo = instrumentNo)
    End Function

    <Fact>
    Public Sub PostClientInvoicePostsInvoicesAndCreditNotes()
        Dim key = OpenKeyWithCustomer("INV-C1")
        ' Dated two days back so the instrument date can be told apart from the posting date,
        ' which is expected to be today.
        Dim instrumentDate = Date.Today.AddDays(-2)

        Assert.Null(_api.PostClientInvoice(key, InvoiceRow(SALES_INVOICE, "INV-C1", "INV-0001", instrumentDate), TaxLines(), NominalLines()).CriticalErrorMessage)
        Assert.Null(_api.PostClientInvoice(key, InvoiceRow(CREDIT_NOTE, "INV-C1", "CRN-0001", instrumentDate), TaxLines(), NominalLines()).CriticalErrorMessage)

        Dim invoice = PostedEntry("INV-0001")
        ' The posted net 150 and tax 25 match the header row, and also the goods 100 + 50 and tax
        ' 20 + 5 of the tax lines.
        Assert.Equal({SALES_INVOICE, 150D, 25D}, {invoice.EntryType, invoice.NetValue, invoice.TaxValue})
        Assert.Equal({instrumentDate, Date.Today}, {invoice.InstrumentDate, invoice.PostedDate})
        ' The second reference is the header's "PO-" followed by the instrument number.
        Assert.Equal({"PO-INV-0001", "INV-C1"}, {invoice.SecondReferenceNo, invoice.Customer.Reference})
        Assert.Equal(CREDIT_NOTE, PostedEntry("CRN-0001").EntryType)
    End Sub

    <Fact>
    Public Sub ValidateClientInvoiceFindsPostedNumbersWithinThePopulatedRange()
        Dim key = OpenKeyWithCustomer("INV-C2")
        _api.PostClientInvoice(key, InvoiceRow(SALES_INVOICE, "INV-C2", "INV-0002", Date.Today.AddDays(-10)), TaxLines(), NominalLines())
        _api.PostClientInvoice(key, InvoiceRow(CREDIT_NOTE, "INV-C2", "CRN-0002", Date.Today.AddDays(-3)), TaxLines(), NominalLines())

        ' Loads the entries dated from 30 days ago to today, which covers the invoice at -10 days
        ' and the credit note at -3 days.
        Assert.Null(_api.PopulateInvoiceList(key, Date.Today.AddDays(-30), Date.Today).CriticalErrorMessage)
        ' Both are found by instrument number even though the rows sent now are dated today.
        Assert.Equal(SageStatus.Identical, _api.ValidateClientInvoice(key, InvoiceRow(SALES_INVOICE, "INV-C2", "INV-0002", Date.Today)).SageStatusID)
        Assert.Equal(SageStatus.Identical, _api.ValidateClientInvoice(key, InvoiceRow(CREDIT_NOTE, "INV-C2", "CRN-0002", Date.Today)).SageStatusID)
        Assert.Equal(SageStatus.Insert, _api.ValidateClientInvoice(key, InvoiceRow(SALES_INVOICE, "INV-C2", "INV-9999", Date.Today)).SageStatusID)
        ' The number must match an entry of the row's own type, so CRN-0002 sent as an invoice is
        ' Insert.
        Assert.Equal(SageStatus.Insert, _api.ValidateClientInvoice(key, InvoiceRow(SALES_INVOICE, "INV-C2", "CRN-0002", Date.Today)).SageStatusID)

        ' Repopulating with a from-date five days back and no to-date replaces the loaded list:
        ' the invoice at -10 days drops out and reads as Insert, while the credit note at -3 days
        ' stays.
        _api.PopulateInvoiceList(key, Date.Today.AddDays(-5), Nothing)
        Assert.Equal(SageStatus.Insert, _api.ValidateClientInvoice(key, InvoiceRow(SALES_INVOICE, "INV-C2", "INV-0002", Date.Today)).SageStatusID)
        Assert.Equal(SageStatus.Identical, _api.ValidateClientInvoice(key, InvoiceRow(CREDIT_NOTE, "INV-C2", "CRN-0002", Date.Today)).SageStatusID)
    End Sub

    <Fact>
    Public Sub TheCustomerWrapperFollowsTheReference()
        ' Both customers exist before the wrappers are built.
        OpenKeyWithCustomer("INV-C4")
        OpenKeyWithCustomer("INV-C5")
        Dim invoice As New Objects.Sage200SalesInvoice With {.Reference = "INV-C4"}
        Dim item As New Objects.Sage200NominalAnalysisItem With {.Reference = "INV-C4"}
        ' Sage200Customer on an invoice and on a nominal analysis item both resolve to the ledger
        ' customer of the current Reference.
        Assert.Equal({"INV-C4", "INV-C4"}, {invoice.Sage200Customer.Reference, item.Sage200Customer.Reference})

        ' Changing Reference afterwards changes the customer returned, so the wrapper is not fixed
        ' at its first read.
        invoice.Reference = "INV-C5"
        item.Reference = "INV-C5"
        Assert.Equal({"INV-C5", "INV-C5"}, {invoice.Sage200Customer.Reference, item.Sage200Customer.Reference})
    End Sub

    <Fact>
    Public Sub PostClientInvoiceReportsMistakesAndPostsNothing()
        Dim key = OpenKeyWithCustomer("INV-C3")
        ' A first invoice is posted so that the duplicate case has something to collide with.
        _api.PostClientInvoice(key, InvoiceRow(SALES_INVOICE, "INV-C3", "INV-0003", Date.Today), TaxLines(), NominalLines())

        ' A duplicate instrument number, an unknown customer reference, tax code 9 on the first
        ' tax line and nominal code 9999 on the first nominal line each give their own message.
        Assert.Equal("Invoice 'INV-0003' already exists in Sage", _api.PostClientInvoice(key, InvoiceRow(SALES_INVOICE, "INV-C3", "INV-0003", Date.Today), TaxLines(), NominalLines()).CriticalErrorMessage)
        Assert.Equal("Sage Customer could not be found", _api.PostClientInvoice(key, InvoiceRow(SALES_INVOICE, "NO-SUCH", "INV-0004", Date.Today), TaxLines(), NominalLines()).CriticalErrorMessage)
        Assert.Equal("Tax code '9' is not valid", _api.PostClientInvoice(key, InvoiceRow(SALES_INVOICE, "INV-C3", "INV-0005", Date.Today), TaxLines(9), NominalLines()).CriticalErrorMessage)
        ' The two empty parts after 9999 come from that line's empty cost centre and department.
        Assert.Equal("Nominal account not found for 9999, , ", _api.PostClientInvoice(key, InvoiceRow(SALES_INVOICE, "INV-C3", "INV-0006", Date.Today), TaxLines(), NominalLines("9999")).CriticalErrorMessage)
        ' Only the first invoice reached the ledger, so none of the failing posts left an entry.
        Assert.Equal(1, PostedSalesAccountEntriesFactory.Factory.CreateNew().Where(Function(e) e.Customer.Reference = "INV-C3").Count())
    End Sub

End Class
