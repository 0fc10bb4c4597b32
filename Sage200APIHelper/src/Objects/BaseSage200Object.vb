Namespace Objects

''' <summary>
''' Base of every Sage200 object: copies values by property name between the object, a data row
''' and a Sage object, skipping the names in the exclusion lists.
''' </summary>
Public Class BaseSage200Object

    ''' <summary>
    ''' Starts with this class's own members, so that the reflection loops skip them.
    ''' </summary>
    Public ReadOnly Property MainExclusionList As New List(Of String) From {MAINEXCLUSIONLISTPROPERTY, IDFIELDPROPERTY, LASTERRORMESSAGEPROPERTY, FROMSAGEEXCLUSIONLISTPROPERTY}

    Public ReadOnly Property FromSageExclusionList As New List(Of String)

    Public Property IDField As String

    Public Property LastErrorMessage As String

    Protected Function ErrorResult(message As String) As Boolean
        LastErrorMessage = message
        Return False
    End Function

    ''' <summary>
    ''' Each writable property takes the value of the row's column of the same name; a missing
    ''' column or DBNull leaves it as it is.
    ''' </summary>
    Public Sub PopulateFromDataRow(row As DataRow, Optional exclusionList As List(Of String) = Nothing)
        exclusionList = If(exclusionList, MainExclusionList)
        For Each p In WritableProperties(Me.GetType(), exclusionList)
            If row.Table.Columns.Contains(p.Name) AndAlso Not row.IsNull(p.Name) Then p.SetValue(Me, ConvertValue(row(p.Name), p.PropertyType))
        Next
    End Sub

    ''' <summary>
    ''' Each writable property takes the value of the Sage object's readable property of the same
    ''' name, where it has one.
    ''' </summary>
    Public Sub PopulateFromSage(sageObject As Object)
        For Each p In WritableProperties(Me.GetType(), MainExclusionList.Concat(FromSageExclusionList).ToList())
            Dim sageProperty = sageObject.GetType().GetProperty(p.Name)
            If sageProperty IsNot Nothing AndAlso sageProperty.CanRead Then p.SetValue(Me, ConvertValue(sageProperty.GetValue(sageObject), p.PropertyType))
        Next
    End Sub

    ''' <summary>
    ''' Copies the source's properties onto the Sage object's writable properties of the same name.
    ''' The id field is copied only while the Sage object's own is empty.
    ''' </summary>
    Public Function PopulateSageObject(Of TSage, TSource)(sageObject As TSage, source As TSource, idField As String, exclusionList As List(Of String)) As TSage
        For Each p In WritableProperties(GetType(TSage), exclusionList)
            Dim sourceProperty = GetType(TSource).GetProperty(p.Name)
            If sourceProperty Is Nothing OrElse Not sourceProperty.CanRead Then Continue For
            If p.Name = idField AndAlso Not String.IsNullOrEmpty(Convert.ToString(p.GetValue(sageObject))) Then Continue For
            p.SetValue(sageObject, ConvertValue(sourceProperty.GetValue(source), p.PropertyType))
        Next
        Return sageObject
    End Function

    Private Shared Function WritableProperties(type As Type, exclusionList As List(Of String)) As IEnumerable(Of PropertyInfo)
        Return type.GetProperties().Where(Function(p) p.GetSetMethod() IsNot Nothing AndAlso p.GetIndexParameters().Length = 0 AndAlso Not exclusionList.Contains(p.Name))
    End Function

    Private Shared Function ConvertValue(value As Object, type As Type) As Object
        If value Is Nothing OrElse type.IsInstanceOfType(value) Then Return value
        Return Convert.ChangeType(value, If(Nullable.GetUnderlyingType(type), type))
    End Function

End Class
End Namespace
