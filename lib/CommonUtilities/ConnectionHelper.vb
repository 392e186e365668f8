Public Class ConnectionHelper

    ''' <summary>A T for each row; each column goes into the property of the same name, DBNull leaves the default.</summary>
    Public Shared Function ConvertToList(Of T As New)(ByVal dt As DataTable) As List(Of T)
        Dim ret As New List(Of T)

        For Each dr As DataRow In dt.Rows
            Dim item As New T
            For Each dc As DataColumn In dt.Columns
                Dim prop As PropertyInfo = GetType(T).GetProperty(dc.ColumnName, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If prop IsNot Nothing AndAlso Not IsDBNull(dr(dc)) Then
                    prop.SetValue(item, Convert.ChangeType(dr(dc), prop.PropertyType), Nothing)
                End If
            Next
            ret.Add(item)
        Next

        Return ret
    End Function

End Class
