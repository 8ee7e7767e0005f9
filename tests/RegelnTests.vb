Imports EnumRegeln = TelviMex.Core.clRegelManager.EnumRegeln

Public Class RegelnTests
    <Fact>
    Sub StandardwerteSpeichernUndWiederLaden()
        ' With the table emptied, every rule is read from its default: the address warning on, WAV
        ' display off.
        db.Ticket.SQLausführen("Delete from Regeln", False)
        Assert.True(clRegelManager.Aktiviert(EnumRegeln.WarnungAdresseAnzeigen))
        Assert.False(clRegelManager.Aktiviert(EnumRegeln.WavAnzeigen))

        Dim regeln As clRegeln() = clRegelManager.AlleRegeln
        Assert.Equal(8, regeln.Length)
        ' Only one flag changes, but assigning the whole array back stores all eight rules.
        regeln.Single(Function(r) r.NameIntern = "WavAnzeigen").Aktiviert = True
        clRegelManager.AlleRegeln = regeln

        Assert.True(CBool(Wert("select Aktiviert from Regeln where NameIntern=@p0", "WavAnzeigen")))
        Assert.Equal(8L, Convert.ToInt64(Wert("select count(*) from Regeln")))
        Assert.True(clRegelManager.Aktiviert(EnumRegeln.WavAnzeigen))
        ' After saving, every rule reads back with a database ID above zero.
        Assert.All(clRegelManager.AlleRegeln, Sub(r) Assert.True(r.ID > 0))

        ' Switched back through the stored rows: an update by NameIntern, not a new row.
        regeln = clRegelManager.AlleRegeln
        regeln.Single(Function(r) r.NameIntern = "WavAnzeigen").Aktiviert = False
        clRegelManager.AlleRegeln = regeln
        Assert.False(clRegelManager.Aktiviert(EnumRegeln.WavAnzeigen))
        Assert.Equal(8L, Convert.ToInt64(Wert("select count(*) from Regeln")))
    End Sub

    <Fact>
    Sub UnbekannteRegelWirdUebergangen()
        db.Ticket.SQLausführen("Delete from Regeln", False)
        ' A row whose NameIntern matches no rule sits beside a real one, to show that loading
        ' skips it.
        Neu("Regeln", "NameIntern", "GibtEsNicht", "Aktiviert", 1)
        Neu("Regeln", "NameIntern", "ToDOAusblenden", "Aktiviert", 1)
        ' Saving an empty array leaves the inserted rows in place, so the stored flag is still
        ' read below.
        clRegelManager.AlleRegeln = {}
        Assert.True(clRegelManager.Aktiviert(EnumRegeln.ToDOAusblenden))
        ' The unknown row adds nothing, and the list still holds the eight known rules.
        Assert.Equal(8, clRegelManager.AlleRegeln.Length)
    End Sub
End Class
