<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The tables that a client sends, built as the service builds them from its XML.
''' </summary>
Friend Module Tables

    ''' <summary>
    ''' The company that every test opens a connection to.
    ''' </summary>
    Public Const CompanyName As String = "Contoso Ltd"

    ''' <summary>
    ''' Opens a fresh API instance and returns its key; the tests then use that key on other API
    ''' instances.
    ''' </summary>
    Public Function OpenKey() As String
        Return New API().OpenConnection(CompanyName).Key
    End Function

    ''' <summary>
    ''' Column names come from the comma-separated list and each column's type from the matching
    ''' value of the first row, so at least one row is needed.
    ''' </summary>
    Public Function Table(columns As String, ParamArray rows As Object()()) As DataTable
        Dim result As New DataTable("Rows")
        Dim names = columns.Split(","c)
        For index = 0 To names.Length - 1
            result.Columns.Add(names(index), rows(0)(index).GetType())
        Next
        For Each row In rows
            result.Rows.Add(row)
        Next
        Return result
    End Function

    ''' <summary>
    ''' A single customer row with fixed address and telephone values, where the name and first
    ''' address line can be varied to cause an Update; CLIENTID is an Integer column and ONHOLD a
    ''' Boolean one.
    ''' </summary>
    Public Function CustomerRow(reference As String, Optional name As String = "Acme Ltd", Optional addressLine1 As String = "1 High Street") As DataRow
        Return Table("REFERENCE,NAME,MAINTELEPHONESUBSCRIBERNUMBER,ADDRESSLINE1,ADDRESSLINE2,ADDRESSLINE3,ADDRESSLINE4,CITY,COUNTY,COUNTRY,POSTCODE,CLIENTID,ONHOLD",
                     {reference, name, "555 0100", addressLine1, "Floor 2", "Unit 3", "Park", "Leeds", "West Yorkshire", "GB", "LS1 1AA", 7, False}).Rows(0)
    End Function

    Public Function Contacts(ParamArray contactRows As Object()()) As DataTable
        Return Table("CONTACTFIRSTNAME,CONTACTLASTNAME,SALUTATION,CONTACTTELEPHONECOUNTRYCODE,CONTACTTELEPHONEAREACODE,CONTACTTELEPHONESUBSCRIBERNUMBER,CONTACTEMAIL", contactRows)
    End Function
    ''' <summary>
    ''' The second reference is "PO-" followed by the instrument number, and net 150 and tax 25 are
    ''' fixed.
    ''' </summary>
    Public Function InvoiceRow(entryType As Integer, reference As String, instrumentNo As String, instrumentDate As Date) As DataRow
        Return Table("ENTRYTYPE,REFERENCE,INSTRUMENTNO,SECONDREFERENCENO,INSTRUMENTDATE,NETVALUE,TAXVALUE",
                     {entryType, reference, instrumentNo, "PO-" & instrumentNo, instrumentDate, 150D, 25D}).Rows(0)
    End Function

    ''' <summary>
    ''' Two tax lines: goods 100 with tax 20 under the given code, and goods 50 with tax 5 under
    ''' code 2.
    ''' </summary>
    Public Function TaxLines(Optional taxCode As Integer = 1) As DataTable
        Return Table("GOODS,TAXAMOUNT,TAXCODE", {100D, 20D, taxCode}, {50D, 5D, 2})
    End Function

    ''' <summary>
    ''' Two nominal lines of 100 and 50, where only the first takes the given code and it has an
    ''' empty cost centre and department.
    ''' </summary>
    Public Function NominalLines(Optional nominalCode As String = "4000") As DataTable
        Return Table("NOMINALCODE,COSTCENTRE,DEPARTMENT,NARRATIVE,AMOUNT", {nominalCode, "", "", "Goods", 100D}, {"4000", "LON", "SAL", "Services", 50D})
    End Function

    ''' <summary>
    ''' Journal lines of one date; each line gives its narrative, nominal code, department, cost
    ''' centre, debit and credit.
    ''' </summary>
    Public Function JournalLines(instrumentDate As Date, ParamArray lines As Object()()) As DataTable
        ' Puts the shared date in front of each line, so the six values narrative, code,
        ' department, cost centre, debit and credit become a row of seven.
        Return Table("INSTRUMENTDATE,NARRATIVE,NOMINALCODE,DEPARTMENTCODE,COSTCENTRECODE,DEBITVALUEEXCVAT,CREDITVALUEEXCVAT",
                     lines.Select(Function(line) New Object() {instrumentDate}.Concat(line).ToArray()).ToArray())
    End Function

End Module
