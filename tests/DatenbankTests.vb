Imports MySql.Data.MySqlClient

''' <summary>
''' Runs the datenbank class against the MySQL/MariaDB server named in the INI file. It covers SQL
''' Server syntax, parameters and insert IDs, the eError event, waiting for a lost server, reading
''' and writing datasets, connection tests, insert_rtf and ClearText. Verbindung wires each
''' connection's errors into the shared list Fehler, so a test clears that list before it counts
''' errors.
''' </summary>
Public Class DatenbankTests
    Private Shared ReadOnly Fehler As New List(Of String)

    Private Shared Function Verbindung() As datenbank
        ' "my" selects the MySQL connection. With a buffer of 1024, WertLesen keeps at most 1023
        ' characters of the connection string.
        Dim d As datenbank = db.GetDB_Custom("my", db.INI.WertLesen("SQL", "db_connstr", "", 1024))
        AddHandler d.eError, Sub(f) Fehler.Add(f)
        Return d
    End Function

    Sub New()
        ' xUnit builds a new instance for each test, so db.Ticket is touched before every test in
        ' this class.
        Dim unused = db.Ticket
    End Sub

    <Fact>
    Sub SqlServerTextLaeuftAufMariaDbUndWirdBegrenzt()
        For i As Integer = 1 To 3
            Neu("mitarbeiter", "Vorname", "Top", "Name", "Test" & i)
        Next
        ' Three matching rows are added on each run, so a count of exactly 2 shows that "top 2"
        ' limits the result. The brackets and GETDATE are SQL Server syntax and must still run
        ' here.
        Dim dt As DataTable = Verbindung().SQLausführen("select top 2 [ID],[Name] from [mitarbeiter] where Vorname='Top' order by ID", False)
        Assert.Equal(2, dt.Rows.Count)
        ' The assertion holds only if the value comes back as today's date with no time of day.
        Assert.Equal(Date.Today, CDate(Verbindung().SQLausführen("select GETDATE()", False).Rows(0)(0)))
    End Sub

    <Fact>
    Sub ParameterUndNeueIdNachEinemInsert()
        Dim d As datenbank = Verbindung()
        ' The result of an insert is a table whose first cell holds the new ID.
        Dim dt As DataTable = d.SQLausführen("Insert Into mitarbeiter (Vorname,Name) VALUES (@Vorname,@Name)",
                                             New SqlClient.SqlParameter With {.ParameterName = "@Vorname", .Value = "Paul"},
                                             New SqlClient.SqlParameter With {.ParameterName = "Name", .Value = "Parameter"})
        Dim id As Integer = CInt(dt.Rows(0)(0))
        Assert.True(id > 0)
        Dim gelesen As DataTable = d.SQLausführen("select Vorname, Name from mitarbeiter where ID=@ID", {New SqlClient.SqlParameter With {.ParameterName = "@ID", .Value = id}})
        Assert.Equal("Paul", CStr(gelesen.Rows(0)("Vorname")))
        Assert.Equal("Parameter", CStr(gelesen.Rows(0)("Name")))
        ' A query that starts on a new line is still read as a query.
        Assert.Equal("Parameter", CStr(d.SQLausführen(Environment.NewLine & " select Name from mitarbeiter where ID=" & id, False).Rows(0)(0)))
    End Sub

    <Fact>
    Sub FehlerImSqlLoestEErrorAusUndGibtEineLeereTabelle()
        Fehler.Clear()
        ' A failing statement gives an empty table instead of throwing, and the error text reaches
        ' eError with the table name in it.
        Dim dt As DataTable = Verbindung().SQLausführen("select * from gibt_es_nicht", False)
        Assert.Equal(0, dt.Rows.Count)
        Assert.Contains(Fehler, Function(f) f.Contains("gibt_es_nicht"))
        Fehler.Clear()
        Assert.Equal(0, Verbindung().SQLausführen("Update gibt_es_nicht set x=1", False).Rows.Count)
        ' A failing update raises eError exactly once.
        Assert.Single(Fehler)
    End Sub

    <Fact>
    Sub OhneServerWirdGewartetUndWiederholtBisEsKlappt()
        Dim gut As String = db.INI.WertLesen("SQL", "db_connstr", "", 1024)
        ' Port 1 has no server, so the first attempt fails and TimeoutToServer reports False.
        Dim d As datenbank = db.GetDB_Custom("my", "Server=127.0.0.1;Port=1;Database=telvimex;Uid=telvimex;Pwd=telvimex;charset=utf8mb4;")
        Dim meldungen As New List(Of Boolean)
        AddHandler d.TimeoutToServer,
            Sub(erreicht)
                meldungen.Add(erreicht)
                If Not erreicht Then
                    ' The server is back; the wait is cut short from outside, as TryConnectionAt allows.
                    d.connstr = gut
                    Task.Run(Sub()
                                 Threading.Thread.Sleep(200)
                                 ' The wait ends when TryConnectionAt is set to now. The 200 ms
                                 ' delay sets it only after the handler has returned.
                                 d.TryConnectionAt = Date.Now
                             End Sub)
                End If
            End Sub
        Dim dt As DataTable = d.SQLausführen("select 7", False)
        Assert.Equal(7L, Convert.ToInt64(dt.Rows(0)(0)))
        ' The event fires once with False when the server is lost and once with True when it is
        ' reached again, in that order.
        Assert.Equal({False, True}, meldungen)
        Assert.False(d.KeineConnectionZumServer)
    End Sub

    <Fact>
    Sub DatasetWirdGelesenUndZurueckgeschrieben()
        Dim id As Integer = Neu("mitarbeiter", "Vorname", "Alt", "Name", "Dataset")
        Dim d As datenbank = Verbindung()
        Dim sql As String = "select ID, Vorname from mitarbeiter where ID=" & id
        ' get_Dataset fills a table named mitarbeiter. save_Dataset then takes one select per
        ' table to write the changes back, and update_Dataset writes through a single select.
        Dim ds As DataSet = d.get_Dataset(sql, New DataSet, "mitarbeiter")
        ds.Tables(0).Rows(0)("Vorname") = "Neu"
        Assert.True(d.save_Dataset({sql}, ds))
        Assert.Equal("Neu", CStr(Wert("select Vorname from mitarbeiter where ID=@p0", id)))
        ds.Tables(0).Rows(0)("Vorname") = "Neuer"
        d.update_Dataset(sql, ds, "mitarbeiter")
        Assert.Equal("Neuer", CStr(Wert("select Vorname from mitarbeiter where ID=@p0", id)))
    End Sub

    <Fact>
    Sub VerbindungstestUndDatenbankliste()
        Dim d As datenbank = Verbindung()
        Assert.True(d.my_test(d.connstr, "select 1"))
        ' my_test gives False for a wrong password. my_databases must list the ticket database and
        ' the ERP database.
        Assert.False(d.my_test(d.connstr.Replace("Pwd=telvimex", "Pwd=falsch")))
        Dim namen As IEnumerable(Of String) = d.my_databases(d.connstr).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0)))
        Assert.Contains("telvimex", namen)
        Assert.Contains("telvimex_erp", namen)
    End Sub

    <Fact>
    Sub InsertRtfFuegtEinAendertUndSchliesstDieVerbindung()
        Dim d As datenbank = Verbindung()
        Dim conn As New MySqlConnection(d.connstr)
        conn.Open()
        d.sql_conn = conn
        ' insert_rtf with an empty where clause inserts a row. The test then checks that the
        ' connection passed in through sql_conn has been closed.
        d.insert_rtf("Chat", "", {"TicketsID", "nachricht_rtf"}, {987654, "{\rtf1 eins}"})
        Assert.Equal(ConnectionState.Closed, conn.State)
        Dim id As Integer = CInt(Wert("select ID from Chat where TicketsID=@p0", 987654))
        ' With a where clause, the same call updates the chosen row instead.
        d.insert_rtf("Chat", "where ID=" & id, {"nachricht_rtf"}, {"{\rtf1 zwei}"})
        Assert.Equal("{\rtf1 zwei}", CStr(Wert("select nachricht_rtf from Chat where ID=@p0", id)))
    End Sub

    <Fact>
    Sub ClearTextEntferntNurBeiMySqlZeichenAusserhalbVonAscii()
        ' Only the MySQL connection ("my") drops characters outside ASCII, so "Müller" becomes
        ' "Mller". The "ms" connection keeps them, and it needs no connection string for this
        ' call.
        Assert.Equal("Mller", db.Ticket.ClearText("Müller"))
        Assert.Equal("Müller", db.GetDB_Custom("ms", "").ClearText("Müller"))
    End Sub
End Class
