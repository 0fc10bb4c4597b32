''' <summary>
''' Holds the text constants API uses as DataRow column names and messages, and defines the contact
''' structure and the status values carried in SageAPIResult. API reads rows by these names, so
''' renaming a column means changing its constant here.
''' </summary>
Public Module Constants

    Public Const API_ADDRESS As String = "net.tcp://localhost:5000/Sage200API"
    ''' <summary>
    ''' Every key check in API returns this message when the key is Nothing or does not match.
    ''' </summary>
    Public Const INVALID_SECURITY_KEY As String = "Invalid security key"
    ''' <summary>
    ''' A sentence start that callers finish with a verb phrase, as in "An error occurred while
    ''' logging in to Sage:".
    ''' </summary>
    Public Const AN_ERROR_OCCURRED_WHILE As String = "An error occurred while"
    ''' <summary>
    ''' The column is read as an Integer and compared with SALES_INVOICE (4) and CREDIT_NOTE (5).
    ''' </summary>
    Public Const ENTRYTYPE As String = "ENTRYTYPE"

    ''' <summary>
    ''' ValidateCustomer reads all seven contact columns as strings for each contact row.
    ''' </summary>
    Public Const CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTFIRSTNAME As String = "CONTACTFIRSTNAME"
    Public Const CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTLASTNAME As String = "CONTACTLASTNAME"
    Public Const CUSTOMER_CONTACT_FIELD_ACCOUNT_SALUTATION As String = "SALUTATION"
    Public Const CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTTELEPHONECOUNTRYCODE As String = "CONTACTTELEPHONECOUNTRYCODE"
    Public Const CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTTELEPHONEAREACODE As String = "CONTACTTELEPHONEAREACODE"
    Public Const CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTTELEPHONESUBSCRIBERNUMBER As String = "CONTACTTELEPHONESUBSCRIBERNUMBER"
    Public Const CUSTOMER_CONTACT_FIELD_ACCOUNT_CONTACTEMAIL As String = "CONTACTEMAIL"

    ''' <summary>
    ''' GOODS and TAXAMOUNT are read as Decimal; TAXCODE is read as an Integer and then narrowed to
    ''' Short.
    ''' </summary>
    Public Const CLIENTINVOICE_EXPORTTAX_GOODS As String = "GOODS"
    Public Const CLIENTINVOICE_EXPORTTAX_TAXCODE As String = "TAXCODE"
    Public Const CLIENTINVOICE_EXPORTTAX_TAXAMOUNT As String = "TAXAMOUNT"

    Public Const CLIENTINVOICE_NOMINAL_NOMINALCODE As String = "NOMINALCODE"
    Public Const CLIENTINVOICE_NOMINAL_COSTCENTRE As String = "COSTCENTRE"
    Public Const CLIENTINVOICE_NOMINAL_DEPARTMENT As String = "DEPARTMENT"
    Public Const CLIENTINVOICE_NOMINAL_AMOUNT As String = "AMOUNT"
    Public Const CLIENTINVOICE_NOMINAL_NARRATIVE As String = "NARRATIVE"

    ''' <summary>
    ''' NOMINALCODE and NARRATIVE have the same text as the nominal-analysis names above, so one
    ''' table can serve both sets of names.
    ''' </summary>
    Public Const SALESORDERJOURNAL_INSTRUMENTDATE As String = "INSTRUMENTDATE"
    Public Const SALESORDERJOURNAL_NOMINALCODE As String = "NOMINALCODE"
    Public Const SALESORDERJOURNAL_DEPARTMENTCODE As String = "DEPARTMENTCODE"
    Public Const SALESORDERJOURNAL_COSTCENTRECODE As String = "COSTCENTRECODE"
    Public Const SALESORDERJOURNAL_NARRATIVE As String = "NARRATIVE"
    Public Const SALESORDERJOURNAL_DEBITVALUEEXCVAT As String = "DEBITVALUEEXCVAT"
    Public Const SALESORDERJOURNAL_CREDITVALUEEXCVAT As String = "CREDITVALUEEXCVAT"

    ''' <summary>
    ''' Its seven string fields match the seven contact columns above.
    ''' </summary>
    Public Structure CustomerContact
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Salutation As String
        Public Property CountryCode As String
        Public Property AreaCode As String
        Public Property Number As String
        Public Property Email As String
    End Structure

    ''' <summary>
    ''' Numbering starts at 1, so 0 is never a valid status.
    ''' </summary>
    Public Enum SageStatus
        Identical = 1
        Insert = 2
        Update = 3
    End Enum

End Module
