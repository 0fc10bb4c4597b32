' Maps Sage 200 sales-ledger customers to plain objects and back. A customer, with its main
' address and contact list, can be filled from a DataRow plus a contacts DataTable or from a Sage
' Customer, compared field by field with another copy, and saved into Sage. Comparison walks
' public properties by reflection and skips any name held in the object's MainExclusionList, then
' checks the address and the contacts. Contacts are paired by first and last name. Save finds the
' Sage customer by the property named in IDField, or creates a new one, then copies the fields,
' address and contacts, and calls Update last.
Imports System.Data
Imports Sage.Accounting.Common
Imports Sage.Accounting.SalesLedger

Namespace Objects
''' <summary>
''' Reference is the key: Equals, the Save lookup and IDField all use it. ClientID, OnHold, the
''' address and the contacts are listed as exclusions, so the reflected comparison skips them and
''' Save passes them to PopulateSageObject as exclusions.
''' </summary>
Public Class Sage200Customer : Inherits BaseSage200Object : Implements IComparable(Of Sage200Customer), IEquatable(Of Sage200Customer), Interfaces.ISaveableToSage

    Public Property ClientID As Integer
    Public Property Reference As String
    Public Property Name As String
    Public Property OnHold As Boolean
    Public Property MainTelephoneSubscriberNumber As String
    Public Property Sage200CustomerMainAddress As Sage200CustomerAddress

    ''' <summary>
    ''' Stays Nothing until AddCustomerContact first runs, so a customer built with no contacts has
    ''' no list at all.
    ''' </summary>
    Public Property sage200CustomerContacts As List(Of Sage200CustomerContact)

    Public Sub New()
        InitialiseExclusionValues()
    End Sub

    ''' <summary>
    ''' The address is built from customerRow even when that row is Nothing. Contacts are added only
    ''' when the table has at least one row, otherwise the list stays Nothing.
    ''' </summary>
    Public Sub New(customerRow As DataRow, contacts As DataTable)
        InitialiseExclusionValues()
        If customerRow IsNot Nothing Then
            PopulateFromDataRow(customerRow)
        End If
        If contacts IsNot Nothing AndAlso contacts.Rows IsNot Nothing AndAlso contacts.Rows.Count > 0 Then

            PopulateContacts(contacts)
        End If
        Sage200CustomerMainAddress = New Sage200CustomerAddress(customerRow)
    End Sub

    ''' <summary>
    ''' A Nothing customer leaves every property unset, including the address, which Save then
    ''' rejects through its address error.
    ''' </summary>
    Public Sub New(sageCustomer As Customer)
        InitialiseExclusionValues()
        If sageCustomer IsNot Nothing Then
            PopulateFromSage(sageCustomer)
            PopulateContacts(sageCustomer)
            Sage200CustomerMainAddress = New Sage200CustomerAddress(sageCustomer)
        End If
    End Sub

    ''' <summary>
    ''' Every constructor runs this before anything else, so comparison and Save always see the same
    ''' key and exclusions. IDField names the property that Save reads as the lookup key.
    ''' </summary>
    Private Sub InitialiseExclusionValues()
        IDField = "Reference"
        MainExclusionList.Add("ClientID")
        MainExclusionList.Add("Sage200CustomerMainAddress")
        MainExclusionList.Add("sage200CustomerContacts")
        MainExclusionList.Add("OnHold")
    End Sub

    Private Sub PopulateContacts(sageCustomer As Customer)
        If sageCustomer IsNot Nothing Then
            Dim contacts As CustomerContacts = sageCustomer.Contacts
            For Each con As Sage.Accounting.SalesLedger.CustomerContact In contacts

                ' The salutation is kept as its code so that Save can turn it back into a Sage
                ' salutation with FetchWithSalutationCode.
                AddCustomerContact(con.FirstName, con.LastName, con.Salutation.Code, con.DefaultTelephone.ValueCountryCode, con.DefaultTelephone.ValueAreaCode, con.DefaultTelephone.ValueSubscriberNumber, con.DefaultEmail.Value)
            Next
        End If
    End Sub

    Private Sub PopulateContacts(contacts As DataTable)
        For Each contact As DataRow In contacts.Rows
            ' The table must have these column names. Field(Of String) gives Nothing for DBNull,
            ' which later compares equal to an empty string.
            AddCustomerContact(contact.Field(Of String)("ContactFirstName"), contact.Field(Of String)("ContactLastName"), contact.Field(Of String)("Salutation"), contact.Field(Of String)("ContactTelephoneCountryCode"), contact.Field(Of String)("ContactTelephoneAreaCode"), contact.Field(Of String)("ContactTelephoneSubscriberNumber"), contact.Field(Of String)("ContactEmail"))
        Next
    End Sub

    ''' <summary>
    ''' Nothing checks for duplicates. Two calls with the same names add two entries, and later
    ''' steps pair contacts by those names.
    ''' </summary>
    Public Sub AddCustomerContact(FirstName As String, LastName As String, Salutation As String, Optional CountryCode As String = Nothing, Optional AreaCode As String = Nothing, Optional Number As String = Nothing, Optional Email As String = Nothing)
        If sage200CustomerContacts Is Nothing Then
            sage200CustomerContacts = New List(Of Sage200CustomerContact)
        End If
        sage200CustomerContacts.Add(New Sage200CustomerContact With {.FirstName = FirstName,
                                                                     .LastName = LastName,
                                                                     .Salutation = Salutation,
                                                                     .DefaultTelephoneCountryCode = CountryCode,
                                                                     .DefaultTelephoneAreaCode = AreaCode,
                                                                     .DefaultTelephoneSubscriberNumber = Number,
                                                                     .DefaultEmail = Email})
    End Sub

    Public Sub SetCustomerMainAddress(dataRow As DataRow)
        Sage200CustomerMainAddress = New Sage200CustomerAddress(dataRow)
    End Sub

    ''' <summary>
    ''' Returns True only when the integer form returns 1, which means every checked field matched.
    ''' It is an equality test, not an ordering.
    ''' </summary>
    Public Function CompareTo(other As Sage200Customer) As Boolean
        Return CompareToAsInteger(other) = 1
    End Function

    ''' <summary>
    ''' Returns 1 for a match and 0 for any difference, and never a negative value. Any exception,
    ''' including a Nothing other, ends in the Catch and yields 0.
    ''' </summary>
    Private Overloads Function CompareToAsInteger(other As Sage200Customer) As Integer Implements IComparable(Of Sage200Customer).CompareTo
        Try
            Dim thisMatch = 1
            Dim contactMatch As Boolean = False
            Dim props = Me.GetType().GetProperties()
            ' After the exclusions, this checks Reference, Name, MainTelephoneSubscriberNumber and
            ' any readable inherited public property. The loop logs the property name with the
            ' other object's value and stops at the first difference.
            For Each p In props
                'Ignoring specific known columns
                If p.CanRead AndAlso ((MainExclusionList Is Nothing OrElse MainExclusionList.Count = 0) OrElse (MainExclusionList IsNot Nothing AndAlso Not MainExclusionList.Contains(p.Name))) Then
                    ' Values are compared as strings, and a property that is Nothing reads as an
                    ' empty string.
                    If Not Convert.ToString(p.GetValue(other)) = Convert.ToString(p.GetValue(Me)) Then
                        Helpers.Sage200DebugHelper.Add("Customer :" & p.Name & " - '" & Convert.ToString(p.GetValue(other)) & "'")
                        thisMatch = 0
                        Exit For
                    End If
                End If
            Next

            If thisMatch = 1 Then
                ' Address fields are filtered with the address object's own exclusion list, not
                ' the customer's list.
                If other.Sage200CustomerMainAddress IsNot Nothing AndAlso Sage200CustomerMainAddress IsNot Nothing Then
                    props = Sage200CustomerMainAddress.GetType().GetProperties()
                    For Each p In props
                        'Ignoring specific known columns
                        If p.CanRead AndAlso ((MainExclusionList Is Nothing OrElse Sage200CustomerMainAddress.MainExclusionList.Count = 0) OrElse (Sage200CustomerMainAddress.MainExclusionList IsNot Nothing AndAlso Not Sage200CustomerMainAddress.MainExclusionList.Contains(p.Name))) Then
                            If Not Convert.ToString(p.GetValue(other.Sage200CustomerMainAddress)) = Convert.ToString(p.GetValue(Sage200CustomerMainAddress)) Then
                                Helpers.Sage200DebugHelper.Add("Address :" & p.Name & " - '" & Convert.ToString(p.GetValue(other.Sage200CustomerMainAddress)) & "'")
                                thisMatch = 0
                                Exit For
                            End If
                        End If
                    Next
                Else
                    ' If exactly one side has an address, the customers do not match. If both are
                    ' Nothing, the result stays a match.
                    If Not other.Sage200CustomerMainAddress Is Nothing OrElse Not Sage200CustomerMainAddress Is Nothing Then

                        thisMatch = 0
                    End If
                End If
            End If
            If thisMatch = 1 Then

                ' Only the other customer's contacts are looked up here. For example, if other has
                ' Ann Lee and Bob Ray but this has only Ann Lee, Bob finds no partner and the
                ' result is 0. The reverse case gives 1. If other has contacts but this list is
                ' Nothing, the inner loop throws and the Catch returns 0.
                If other.sage200CustomerContacts IsNot Nothing Then
                    For Each cont In other.sage200CustomerContacts
                        contactMatch = False
                        For Each thisCont In sage200CustomerContacts
                            If thisCont.Equals(cont) Then
                                contactMatch = True
                                ' A contact whose names match but whose details differ sets 0, and
                                ' the loops still run to the end.
                                If Not thisCont.CompareTo(cont) Then
                                    thisMatch = 0
                                End If
                            End If
                        Next
                        If Not contactMatch Then
                            Helpers.Sage200DebugHelper.Add("Contact Equality : '" & cont.FirstName & "', '" & cont.LastName & "', ")
                            thisMatch = 0
                        End If
                    Next
                End If
            End If
            Return thisMatch
        Catch ex As Exception
            Return 0
        End Try
    End Function


    ''' <summary>
    ''' The runtime type must be exactly Sage200Customer, so a subclass instance gives False. VB
    ''' string equality treats a Nothing Reference as equal to "".
    ''' </summary>
    Public Overloads Function Equals(customer As Sage200Customer) As Boolean Implements IEquatable(Of Sage200Customer).Equals
        If customer IsNot Nothing AndAlso customer.GetType() Is GetType(Sage200Customer) AndAlso customer.Reference = Reference Then
            Return True
        End If
        Return False
    End Function

    Public Function Save() As Boolean Implements Interfaces.ISaveableToSage.Save
        ' Reads the property named by IDField through reflection, which is Reference here.
        Dim customerRef As String = CStr(GetType(Sage200Customer).GetProperty(IDField).GetValue(Me))
        Try

            If customerRef Is Nothing OrElse customerRef = "" Then
                Return ErrorResult("The Sage Reference Number cannot be null")
            Else
                ' Indexes a fresh customers collection by reference to find an existing record.
                ' When none is found, a blank Customer is created instead, so Save both updates
                ' and inserts.
                Dim sageCustomer As Customer = CustomersFactory.Factory.CreateNew()(customerRef)
                If sageCustomer Is Nothing Then
                    sageCustomer = CustomerFactory.Factory.CreateNew
                End If
                If sageCustomer Is Nothing Then
                    Return ErrorResult("Failed to create the customer reference in Sage")
                Else
                    'We should have the customer available to save
                    sageCustomer = PopulateSageObject(Of Customer, Sage200Customer)(sageCustomer, Me, IDField, MainExclusionList)

                    ' Every check from here on returns early through ErrorResult, so Update is
                    ' reached only after all of them pass.
                    If sageCustomer Is Nothing Then
                        Return ErrorResult("Failed to assign the customer details to the Sage object for reference " & customerRef)
                    Else

                        Try
                            ' If Sage200CustomerMainAddress is Nothing, these reads throw and the
                            ' method returns the address error before Update.
                            With sageCustomer.MainAddress
                                .AddressLine1 = Sage200CustomerMainAddress.AddressLine1
                                .AddressLine2 = Sage200CustomerMainAddress.AddressLine2
                                .AddressLine3 = Sage200CustomerMainAddress.AddressLine3
                                .AddressLine4 = Sage200CustomerMainAddress.AddressLine4
                                .City = Sage200CustomerMainAddress.City
                                .County = Sage200CustomerMainAddress.County
                                .Country = Sage200CustomerMainAddress.Country
                                .PostCode = Sage200CustomerMainAddress.PostCode
                            End With
                        Catch ex As Exception
                            Return ErrorResult("Invalid Address Information. Ensure Address details are populated correctly for the customer. " & vbCr & vbCr & ex.Message)

                        End Try

                        ' The main telephone area and country codes are cleared on every save.
                        ' MainTelephoneSubscriberNumber is not excluded, so it goes through
                        ' PopulateSageObject with the other fields.
                        sageCustomer.MainTelephoneAreaCode = ""
                        sageCustomer.MainTelephoneCountryCode = ""

                        If sage200CustomerContacts IsNot Nothing Then
                            For Each cont In sage200CustomerContacts

                                Dim customerContact As Sage.Accounting.SalesLedger.CustomerContact = Nothing

                                ' Pairs a local contact with an existing Sage contact by first and
                                ' last name. There is no Exit For, so the last matching Sage
                                ' contact wins.
                                For Each c As Sage.Accounting.SalesLedger.CustomerContact In sageCustomer.Contacts
                                    If c.FirstName = cont.FirstName And c.LastName = cont.LastName Then
                                        customerContact = c
                                    End If
                                Next
                                ' With no name match, a new contact is added to the Sage
                                ' customer's Contacts.
                                If customerContact Is Nothing Then
                                    customerContact = sageCustomer.Contacts.AddNew(sageCustomer)
                                End If
                                customerContact.FirstName = cont.FirstName
                                customerContact.LastName = cont.LastName
                                Try
                                    ' An unknown salutation code throws here, and the method
                                    ' returns before Update is reached.
                                    customerContact.Salutation = SalutationFactory.Factory.FetchWithSalutationCode(cont.Salutation)
                                Catch ex As Exception
                                    Return ErrorResult("Unknown salutation value (" & cont.Salutation & ")")
                                End Try

                                customerContact.DefaultEmail.Value = cont.DefaultEmail
                                customerContact.DefaultTelephone.ValueCountryCode = cont.DefaultTelephoneCountryCode
                                customerContact.DefaultTelephone.ValueAreaCode = cont.DefaultTelephoneAreaCode
                                customerContact.DefaultTelephone.ValueSubscriberNumber = cont.DefaultTelephoneSubscriberNumber
                                ' The salutation is fetched and assigned again after the email and
                                ' phone values are set.
                                customerContact.Salutation = SalutationFactory.Factory.FetchWithSalutationCode(cont.Salutation)
                            Next
                        End If
                        'All set, just need to save it
                        sageCustomer.Update()
                        ' After Update, the result is True when the Sage customer has a Reference.
                        ' Exceptions from Update fall to the outer Catch.
                        Return sageCustomer.Reference IsNot Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any unexpected exception, including failures in the lookup or in PopulateSageObject,
            ' is turned into the ErrorResult return value.
            Return ErrorResult(ex.Message)
        End Try
    End Function

End Class

''' <summary>
''' Adds nothing to its exclusion list, so the customer comparison filters address fields with
''' whatever list the base object holds.
''' </summary>
Public Class Sage200CustomerAddress : Inherits BaseSage200Object
    Public Property AddressLine1 As String
    Public Property AddressLine2 As String
    Public Property AddressLine3 As String
    Public Property AddressLine4 As String
    Public Property City As String
    Public Property County As String
    Public Property Country As String
    Public Property PostCode As String
    Public Sub New()

    End Sub
    Public Sub New(sageCustomer As Customer)
        If sageCustomer IsNot Nothing Then
            PopulateFromSage(sageCustomer)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the Customer constructor, this one has no Nothing check and hands the row straight to
    ''' PopulateFromDataRow.
    ''' </summary>
    Public Sub New(row As DataRow)

        PopulateFromDataRow(row)
    End Sub

    ''' <summary>
    ''' Needs a non-Nothing customer. Only the checked constructor calls it.
    ''' </summary>
    Private Sub PopulateFromSage(sageCustomer As Customer)
        AddressLine1 = sageCustomer.MainAddress.AddressLine1
        AddressLine2 = sageCustomer.MainAddress.AddressLine2
        AddressLine3 = sageCustomer.MainAddress.AddressLine3
        AddressLine4 = sageCustomer.MainAddress.AddressLine4
        City = sageCustomer.MainAddress.City
        County = sageCustomer.MainAddress.County
        Country = sageCustomer.MainAddress.Country
        PostCode = sageCustomer.MainAddress.PostCode
    End Sub
