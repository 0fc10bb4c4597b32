' Wraps Sage 200 sales invoices, nominal journals and their analysis lines so that data held in
' DataRow and DataTable form can be posted into Sage 200. Sage200SalesInvoice and Sage200Journal
' each query Sage for a matching existing record first, then create a new instrument, copy their
' values onto it and call Update. Failures are reported by returning the result of ErrorResult.
' Sage200Journal is built from a table of Sage200JournalItem lines and requires all of them to
' share one instrument number and narrative. The analysis, specification and tax item classes hold
' line values and register property names in MainExclusionList from their constructors.
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.NominalLedger
Imports Sage.Accounting.TradeLedger.Traders
Imports Sage.Accounting.TradeLedger
Imports Sage.ObjectStore
Imports Sage.Accounting.Common
Imports Sage.Common.Data
Imports Sage200APIHelper.Interfaces


Namespace Objects

''' <summary>
''' A sales invoice that can be posted to the Sales Ledger, identified by its InstrumentNo.
''' </summary>
Public Class Sage200SalesInvoice
    Inherits BaseSage200SalesObject
    Implements ISaveableToSage, IEquatable(Of Sage200SalesInvoice)

    Public Sub New(invoiceRow As DataRow)
        MyBase.New(invoiceRow)
    End Sub

    Public Sub New(Optional sageInvoice As PostedSalesAccountEntry = Nothing)
        MyBase.New(sageInvoice)
    End Sub

    ''' <summary>
    ''' A call with no arguments binds here rather than to the Optional overload, because Visual
    ''' Basic prefers the candidate that needs no optional parameters.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Two invoices are equal only when the argument is exactly this type, not a subclass, and the
    ''' instrument numbers match. Other values such as amounts or customer are ignored. With Visual
    ''' Basic string comparison, a Nothing number equals an empty one.
    ''' </summary>
    Public Overloads Function Equals(sage200Invoice As Sage200SalesInvoice) _
        As Boolean Implements IEquatable(Of Sage200SalesInvoice).Equals
        If sage200Invoice IsNot Nothing AndAlso sage200Invoice.GetType() Is GetType(Sage200SalesInvoice) _
            AndAlso sage200Invoice.InstrumentNo = Me.InstrumentNo Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Order of work: reject a duplicate instrument number, require a customer, fill a new
    ''' SalesInvoiceInstrument, add nominal and tax analysis, then Update. A False result at any
    ''' step leaves the invoice unposted.
    ''' </summary>
    Public Overrides Function Save() As Boolean Implements ISaveableToSage.Save
        Dim postedInvoices As PostedSalesAccountEntries =
                PostedSalesAccountEntriesFactory.Factory.CreateNew()
        ' The filter is added before Count is read, so the count covers only posted entries with
        ' this instrument number. For example, one existing "INV100" makes Save fail for a new
        ' "INV100".
        postedInvoices.Query.Filters.Add(New Filter("InstrumentNo", FilterOperator.Equal, InstrumentNo))


        If postedInvoices IsNot Nothing AndAlso postedInvoices.Count <> 0 Then
            Return Me.ErrorResult("Invoice '" & InstrumentNo & "' already exists in Sage")
        Else
            If SageCustomer Is Nothing Then
                Return Me.ErrorResult("Sage Customer could not be found")
            End If

            Dim invoice As SalesInvoiceInstrument =
                SalesModuleFactory.Factory.Fetch().CreateInstrument(Sage.Accounting.CreateInstrumentTypeEnum.SalesInvoice)

            Try
                ' The Sage customer is fetched again by reference through the indexer of a new
                ' Customers collection, rather than reusing the SageCustomer object itself.
                invoice.Customer = CustomersFactory.Factory.CreateNew()(SageCustomer.Reference)
                invoice.NetValue = Me.NetValue
                invoice.TaxValue = Me.TaxValue
                invoice.PostedDate = Me.PostedDate
                invoice.SecondReferenceNo = Me.SecondReferenceNo


                invoice.InstrumentDate = Me.InstrumentDate
                invoice.InstrumentNo = Me.InstrumentNo

            Catch ex As Exception
                Return Me.ErrorResult(ex.Message())
            End Try

            ' Nominal analysis must succeed before tax analysis is tried. A failure in either ends
            ' Save with False before Update is called.
            If Not ProcessNominalAnalysisItems(invoice.NominalAnalysisItems()) _
                Then Return False
            If Not ProcessTaxAnalysisItems(invoice.TaxAnalysisItems()) _
                Then Return False
            Try
                ' Update writes the instrument to Sage. Any exception it raises is turned into an
                ' error result instead of propagating.
                invoice.Update()
                Return True

            Catch ex As Exception
                Return Me.ErrorResult(ex.Message())
            End Try
        End If
    End Function
