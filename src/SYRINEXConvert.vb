''' <summary>
''' Wandelt Werte aus der Datenbank in den gewünschten Typ um. DBNull, Nothing oder ein Wert, der
''' sich nicht lesen lässt, ergeben "", 0, False oder ein leeres Datum.
''' </summary>
Public Class SYRINEXConvert
    Public Shared Function ToStr(Wert As Object) As String
        If Wert Is Nothing OrElse Wert Is DBNull.Value Then Return ""
        Return Wert.ToString
    End Function

    Public Shared Function ToInt(Wert As Object) As Integer
        If Wert Is Nothing OrElse Wert Is DBNull.Value Then Return 0
        Try
            Return CInt(Wert)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    Public Shared Function ToDbl(Wert As Object) As Double
        If Wert Is Nothing OrElse Wert Is DBNull.Value Then Return 0
        Try
            Return CDbl(Wert)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Liest Booleans, "True"/"False" und Zahlen (ungleich 0 ist True).
    ''' </summary>
    Public Shared Function ToBool(Wert As Object) As Boolean
        If Wert Is Nothing OrElse Wert Is DBNull.Value Then Return False
        Try
            Return CBool(Wert)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function ToDate(Wert As Object) As Date
        If Wert Is Nothing OrElse Wert Is DBNull.Value Then Return Nothing
        Try
            Return CDate(Wert)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gibt die erste Spalte jeder Zeile als Integer zurück.
    ''' </summary>
    Public Shared Function ToIntArray(dt As DataTable) As Integer()
        Dim Liste As New List(Of Integer)
        For Each row As DataRow In dt.Rows
            Liste.Add(ToInt(row(0)))
        Next
        Return Liste.ToArray
    End Function
End Class
