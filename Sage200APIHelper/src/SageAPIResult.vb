''' <summary>
''' Carries each API call's outcome: an error message, a SageStatus value, a return value or a
''' session key. Any non-empty message marks an error, and an empty string does not.
''' </summary>
Public Structure SageAPIResult
    Public Property CriticalErrorMessage As String
    Public Property SageStatusID As Integer?
    Public Property ReturnValue As Integer?
    Public Property Key As String

    Public ReadOnly Property IsCriticalError As Boolean
        Get
            Return Not String.IsNullOrEmpty(CriticalErrorMessage)
        End Get
    End Property

    Public Sub New(Optional criticalErrorMessage As String = Nothing, Optional returnResult As Integer? = Nothing, Optional sageStatusID As Integer? = Nothing)
        If criticalErrorMessage IsNot Nothing Then Me.CriticalErrorMessage = criticalErrorMessage

        Me.ReturnValue = returnResult
        Me.SageStatusID = sageStatusID
    End Sub

End Structure
