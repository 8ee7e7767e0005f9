' The tests share one database, so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Writes and reads the rows that a test needs, through the library's own datenbank.
''' </summary>
Module Testdaten
    ''' <summary>
    ''' Inserts a row from column/value pairs, the values as parameters, and returns its new ID.
    ''' </summary>
    Function Neu(tabelle As String, ParamArray spaltenUndWerte As Object()) As Integer
        Return CInt(Ausfuehren(db.Ticket, tabelle, spaltenUndWerte).Rows(0)(0))
    End Function

    Function NeuFremd(tabelle As String, ParamArray spaltenUndWerte As Object()) As Integer
        Return CInt(Ausfuehren(db.Fremd, tabelle, spaltenUndWerte).Rows(0)(0))
    End Function

    Private Function Ausfuehren(d As datenbank, tabelle As String, paare As Object()) As DataTable
        Dim spalten As New List(Of String)
        Dim para As New List(Of SqlClient.SqlParameter)
        For i As Integer = 0 To paare.Length - 1 Step 2
            spalten.Add(CStr(paare(i)))
            para.Add(New SqlClient.SqlParameter With {.ParameterName = "@p" & i, .Value = paare(i + 1)})
        Next
        Return d.SQLausführen($"Insert Into {tabelle} ([{String.Join("],[", spalten)}]) VALUES ({String.Join(",", para.Select(Function(p) p.ParameterName))})", para.ToArray)
    End Function

    ''' <summary>
    ''' Runs a query whose values come as @p0, @p1 ... in the given order.
    ''' </summary>
    Function Abfrage(sql As String, ParamArray werte As Object()) As DataTable
        Return db.Ticket.SQLausführen(sql, werte.Select(Function(w, i) New SqlClient.SqlParameter With {.ParameterName = "@p" & i, .Value = w}).ToArray)
    End Function

    Function Wert(sql As String, ParamArray werte As Object()) As Object
        Return Abfrage(sql, werte).Rows(0)(0)
    End Function
End Module