End Class

''' <summary>
''' A manual nominal journal made of several lines that are posted together as one
''' NominalManualJournalInstrument.
''' </summary>
Public Class Sage200Journal
    Inherits BaseSage200Object
    Implements ISaveableToSage

    Public Property Items As List(Of Sage200JournalItem)

    ''' <summary>
    ''' Each table row becomes one item in row order. The first row later supplies the journal's
    ''' InstrumentDate.
    ''' </summary>
    Public Sub New(journalItemData As DataTable)

        MyBase.New()
        Items = New List(Of Sage200JournalItem)
        For Each journalItem As DataRow In journalItemData.Rows
            Items.Add(New Sage200JournalItem(journalItem))
        Next
    End Sub

    Public Overridable Overloads Function Save() As Boolean Implements ISaveableToSage.Save
        Dim InstrumentNo As String = Nothing
        Dim Narrative As String = Nothing

        ' An empty journal is rejected before any Sage query is made.
        If Items.Count = 0 Then
            Return Me.ErrorResult("Journal does not contain any records")
        End If


        ' The first item only records its values. Each later item must match the previous one. For
        ' lines "J1", "J1", "J2", the third line fails. When the recorded value is Nothing, that
        ' comparison is skipped for the next item.
        For Each journalItem In Items
            If InstrumentNo IsNot Nothing AndAlso InstrumentNo <> journalItem.InstrumentNo Then
                Return Me.ErrorResult("Journal Lines must all have the same Instrument No")
            ElseIf Narrative IsNot Nothing AndAlso Narrative <> journalItem.Narrative Then
                Return Me.ErrorResult("Journal Lines must all have the same Narrative")
            End If
            InstrumentNo = journalItem.InstrumentNo
            Narrative = journalItem.Narrative
        Next

        ' Duplicates are looked for in posted entries and in both pending current and pending
        ' deferred entries. This means a journal not yet posted still blocks a second copy.
        Dim postedTransactions As PostedNominalAccountEntries =
            PostedNominalAccountEntriesFactory.Factory.CreateNew
        Dim pendingCurrentTransactions As PendingCurrentNominalAccountEntries =
            PendingCurrentNominalAccountEntriesFactory.Factory.CreateNew()
        Dim pendingDeferredTransactions As PendingDeferredNominalAccountEntries =
            PendingDeferredNominalAccountEntriesFactory.Factory.CreateNew

        ' Duplicate detection uses only the narrative, so a new journal needs a narrative unique
        ' across all three sets, whatever its instrument number.
        postedTransactions.Query.Filters.Add(New Filter("Narrative", FilterOperator.Equal, Narrative))
        pendingCurrentTransactions.Query.Filters.Add(New Filter("Narrative", FilterOperator.Equal, Narrative))
        pendingDeferredTransactions.Query.Filters.Add(New Filter("Narrative", FilterOperator.Equal, Narrative))

        If postedTransactions Is Nothing Then
            Return Me.ErrorResult($"{AN_ERROR_OCCURRED_WHILE} getting Posted Transactions")
        ElseIf pendingCurrentTransactions Is Nothing Then
            Return Me.ErrorResult($"{AN_ERROR_OCCURRED_WHILE} getting Pending Current Deferred Transactions")
        ElseIf pendingDeferredTransactions Is Nothing Then
            Return Me.ErrorResult($"{AN_ERROR_OCCURRED_WHILE} getting Pending Deferred Transactions")
        ElseIf postedTransactions.Count > 0 OrElse
            pendingCurrentTransactions.Count > 0 OrElse pendingDeferredTransactions.Count > 0 Then
            Return Me.ErrorResult($"Journal with Narrative '{Narrative}' already exists in Sage")
        End If

        Try
            Dim Journal As NominalManualJournalInstrument = NominalManualJournalInstrumentFactory.Factory.CreateNew()

            Journal.InstrumentItemNarrative = Narrative
            Journal.InstrumentNo = InstrumentNo
            ' All lines share the first item's InstrumentDate. Dates on later items are not used.
            Journal.InstrumentDate = Items(0).InstrumentDate

            For Each lineItem In Items
                Dim journalLine As NominalJournalInstrumentItem =
                Journal.CreateNewInstrumentItem()

                ' A Nothing cost centre or department is passed as an empty string, giving a
                ' specification made of the nominal code alone.
                journalLine.NominalSpecification _
                = NominalSpecificationFactory.Factory.CreateNew(lineItem.NominalCode,
                                                    If(lineItem.CostCentreCode, ""),
                                                    If(lineItem.DepartmentCode, ""))

                journalLine.Narrative = lineItem.Narrative
                journalLine.DebitAmount = lineItem.DebitValue
                journalLine.CreditAmount = lineItem.CreditValue
            Next
            ' Validate runs before Update. An exception from either one, or from building the
            ' lines, returns through ErrorResult.
            Journal.Validate()
            Journal.Update()
        Catch ex As Exception
            Return Me.ErrorResult(ex.Message())
        End Try

        Return True
    End Function

