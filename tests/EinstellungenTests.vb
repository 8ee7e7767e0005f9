''' <summary>
''' Checks that db.Ticket and db.Fremd both connect through the settings file, Fremd to the database
''' telvimex_erp. It also checks that the INI reads back the database type "my" and a test
''' attachment path.
''' </summary>
Public Class EinstellungenTests
    <Fact>
    Sub TicketUndFremdVerbindenSichUeberDieEinstellungsdatei()
        Assert.Equal("my", db.Ticket.art)
        Assert.Equal(2L, Convert.ToInt64(db.Ticket.SQLausführen("select 1+1", False).Rows(0)(0)))
        Assert.Equal("telvimex_erp", CStr(db.Fremd.SQLausführen("select database()", False).Rows(0)(0)))
        Assert.Equal("my", db.INI.WertLesen("SQL", "db_art", "", 1024))
        Assert.EndsWith("Anhaenge_Test", db.INI.WertLesen("Anhaenge_pfad", "Pfad", "", 1024))
    End Sub
End Class
