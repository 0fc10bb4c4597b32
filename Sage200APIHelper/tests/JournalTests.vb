''' <summary>
''' Posts journals with PostJournal and checks where their lines land: a journal dated today becomes
''' posted nominal entries, and one dated later becomes pending deferred entries. Each journal is a
''' table of lines sharing one date and one narrative, built by JournalLines, and the checks and the
''' duplicate test key on that narrative. ValidateJournal is exercised after PopulateJournalList has
''' loaded a date range.
''' </summary>
Public Class JournalTests

    Private ReadOnly _api As New API

    <Fact>
    Public Sub PostJournalPostsBalancedLinesOrDefersThemWhenDatedAfterToday()
        Dim key = OpenKey()

        ' A debit of 60 balances credits of 50 and 10 spread across three lines.
        Assert.Null(_api.PostJournal(key, JournalLines(Date.Today, {"Rent", "7500", "ADM", "LON", 60D, 0D}, {"Rent", "1200", "", "", 0D, 50D}, {"Rent", "4000", "SAL", "LON", 0D, 10D})).CriticalErrorMessage)
        ' Dated five days ahead, so its lines are expected to be deferred rather than posted.
        Assert.Null(_api.PostJournal(key, JournalLines(Date.Today.AddDays(5), {"Accrual", "7500", "ADM", "LON", 30D, 0D}, {"Accrual", "1200", "", "", 0D, 30D})).CriticalErrorMessage)

        Dim posted = PostedNominalAccountEntriesFactory.Factory.CreateNew().Where(Function(e) e.Narrative = "Rent").ToList()
        ' Each line keeps its nominal code, department, cost centre, debit and credit, empty
        ' department and cost centre stay empty, and the lines come back in the order they were
        ' sent.
        Assert.Equal({"7500|ADM|LON|60|0", "1200|||0|50", "4000|SAL|LON|0|10"}, posted.Select(Function(e) String.Join("|", e.NominalCode.Reference, e.NominalCode.DepartmentCode, e.NominalCode.CostCentreCode, e.DebitValue, e.CreditValue)))
        ' Both Accrual lines are pending deferred, and none of them are posted.
        Assert.Equal(2, PendingDeferredNominalAccountEntriesFactory.Factory.CreateNew().Where(Function(e) e.Narrative = "Accrual").Count())
        Assert.DoesNotContain(PostedNominalAccountEntriesFactory.Factory.CreateNew(), Function(e) e.Narrative = "Accrual")
    End Sub

    <Fact>
    Public Sub ValidateJournalFindsPostedAndDeferredLines()
        Dim key = OpenKey()
        Dim journal = JournalLines(Date.Today, {"Wages", "7500", "ADM", "LON", 40D, 0D}, {"Wages", "1200", "", "", 0D, 40D})
        _api.PostJournal(key, journal)
        Dim deferred = JournalLines(Date.Today.AddDays(3), {"Bonus", "7500", "ADM", "LON", 5D, 0D}, {"Bonus", "1200", "", "", 0D, 5D})
        _api.PostJournal(key, deferred)

        ' The range from yesterday to a week ahead covers both the journal dated today and the one
        ' dated three days ahead.
        Assert.Null(_api.PopulateJournalList(key, Date.Today.AddDays(-1), Date.Today.AddDays(7)).CriticalErrorMessage)
        Assert.Equal(SageStatus.Identical, _api.ValidateJournal(key, journal.Rows(0)).SageStatusID)
        ' A deferred line validates as Identical, just as a posted one does.
        Assert.Equal(SageStatus.Identical, _api.ValidateJournal(key, deferred.Rows(1)).SageStatusID)
        ' A line reads as Insert when its narrative or its nominal code does not match a loaded
        ' entry.
        Assert.Equal(SageStatus.Insert, _api.ValidateJournal(key, JournalLines(Date.Today, {"Salaries", "7500", "ADM", "LON", 40D, 0D}).Rows(0)).SageStatusID)
        Assert.Equal(SageStatus.Insert, _api.ValidateJournal(key, JournalLines(Date.Today, {"Wages", "4000", "ADM", "LON", 40D, 0D}).Rows(0)).SageStatusID)
    End Sub

    <Fact>
    Public Sub PostJournalReportsMistakesAndPostsNothing()
        Dim key = OpenKey()
        _api.PostJournal(key, JournalLines(Date.Today, {"Rates", "7500", "ADM", "LON", 20D, 0D}, {"Rates", "1200", "", "", 0D, 20D}))
        ' Built with one line and then emptied, because Table takes each column's type from the
        ' first row.
        Dim empty = JournalLines(Date.Today, {"None", "7500", "", "", 0D, 0D})
        empty.Rows.Clear()

        Assert.Equal("Journal does not contain any records", _api.PostJournal(key, empty).CriticalErrorMessage)
        ' Lines whose narratives differ are refused, and nothing from them is posted.
        Assert.Equal("Journal Lines must all have the same Narrative", _api.PostJournal(key, JournalLines(Date.Today, {"Fuel", "7500", "ADM", "LON", 20D, 0D}, {"Diesel", "1200", "", "", 0D, 20D})).CriticalErrorMessage)
        ' A narrative that has already been posted counts as a duplicate journal.
        Assert.Equal("Journal with Narrative 'Rates' already exists in Sage", _api.PostJournal(key, JournalLines(Date.Today, {"Rates", "7500", "ADM", "LON", 20D, 0D}, {"Rates", "1200", "", "", 0D, 20D})).CriticalErrorMessage)
        ' A debit of 20 against a credit of 15 is refused; the test only checks that a message is
        ' returned, not its wording.
        Assert.NotNull(_api.PostJournal(key, JournalLines(Date.Today, {"Lopsided", "7500", "ADM", "LON", 20D, 0D}, {"Lopsided", "1200", "", "", 0D, 15D})).CriticalErrorMessage)
        ' Nominal code 9999 gives the NOMINAL_ACCOUNT_MISSING_EXCEPTION text.
        Assert.Equal("The account specified does not exist.", _api.PostJournal(key, JournalLines(Date.Today, {"Stray", "9999", "", "", 20D, 0D}, {"Stray", "1200", "", "", 0D, 20D})).CriticalErrorMessage)
        ' Only the two Rates lines posted first are in the ledger, so none of the refused journals
        ' left a line.
        Assert.Equal(2, PostedNominalAccountEntriesFactory.Factory.CreateNew().Where(Function(e) {"Rates", "Fuel", "Diesel", "Lopsided", "Stray"}.Contains(e.Narrative)).Count())
    End Sub

End Class
