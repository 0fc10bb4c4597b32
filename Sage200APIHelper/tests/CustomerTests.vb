''' <summary>
''' Drives ValidateCustomer and PostCustomer against the connected company, using a key from OpenKey
''' and the customer row and contact table helpers in Tables. ValidateCustomer is expected to
''' compare a row and its contacts with the ledger customer of the same reference and report Insert,
''' Identical or Update. PostCustomer writes them and returns a critical error message when
''' something is wrong. Each test uses customer references of its own.
''' </summary>
Public Class CustomerTests

    Private ReadOnly _api As New API

    ''' <summary>
    ''' Two contacts in the column order of Contacts: first name, last name, salutation, the
    ''' telephone's country, area and subscriber parts, then email.
    ''' </summary>
    Private Shared ReadOnly TwoContacts As Object()() = {
        New Object() {"Ann", "Smith", "Ms", "44", "113", "496 0000", "ann@example.com"},
        New Object() {"Bob", "Jones", "Mr", "44", "20", "794 6000", "bob@example.com"}}

    <Fact>
    Public Sub ValidateCustomerTellsInsertIdenticalAndUpdate()
        Dim key = OpenKey()
        ' Nothing exists yet under VAL-1, so the first check is Insert, and posting then succeeds
        ' with no critical error.
        Assert.Equal(SageStatus.Insert, _api.ValidateCustomer(key, CustomerRow("VAL-1"), Contacts(TwoContacts)).SageStatusID)
        Assert.Null(_api.PostCustomer(key, CustomerRow("VAL-1"), Contacts(TwoContacts)).CriticalErrorMessage)

        ' Resending the same rows gives Identical, while a change to the name, to the first
        ' address line or to one contact each turns the result to Update.
        Assert.Equal(SageStatus.Identical, _api.ValidateCustomer(key, CustomerRow("VAL-1"), Contacts(TwoContacts)).SageStatusID)
        Assert.Equal(SageStatus.Update, _api.ValidateCustomer(key, CustomerRow("VAL-1", name:="Acme Holdings"), Contacts(TwoContacts)).SageStatusID)
        Assert.Equal(SageStatus.Update, _api.ValidateCustomer(key, CustomerRow("VAL-1", addressLine1:="2 Low Road"), Contacts(TwoContacts)).SageStatusID)
        ' Replacing the second contact with a different person also counts as a change.
        Assert.Equal(SageStatus.Update, _api.ValidateCustomer(key, CustomerRow("VAL-1"), Contacts(TwoContacts(0), {"Cat", "Brown", "Dr", "", "", "", ""})).SageStatusID)
    End Sub

    <Fact>
    Public Sub ValidateCustomerTakesMissingValuesAsEmpty()
        Dim key = OpenKey()
        Dim customer = CustomerRow("BLANK-1")
        ' DBNull customer fields and a DBNull contact last name are posted and then validated;
        ' Identical shows that posting and validating treat these fields alike.
        customer("MAINTELEPHONESUBSCRIBERNUMBER") = DBNull.Value
        customer("ADDRESSLINE3") = DBNull.Value
        Dim noLastName = Contacts(TwoContacts)
        noLastName.Rows(1)("CONTACTLASTNAME") = DBNull.Value
        _api.PostCustomer(key, customer, noLastName)

        Assert.Equal(SageStatus.Identical, _api.ValidateCustomer(key, customer, noLastName).SageStatusID)
    End Sub

    <Fact>
    Public Sub PostCustomerWritesAndThenUpdatesTheLedgerCustomer()
        Dim key = OpenKey()
        ' A customer is first created directly through the Sage factory, with telephone area and
        ' country codes that the incoming row has no columns for.
        Dim existing = CustomerFactory.Factory.CreateNew()
        existing.Reference = "POST-1"
        existing.MainTelephoneAreaCode = "0113"
        existing.MainTelephoneCountryCode = "44"
        existing.Update()

        ' Posting over a reference that already exists updates that customer rather than failing.
        Assert.Null(_api.PostCustomer(key, CustomerRow("POST-1"), Contacts(TwoContacts)).CriticalErrorMessage)

        Dim customer = CustomersFactory.Factory.CreateNew()("POST-1")
        ' The area and country codes come back empty, so PostCustomer clears ledger fields that
        ' the row does not supply instead of keeping them.
        Assert.Equal({"Acme Ltd", "555 0100", "", ""}, {customer.Name, customer.MainTelephoneSubscriberNumber, customer.MainTelephoneAreaCode, customer.MainTelephoneCountryCode})
        With customer.MainAddress
            Assert.Equal({"1 High Street", "Floor 2", "Unit 3", "Park", "Leeds", "West Yorkshire", "GB", "LS1 1AA"}, {.AddressLine1, .AddressLine2, .AddressLine3, .AddressLine4, .City, .County, .Country, .PostCode})
        End With
        ' Each contact's salutation, telephone parts and email end up on the Sage contact's
        ' Salutation code, DefaultTelephone and DefaultEmail.
        Dim ann = customer.Contacts.Single(Function(c) c.FirstName = "Ann")
        Assert.Equal({"Smith", "Ms", "44", "113", "496 0000", "ann@example.com"}, {ann.LastName, ann.Salutation.Code, ann.DefaultTelephone.ValueCountryCode, ann.DefaultTelephone.ValueAreaCode, ann.DefaultTelephone.ValueSubscriberNumber, ann.DefaultEmail.Value})

        ' Only the second contact's subscriber number changes; after the second post the customer
        ' still has two contacts, so the existing contacts are updated rather than added again.
        Dim changedContacts = Contacts(TwoContacts(0), {"Bob", "Jones", "Mr", "44", "20", "111 2222", "bob@example.com"})
        Assert.Null(_api.PostCustomer(key, CustomerRow("POST-1", name:="Acme Holdings"), changedContacts).CriticalErrorMessage)

        customer = CustomersFactory.Factory.CreateNew()("POST-1")
        Assert.Equal("Acme Holdings", customer.Name)
        Assert.Equal(2, customer.Contacts.Count)
        Assert.Equal("111 2222", customer.Contacts.Single(Function(c) c.FirstName = "Bob").DefaultTelephone.ValueSubscriberNumber)
        ' Validation then agrees with what was just posted.
        Assert.Equal(SageStatus.Identical, _api.ValidateCustomer(key, CustomerRow("POST-1", name:="Acme Holdings"), changedContacts).SageStatusID)
    End Sub

    <Fact>
    Public Sub PostCustomerReportsMistakesAndSavesNothing()
        Dim key = OpenKey()

        ' An empty reference and a DBNull reference both give the same message.
        Assert.Equal("The Sage Reference Number cannot be null", _api.PostCustomer(key, CustomerRow(""), Contacts(TwoContacts)).CriticalErrorMessage)
        Dim noReference = CustomerRow("")
        noReference("REFERENCE") = DBNull.Value
        Assert.Equal("The Sage Reference Number cannot be null", _api.PostCustomer(key, noReference, Contacts(TwoContacts)).CriticalErrorMessage)
        ' A salutation outside the known codes fails the whole post, and no customer is left under
        ' MISTAKE-1.
        Assert.Equal("Unknown salutation value (Sir)", _api.PostCustomer(key, CustomerRow("MISTAKE-1"), Contacts({"Ann", "Smith", "Sir", "", "", "", ""})).CriticalErrorMessage)
        Assert.Null(CustomersFactory.Factory.CreateNew()("MISTAKE-1"))
    End Sub

End Class
