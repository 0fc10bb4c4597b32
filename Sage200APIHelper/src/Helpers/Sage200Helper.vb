Namespace Helpers

''' <summary>
''' Holds the connection to Sage and reads customers and ledger entries from the active company.
''' </summary>
Public Class Sage200Helper

    Private ReadOnly _application As New Sage.Accounting.Application
    Private _companyName As String

    ''' <summary>
    ''' Why the last Connect failed.
    ''' </summary>
    Public Shared Property LastErrorMessage As String

    ''' <summary>
    ''' Loads the Sage assemblies from the install folder that the registry names. With no such key
    ''' the assemblies beside the program serve.
    ''' </summary>
    Public Shared Sub FindAssemblies()
        Using key = Registry.LocalMachine.OpenSubKey(REG_PATH)
            Dim installFolder = CStr(key?.GetValue(REGKEY_VALUE))
            If String.IsNullOrEmpty(installFolder) Then Return
            Assembly.LoadFrom(IO.Path.Combine(installFolder, DEFAULT_ASSEMBLY)).GetType(ASSEMBLY_RESOLVER).GetMethod(RESOLVER_METHOD).Invoke(Nothing, Nothing)
        End Using
    End Sub

    ''' <summary>
    ''' Remembers the name and, while connected, makes its company the active one. A name with no
    ''' company changes nothing.
    ''' </summary>
    Public Sub SetCompany(companyName As String)
        _companyName = companyName
        Dim company = FindCompany()
        If company IsNot Nothing Then _application.ActiveCompany = company
    End Sub

    Public Function Connect() As ConnectStatus
        If Not _application.Connected Then
            Try
                _application.Connect()
            Catch ex As Exception
                LastErrorMessage = ex.Message
                Return ConnectStatus.CONNECT_FAIL
            End Try
        End If

        Dim company = FindCompany()
        If company Is Nothing Then Return ConnectStatus.COMPANY_NAME_INVALID
        _application.ActiveCompany = company
        Return ConnectStatus.OK
    End Function

    ''' <summary>
    ''' True when it closed an open connection, False when there was none.
    ''' </summary>
    Public Function Disconnect() As Boolean
        If Not _application.Connected Then Return False
        _application.Disconnect()
        Return True
    End Function

    Private Function FindCompany() As Sage.Accounting.Company
        If Not _application.Connected Then Return Nothing
        Return _application.Companies.FirstOrDefault(Function(company) company.Name = _companyName)
    End Function

    Public Shared Function ConvertRow(Of T As {BaseSage200Object, New})(row As DataRow, exclusionList As List(Of String)) As T
        Dim item As New T
        item.PopulateFromDataRow(row, exclusionList)
        Return item
    End Function

    Public Shared Function GetSage200Customer(reference As String) As Sage200Customer
        Dim customer = CustomersFactory.Factory.CreateNew()(reference)
        If customer Is Nothing Then Return Nothing
        Return New Sage200Customer(customer)
    End Function

    ''' <summary>
    ''' The posted sales entries of the type (SALES_INVOICE or CREDIT_NOTE) dated within the range;
    ''' a date left Nothing sets no bound.
    ''' </summary>
    Public Function GetSalesAccountEntriesList(entryType As Integer, fromDate As Date?, toDate As Date?) As List(Of BaseSage200SalesObject)
        Dim entries = PostedSalesAccountEntriesFactory.Factory.CreateNew()
        entries.Query.Filters.Add(New Filter("EntryType", FilterOperator.Equal, entryType))

        Dim result As New List(Of BaseSage200SalesObject)
        For Each entry In entries.Where(Function(e) IsWithin(e.InstrumentDate, fromDate, toDate))
            If entryType = CREDIT_NOTE Then result.Add(New Sage200CreditNote(entry)) Else result.Add(New Sage200SalesInvoice(entry))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The posted, pending current and pending deferred nominal entries dated within the range.
    ''' </summary>
    Public Function GetJournalList(fromDate As Date?, toDate As Date?) As List(Of Sage200JournalItem)
        Dim result As New List(Of Sage200JournalItem)
        result.AddRange(PostedNominalAccountEntriesFactory.Factory.CreateNew().Where(Function(e) IsWithin(e.InstrumentDate, fromDate, toDate)).Select(Function(e) New Sage200JournalItem(e)))
        result.AddRange(PendingCurrentNominalAccountEntriesFactory.Factory.CreateNew().Where(Function(e) IsWithin(e.InstrumentDate, fromDate, toDate)).Select(Function(e) New Sage200JournalItem(e)))
        result.AddRange(PendingDeferredNominalAccountEntriesFactory.Factory.CreateNew().Where(Function(e) IsWithin(e.InstrumentDate, fromDate, toDate)).Select(Function(e) New Sage200JournalItem(e)))
        Return result
    End Function

    Private Shared Function IsWithin(instrumentDate As Date, fromDate As Date?, toDate As Date?) As Boolean
        Return (Not fromDate.HasValue OrElse instrumentDate >= fromDate.Value) AndAlso (Not toDate.HasValue OrElse instrumentDate <= toDate.Value)
    End Function

End Class
End Namespace
