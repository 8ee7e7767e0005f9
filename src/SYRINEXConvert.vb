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
        Return Umwandeln(Wert, Function(w) CInt(w))
    End Function

    Public Shared Function ToDbl(Wert As Object) As Double
        Return Umwandeln(Wert, Function(w) CDbl(w))
    End Function

    ''' <summary>
    ''' Liest Booleans, "True"/"False" und Zahlen (ungleich 0 ist True).
    ''' </summary>
    Public Shared Function ToBool(Wert As Object) As Boolean
        Return Umwandeln(Wert, Function(w) CBool(w))
    End Function

    Public Shared Function ToDate(Wert As Object) As Date
        Return Umwandeln(Wert, Function(w) CDate(w))
    End Function

    ''' <summary>
    ''' DBNull, Nothing oder ein Wert, den die Umwandlung nicht lesen kann, ergeben den leeren Wert
    ''' des Typs.
    ''' </summary>
    Private Shared Function Umwandeln(Of T)(Wert As Object, Umwandlung As Func(Of Object, T)) As T
        If Wert Is Nothing OrElse Wert Is DBNull.Value Then Return Nothing
        Try
            Return Umwandlung(Wert)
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
