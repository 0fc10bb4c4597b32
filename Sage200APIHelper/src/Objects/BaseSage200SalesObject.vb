Imports Sage200APIHelper.Objects
Imports Sage.Accounting.Common
Imports Sage.Accounting.Financials
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.TradeLedger

Namespace Objects
''' <summary>
''' Base for sales ledger documents. It holds the customer, dates, values and pending analysis
''' lines, then copies them onto a new Sage instrument when a subclass saves.
''' </summary>
Public Class BaseSage200SalesObject
    Inherits BaseSage200Object
    Implements Interfaces.ISaveableToSage


    ''' <summary>
    ''' Wraps SageCustomer on first read and reuses that wrapper until Reference is set. It returns
    ''' Nothing and clears the cache while SageCustomer is Nothing.
    ''' </summary>
    Public ReadOnly Property Sage200Customer As Sage200Customer
        Get
            If SageCustomer Is Nothing Then
                _sage200Customer = Nothing
            Else
                If _sage200Customer Is Nothing Then
                    _sage200Customer = New Sage200Customer(SageCustomer)
                End If
            End If
            Return _sage200Customer
        End Get
    End Property

    Private _sage200Customer As Sage200Customer

    Public Property Reference As String
        Get
            Return _Reference

        End Get
        Set(value As String)
            _Reference = value
            ' Setting the reference also looks up the customer with that reference and replaces
            ' SageCustomer and its wrapper.
            SageCustomer = CustomersFactory.Factory.CreateNew()(value)
            _sage200Customer = Nothing
        End Set
    End Property

    Private _Reference As String

    Public Property PostedDate As Date

    Public Property InstrumentNo As String

    Public Property InstrumentDate As Date

    Public Property NetValue As Decimal


    Public Property TaxValue As Decimal
    Public Property EntryType As Long
    Public Property SecondReferenceNo As String
   
 
    Public Property SageCustomer As Customer

 
    Public Property NominalAnalysisItems As NominalAnalysisItems

 
    Public Property TaxAnalysisItems As TaxAnalysisItems

 
    Public Property sage200NominalAnalysisItems As List(Of Sage200NominalAnalysisItem)
    Public Property sage200TaxAnalysisItems As List(Of Sage200TaxAnalysisItem)
 
    Public Sub New()
        InitialiseExclusionValues()
    End Sub

    Public Sub New(ByVal sourceRow As DataRow)
        InitialiseExclusionValues()
        If sourceRow IsNot Nothing Then
            PopulateFromDataRow(sourceRow)
        End If
    End Sub

    Public Sub New(Optional ByVal sageInvoice As PostedSalesAccountEntry = Nothing)
        InitialiseExclusionValues()
        If sageInvoice IsNot Nothing Then
            Me.PopulateFromSage(sageInvoice)
        End If
    End Sub

#Region "Overrides"

    Protected Sub InitialiseExclusionValues()
        MainExclusionList.Add("Sage200Customer") 'ensure that this value does NOT get populated to a datarow object
        MainExclusionList.Add("NominalAnalysisItems") 'ensure that this value does NOT get populated to a datarow object
        MainExclusionList.Add("sage200NominalAnalysisItems") 'ensure that this value does NOT get populated to a datarow object
        MainExclusionList.Add("SageCustomer") 'ensure that this value does NOT get populated to a datarow object
        MainExclusionList.Add("PostedDate") 'ensure that this value does NOT get populated to a datarow object
        MainExclusionList.Add("TaxAnalysisItems") 'ensure that this value does NOT get populated to a datarow object 
        MainExclusionList.Add("sage200TaxAnalysisItems") 'ensure that this value does NOT get populated to a datarow object
        IDField = "URN"
        FromSageExclusionList.Add("Reference") 'ensure that this value does NOT give us a "readonly" error when updating Sage
        FromSageExclusionList.Add("NetValue") 'ensure that this value does NOT give us a "readonly" error when updating Sage
        FromSageExclusionList.Add("TaxValue") 'ensure that this value does NOT give us a "readonly" error when updating Sage
    End Sub

