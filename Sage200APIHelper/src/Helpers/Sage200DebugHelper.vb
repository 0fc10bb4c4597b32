Namespace Helpers

''' <summary>
''' Reports the differences that the comparisons find, on the console beside the service's other
''' messages.
''' </summary>
Public Class Sage200DebugHelper

    Public Shared Sub Add(message As String)
        Console.WriteLine(message)
    End Sub

End Class
End Namespace
