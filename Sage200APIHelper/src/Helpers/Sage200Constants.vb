Imports Sage.Accounting.Financials
Imports Sage.Utils

Namespace Helpers

Public Module Sage200Constants

    Public Const REG_PATH As String = "Software\Sage\MMS"

    Public Const REGKEY_VALUE As String = "ClientInstallLocation"

    Public Const DEFAULT_ASSEMBLY As String = "Sage.Common.dll"

    Public Const ASSEMBLY_RESOLVER As String = "Sage.Common.Utilities.AssemblyResolver"
    Public Const RESOLVER_METHOD As String = "GetResolver"

    Public Const NOMINAL_ACCOUNT_MISSING_EXCEPTION As String = "The account specified does not exist."

    'Properties
    ''' <summary>
    ''' These strings match member names used in API, such as MainExclusionList and
    ''' LastErrorMessage, so renaming a member means changing its constant too.
    ''' </summary>
    Public Const MAINEXCLUSIONLISTPROPERTY As String = "MainExclusionList"
    Public Const IDFIELDPROPERTY As String = "IDField"
    Public Const LASTERRORMESSAGEPROPERTY As String = "LastErrorMessage"
    Public Const FROMSAGEEXCLUSIONLISTPROPERTY As String = "FromSageExclusionList"

    ''' <summary>
    ''' Matched against the integer ENTRYTYPE column to choose between invoice and credit note
    ''' objects and lists.
    ''' </summary>
    Public Const SALES_INVOICE As Integer = 4
    Public Const CREDIT_NOTE As Integer = 5

    ''' <summary>
    ''' Values of this enum come back from Connect; OpenConnection rejects the two failure values and
    ''' otherwise goes on to SetCompany.
    ''' </summary>
    Public Enum ConnectStatus
        OK
        COMPANY_NAME_INVALID
        CONNECT_FAIL
    End Enum

End Module
End Namespace