End Class

Public Class Sage200CustomerContact : Inherits BaseSage200Object : Implements IComparable(Of Sage200CustomerContact), IEquatable(Of Sage200CustomerContact)

    Public Property FirstName As String
    Public Property LastName As String
    Public Property Salutation As String
    Public Property DefaultEmail As String
    Public Property DefaultTelephoneCountryCode As String
    Public Property DefaultTelephoneAreaCode As String
    Public Property DefaultTelephoneSubscriberNumber As String

    Public Sub New()
        InitialiseExclusionValues()
    End Sub
    Public Sub New(row As DataRow, Optional compareExclusionList As List(Of String) = Nothing)

        InitialiseExclusionValues()
    End Sub
    ''' <summary>
    ''' These four fields are removed from the reflection loop and compared explicitly afterwards.
    ''' That leaves names, salutation and any inherited public properties to the loop.
    ''' </summary>
    Private Sub InitialiseExclusionValues()
        MainExclusionList.Add("DefaultEmail")
        MainExclusionList.Add("DefaultTelephoneCountryCode")
        MainExclusionList.Add("DefaultTelephoneAreaCode")
        MainExclusionList.Add("DefaultTelephoneSubscriberNumber")
    End Sub


    Public Function CompareTo(other As Sage200CustomerContact) As Boolean
        Return CompareToAsInteger(other) = 1
    End Function

    ''' <summary>
    ''' There is no Try here. A property that is Nothing reads as an empty string, as it does in
    ''' the customer comparison.
    ''' </summary>
    Private Overloads Function CompareToAsInteger(other As Sage200CustomerContact) As Integer Implements IComparable(Of Sage200CustomerContact).CompareTo
        Dim thisMatch = 1
        Dim props = Me.GetType().GetProperties()
        For Each p In props
            'Ignoring specific known columns
            If p.CanRead AndAlso ((MainExclusionList Is Nothing OrElse MainExclusionList.Count = 0) OrElse (MainExclusionList IsNot Nothing AndAlso Not MainExclusionList.Contains(p.Name))) Then
                If Not Convert.ToString(p.GetValue(other)) = Convert.ToString(p.GetValue(Me)) Then
                    Helpers.Sage200DebugHelper.Add("contact :" & p.Name & " - '" & Convert.ToString(p.GetValue(other)) & "'")
                    thisMatch = 0
                    Exit For
                End If
            End If
        Next

        ' Any of the four details differing gives 0. For example, equal emails but subscriber
        ' numbers "123" and "124" fail through the OrElse arm.
        If thisMatch = 1 Then
            ' VB string = treats Nothing and "" as equal. So a missing email matches an empty one
            ' here, as a missing name does in the property loop above.
            If Not (DefaultEmail = other.DefaultEmail AndAlso DefaultTelephoneAreaCode = other.DefaultTelephoneAreaCode AndAlso DefaultTelephoneCountryCode = other.DefaultTelephoneCountryCode) OrElse DefaultTelephoneSubscriberNumber <> other.DefaultTelephoneSubscriberNumber Then
                Helpers.Sage200DebugHelper.Add("Contact Details : '" & other.DefaultTelephoneCountryCode & "', '" & other.DefaultTelephoneAreaCode & "', '" & other.DefaultTelephoneSubscriberNumber & "', '" & other.DefaultEmail & "', ")
                thisMatch = 0
            End If
        End If

        Return thisMatch
    End Function
    ''' <summary>
    ''' Pairs contacts by first and last name only, with an exact-type check. The customer
    ''' comparison uses it to find each contact's partner.
    ''' </summary>
    Public Overloads Function Equals(contact As Sage200CustomerContact) As Boolean Implements IEquatable(Of Sage200CustomerContact).Equals
        If contact IsNot Nothing AndAlso contact.GetType() Is GetType(Sage200CustomerContact) AndAlso (contact.FirstName = FirstName And contact.LastName = LastName) Then
            Return True
        End If
        Return False
    End Function
End Class
End Namespace