#End Region

    Public Sub AddNominalAnalysisItem(ByVal Reference As String, ByVal Amount As Decimal, ByVal CostCentre As String, ByVal Department As String, ByVal Narrative As String)
        If sage200NominalAnalysisItems Is Nothing Then
            sage200NominalAnalysisItems = New List(Of Sage200NominalAnalysisItem)
        End If
        ' The specification is attached to the item just added, which is the last in the list.
        sage200NominalAnalysisItems.Add(New Sage200NominalAnalysisItem() With {.Amount = Amount, .Narrative = Narrative})
        sage200NominalAnalysisItems(sage200NominalAnalysisItems.Count - 1).AddSpecification(Reference, CostCentre, Department)
    End Sub

    Public Sub AddTaxAnalysisItem(ByVal Goods As Decimal, ByVal TaxCode As Short, ByVal TaxAmount As Decimal)
        If sage200TaxAnalysisItems Is Nothing Then
            sage200TaxAnalysisItems = New List(Of Sage200TaxAnalysisItem)
        End If
        sage200TaxAnalysisItems.Add(New Sage200TaxAnalysisItem() With {.Goods = Goods, .sage200TaxCode = TaxCode, .TaxAmount = TaxAmount})
    End Sub

    ''' <summary>
    ''' Only the first item's tax code is checked before copying. A code that does not resolve sets
    ''' LastErrorMessage and returns False before any Sage line is touched.
    ''' </summary>
    Protected Function ProcessTaxAnalysisItems(ByVal taxItems As TaxAnalysisItems) As Boolean
        Dim Index As Integer = 0
        If Me.sage200TaxAnalysisItems IsNot Nothing Then
            If sage200TaxAnalysisItems(Index).SageTaxCode Is Nothing Then
                Me.LastErrorMessage = "Tax code '" & sage200TaxAnalysisItems(Index).sage200TaxCode.ToString & "' is not valid"
                Return False
            End If
            ' The instrument's own collection is kept here, so the lines written below belong to
            ' the instrument being saved.
            Me.TaxAnalysisItems = taxItems
            Dim SageTaxAnalysis As TaxAnalysisItem
            For Index = 0 To sage200TaxAnalysisItems.Count - 1
                ' The new instrument already holds one tax line, which is filled first; later
                ' items are appended. For example, three items fill First and then add two more.
                If Index = 0 Then
                    SageTaxAnalysis = Me.TaxAnalysisItems.First
                Else
                    SageTaxAnalysis = Me.TaxAnalysisItems.AddNew()
                End If
                SageTaxAnalysis.TaxCode = sage200TaxAnalysisItems(Index).SageTaxCode
                SageTaxAnalysis.Goods = sage200TaxAnalysisItems(Index).Goods
                SageTaxAnalysis.TaxAmount = sage200TaxAnalysisItems(Index).TaxAmount
            Next
        End If
        Return True
    End Function

    Protected Function ProcessNominalAnalysisItems(ByVal nominalItems As NominalAnalysisItems) As Boolean
        If Me.sage200NominalAnalysisItems IsNot Nothing Then
            Me.NominalAnalysisItems = nominalItems
            For Index = 0 To Me.sage200NominalAnalysisItems.Count - 1
                Dim SageSpecification As NominalSpecification = NominalSpecificationFactory.Factory.CreateNew(
                                            Me.sage200NominalAnalysisItems(Index).sage200NominalSpecification.Reference,
                                            Me.sage200NominalAnalysisItems(Index).sage200NominalSpecification.CostCentre,
                                            Me.sage200NominalAnalysisItems(Index).sage200NominalSpecification.Department)

                Dim SageNominalAnalysis As NominalAnalysisItem
                ' As with tax lines, the instrument's existing first nominal line is reused, and
                ' later items are appended with AddNew.
                If Index = 0 Then
                    SageNominalAnalysis = Me.NominalAnalysisItems.First
                Else
                    SageNominalAnalysis = Me.NominalAnalysisItems.AddNew()
                End If

                SageNominalAnalysis.Narrative = Me.sage200NominalAnalysisItems(Index).Narrative
                SageNominalAnalysis.Amount = Me.sage200NominalAnalysisItems(Index).Amount
                Try
                    ' Sage validates the account when the specification is assigned, so a missing
                    ' account surfaces here rather than when the factory builds it.
                    SageNominalAnalysis.NominalSpecification = SageSpecification
                Catch ex As Exception
                    ' This exact message text names the account in the error result. Any other
                    ' exception from the assignment is returned with its own message.
                    If ex.Message = NOMINAL_ACCOUNT_MISSING_EXCEPTION Then
                        Me.LastErrorMessage = "Nominal account not found for " & Me.sage200NominalAnalysisItems(Index).sage200NominalSpecification.Reference & ", " & Me.sage200NominalAnalysisItems(Index).sage200NominalSpecification.CostCentre & ", " & Me.sage200NominalAnalysisItems(Index).sage200NominalSpecification.Department
                        Return False
                    End If
                    Return Me.ErrorResult(ex.Message)
                End Try
            Next
        End If
        Return True
    End Function

    ''' <summary>
    ''' Base version saves nothing and reports failure; subclasses override it.
    ''' </summary>
    Public Overridable Function Save() As Boolean Implements Interfaces.ISaveableToSage.Save
        Return False
    End Function
End Class
End Namespace
