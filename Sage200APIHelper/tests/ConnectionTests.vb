''' <summary>
''' Checks the keys that OpenConnection hands out: an unknown company gives a critical error and no
''' key, and a key that was never issued is refused by PostJournal.
''' </summary>
Public Class ConnectionTests

    <Fact>
    Public Sub AnUnknownCompanyIsRefusedAndThePreviousKeyStaysValid()
        Dim api As New API
        Dim previousKey = api.OpenConnection(CompanyName).Key

        Dim result = api.OpenConnection("Nowhere Ltd")

        Assert.Equal("Company name 'Nowhere Ltd' is not valid", result.CriticalErrorMessage)
        Assert.Null(result.Key)
        ' The earlier key still works, and a customer not yet in the ledger validates as Insert.
        Assert.Equal(SageStatus.Insert, api.ValidateCustomer(previousKey, CustomerRow("CONN-1"), Contacts({"Ann", "Smith", "Ms", "", "", "", ""})).SageStatusID)
    End Sub

    <Fact>
    Public Sub AWrongKeyIsRefused()
        Dim api As New API
        api.OpenConnection(CompanyName)

        Assert.Equal("Invalid security key", api.PostJournal("0123456789abcdef0123456789abcdef", New DataTable).CriticalErrorMessage)
    End Sub

End Class