End Class

''' <summary>
''' One nominal journal line, built either from a data row or from an existing posted, pending
''' current or pending deferred Sage entry.
''' </summary>
Public Class Sage200JournalItem
    Inherits BaseSage200Object
    Implements ISaveableToSage
    Public Property PostedDate As Date

Public Property InstrumentNo As String


    Public Property InstrumentDate As Date

    ''' <summary>
    ''' No constructor here sets this value.
    ''' </summary>
    Public Property SecondReferenceNo As String

    Public Property NominalCode As String

    Public Property CostCentreCode As String

    Public Property DepartmentCode As String

    Public Property Narrative As String

    Public Property DebitValue As Decimal

    Public Property CreditValue As Decimal

    ''' <summary>
    ''' Posted entries expose codes through NominalCode. The two pending entry types use
    ''' NominalSpecification instead.
    ''' </summary>
    Public Sub New(entry As PostedNominalAccountEntry)
        MyBase.New()

        PostedDate = entry.PostedDate
        InstrumentNo = entry.InstrumentNo
        InstrumentDate = entry.InstrumentDate
        NominalCode = entry.NominalCode.Reference
        DepartmentCode = entry.NominalCode.DepartmentCode
        CostCentreCode = entry.NominalCode.CostCentreCode
        Narrative = entry.Narrative
        DebitValue = entry.DebitValue
        CreditValue = entry.CreditValue
    End Sub
    Public Sub New(entry As PendingCurrentNominalAccountEntry)
        MyBase.New()

        PostedDate = entry.PostedDate
        InstrumentNo = entry.InstrumentNo
        InstrumentDate = entry.InstrumentDate
        NominalCode = entry.NominalSpecification.Reference
        DepartmentCode = entry.NominalSpecification.Department
        CostCentreCode = entry.NominalSpecification.CostCentre
        Narrative = entry.Narrative
        DebitValue = entry.DebitValue
        CreditValue = entry.CreditValue
    End Sub

    Public Sub New(entry As PendingDeferredNominalAccountEntry)
        MyBase.New()

        PostedDate = entry.PostedDate
        InstrumentNo = entry.InstrumentNo
        InstrumentDate = entry.InstrumentDate
        NominalCode = entry.NominalSpecification.Reference
        DepartmentCode = entry.NominalSpecification.Department
        CostCentreCode = entry.NominalSpecification.CostCentre
        Narrative = entry.Narrative
        DebitValue = entry.DebitValue
        CreditValue = entry.CreditValue
    End Sub

    ''' <summary>
    ''' Fills only the date, codes, narrative and amounts. InstrumentNo and PostedDate stay unset. A
    ''' DBNull string column gives Nothing and a DBNull amount gives 0, but a DBNull date throws
    ''' because DateTime is not nullable.
    ''' </summary>
    Public Sub New(dataRow As DataRow)
        MyBase.New()
        InstrumentDate = dataRow.Field(Of DateTime)(SALESORDERJOURNAL_INSTRUMENTDATE)
        NominalCode = dataRow.Field(Of String)(SALESORDERJOURNAL_NOMINALCODE)
        DepartmentCode = dataRow.Field(Of String)(SALESORDERJOURNAL_DEPARTMENTCODE)
        CostCentreCode = dataRow.Field(Of String)(SALESORDERJOURNAL_COSTCENTRECODE)
        Narrative = dataRow.Field(Of String)(SALESORDERJOURNAL_NARRATIVE)
        DebitValue = dataRow.Field(Of Decimal?)(SALESORDERJOURNAL_DEBITVALUEEXCVAT).GetValueOrDefault()
        CreditValue = dataRow.Field(Of Decimal?)(SALESORDERJOURNAL_CREDITVALUEEXCVAT).GetValueOrDefault()
    End Sub

    ''' <summary>
    ''' Lines are never saved one by one. They reach Sage only through Sage200Journal.Save.
    ''' </summary>
    Public Overridable Overloads Function Save() As Boolean Implements ISaveableToSage.Save
        Return False
    End Function

End Class

''' <summary>
''' One nominal analysis line holding an amount, a nominal specification and an optional customer
''' looked up by reference.
''' </summary>
Public Class Sage200NominalAnalysisItem
    Inherits BaseSage200Object

    ''' <summary>
    ''' Backing cache for the Sage200Customer property.
    ''' </summary>
    Private _sage200Customer As Sage200Customer

    ''' <summary>
    ''' The wrapper is created once and reused while SageCustomer stays set. It is cleared whenever
    ''' SageCustomer is Nothing or Reference is set.
    ''' </summary>
    Public ReadOnly Property Sage200Customer As Sage200Customer
        Get
            If Me.SageCustomer Is Nothing Then
                _sage200Customer = Nothing
            Else
                If _sage200Customer Is Nothing Then _sage200Customer =
                        New Sage200Customer(Me.SageCustomer)
            End If
            Return _sage200Customer
        End Get
    End Property
    Public Property Reference As String
        Get
            Return _Reference
        End Get
        Set(value As String)
            _Reference = value
            ' Setting Reference also looks up the customer with that reference and replaces
            ' SageCustomer and its wrapper.
            SageCustomer = CustomersFactory.Factory.CreateNew()(value)
            _sage200Customer = Nothing
        End Set
    End Property

    Private _Reference As String

    Public Property sage200NominalSpecification As Sage200NominalSpecification

    Public Property Amount As Decimal

    ''' <summary>
    ''' Assigning a different customer here directly does not clear an existing cached wrapper. Only
    ''' setting Reference, or reading the wrapper while this is Nothing, resets it.
    ''' </summary>
    Public Property SageCustomer As Customer

    Public Property Narrative As String

    Public Sub New()
        Me.InitialiseExclusionValues()
    End Sub

    ''' <summary>
    ''' Adds the names of these five properties to the inherited MainExclusionList.
    ''' </summary>
    Protected Sub InitialiseExclusionValues()
        MainExclusionList.Add("sage200NominalSpecification")
        MainExclusionList.Add("Sage200Customer")
        MainExclusionList.Add("Amount")
        MainExclusionList.Add("SageCustomer")
        MainExclusionList.Add("Reference")
    End Sub

    ''' <summary>
    ''' Replaces any existing specification with a new one built from the three codes.
    ''' </summary>
    Public Sub AddSpecification(Reference As String, CostCentre As String, Department As String)
        Me.sage200NominalSpecification = New Sage200NominalSpecification With {
                    .Reference = Reference,
                    .CostCentre = CostCentre,
                    .Department = Department
                }
    End Sub

