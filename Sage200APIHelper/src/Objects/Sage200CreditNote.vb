' Creates sales credit notes in Sage 200 from the values held by the base sales object. Save first
' rejects an InstrumentNo that a filtered query of posted sales account entries already returns.
' It then builds a credit note instrument, copies the header values, and fills nominal and then
' tax analysis through the base class helpers before calling Update. Failures return False, with
' the message passed to ErrorResult or set in LastErrorMessage.
Imports Sage.Accounting.Common
Imports Sage.Accounting.SalesLedger
Imports Sage.Accounting.TradeLedger

Namespace Objects
Public Class Sage200CreditNote
    Inherits BaseSage200SalesObject
    Implements IEquatable(Of Sage200CreditNote)

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal sourceRow As DataRow)
        MyBase.New(sourceRow)
    End Sub

    Public Sub New(Optional ByVal sageCreditNote As PostedSalesAccountEntry = Nothing)
        MyBase.New(sageCreditNote)
    End Sub


    ''' <summary>
    ''' Two credit notes are equal when the argument's runtime type is exactly Sage200CreditNote and
    ''' both have the same InstrumentNo. Other fields are ignored, and an argument of a derived type
    ''' never matches.
    ''' </summary>
    Public Overloads Function Equals(ByVal sage200CreditNote As Sage200CreditNote) As Boolean Implements IEquatable(Of Sage200CreditNote).Equals
        If sage200CreditNote Is Nothing Then Return False
        If (sage200CreditNote.GetType() Is GetType(Sage200CreditNote)) Then
            If (sage200CreditNote.InstrumentNo = Me.InstrumentNo) Then
                Return True
            End If
        End If
        Return False
    End Function
    Public Overloads Overrides Function Save() As Boolean
        Dim sageCreditNoteList As PostedSalesAccountEntries =
            PostedSalesAccountEntriesFactory.Factory.CreateNew()
        ' The filter narrows the query to entries with this note's InstrumentNo, so any returned
        ' entry counts as a duplicate and nothing is created.
        sageCreditNoteList.Query.Filters.Add(New Sage.ObjectStore.Filter("InstrumentNo", Sage.Common.Data.FilterOperator.Equal, Me.InstrumentNo))
        If sageCreditNoteList IsNot Nothing AndAlso sageCreditNoteList.Count <> 0 Then
            Return ErrorResult("Credit Note '" & Me.InstrumentNo & "' already exists in Sage")
        End If
        Dim sageCreditNote As SalesCreditNoteInstrument =
            DirectCast(SalesModuleFactory.Factory.Fetch().CreateInstrument(
            Sage.Accounting.CreateInstrumentTypeEnum.CreateSalesCreditNoteInstrument), SalesCreditNoteInstrument)
        ' the second step is to add the NEW credit note
        Try
            ' The customer is fetched again by SageCustomer.Reference. If SageCustomer is Nothing,
            ' the resulting exception is caught below and returned as the error.
            sageCreditNote.Customer =
                CustomersFactory.Factory.CreateNew()(Me.SageCustomer.Reference)
            sageCreditNote.NetValue = Me.NetValue
            sageCreditNote.TaxValue = Me.TaxValue
            sageCreditNote.PostedDate = Me.PostedDate
            sageCreditNote.SecondReferenceNo = Me.SecondReferenceNo
            sageCreditNote.InstrumentDate = Me.InstrumentDate
            sageCreditNote.InstrumentNo = Me.InstrumentNo
        Catch ex As Exception
            Return ErrorResult(ex.Message)
        End Try
        ' Nominal analysis runs before tax analysis. If either returns False, Save stops before
        ' Update is called.
        If Not ProcessNominalAnalysisItems(sageCreditNote.NominalAnalysisItems) Then Return False
        If Not ProcessTaxAnalysisItems(sageCreditNote.TaxAnalysisItems) Then Return False
        Try
            ' Any exception thrown by Update becomes the error result instead of propagating.
            sageCreditNote.Update()
            Return True
        Catch ex As Exception
            Return ErrorResult(ex.Message)

        End Try
    End Function
End Class
End Namespace
