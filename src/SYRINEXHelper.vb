Imports System.Reflection

Public Class SYRINEXHelper
    ''' <summary>
    ''' Setzt jede öffentliche, beschreibbare Eigenschaft von obj aus der gleichnamigen Spalte der
    ''' Zeile rowIndex (Groß- und Kleinschreibung egal). DBNull lässt die Eigenschaft unverändert.
    ''' </summary>
    Public Shared Function FillClass(obj As Object, dt As DataTable, rowIndex As Integer) As Object
        Dim row As DataRow = dt.Rows(rowIndex)
        For Each prop As PropertyInfo In obj.GetType.GetProperties(BindingFlags.Public Or BindingFlags.Instance)
            If Not prop.CanWrite OrElse prop.GetIndexParameters.Length > 0 Then Continue For
            ' Die Suche über den Namen achtet nicht auf Groß- und Kleinschreibung.
            Dim col As DataColumn = dt.Columns(prop.Name)
            If col Is Nothing OrElse row(col) Is DBNull.Value Then Continue For
            prop.SetValue(obj, CTypeDynamic(row(col), prop.PropertyType))
        Next
        Return obj
    End Function
End Class