End Class

''' <summary>
''' A nominal code with its cost centre and department. Only CostCentre and Department are added to
''' the exclusion list; Reference is not.
''' </summary>
Public Class Sage200NominalSpecification
    Inherits BaseSage200Object

    Public Property CostCentre As String

    Public Property Department As String

    Public Property Reference As String
    Public Sub New()
        Me.InitialiseExclusionValues()
    End Sub
    Protected Sub InitialiseExclusionValues()
        MainExclusionList.Add("CostCentre")
        MainExclusionList.Add("Department")
    End Sub
End Class

''' <summary>
''' One tax analysis line holding goods value, tax amount and the Sage tax code.
''' </summary>
Public Class Sage200TaxAnalysisItem
    Inherits BaseSage200Object

    Public Property Goods As Decimal

    Public Property TaxAmount As Decimal

    Public Property SageTaxCode As Sage.Accounting.TaxModule.TaxCode

    ''' <summary>
    ''' The setter fetches the matching Sage TaxCode first and stores the number only afterwards. If
    ''' the fetch throws, the previous number is kept.
    ''' </summary>
    Public Property sage200TaxCode As Short
        Get
            Return Me._sage200TaxCode
        End Get
        Set(value As Short)
            SageTaxCode = Sage.Accounting.TaxModule.TaxCodeFactory.Factory.FetchTaxCodeWithCode(value)
            Me._sage200TaxCode = value
        End Set
    End Property
    Private _sage200TaxCode As Short
    ''' <summary>
    ''' Unlike the DataRow constructor, this one adds no names to MainExclusionList.
    ''' </summary>
    Public Sub New()
    End Sub


    Public Sub New(row As DataRow)
        Me.InitialiseExclusionValues()
    End Sub

    Protected Sub InitialiseExclusionValues()
        MainExclusionList.Add("Goods")
        MainExclusionList.Add("SageTaxCode")
        MainExclusionList.Add("sage200TaxCode")
        MainExclusionList.Add("TaxAmount")
    End Sub


End Class

End Namespace
