Imports TelviMex.Core.TicketsBrechnen

Public Class TicketBerechnenTests
    <Fact>
    Sub ZeitenNachAdresseUndArtGruppieren()
        ' All rows are new, and the two ticket types differ only in interval: 60 minutes for
        ' on-site work and 6 for remote work.
        Dim ma As Integer = Neu("mitarbeiter", "Vorname", "Rita", "Name", "Rechnung")
        Dim stunde As Integer = Neu("Ticket_Art", "Bezeichnung", "Vor Ort", "Intervall", 60)
        Dim sechs As Integer = Neu("Ticket_Art", "Bezeichnung", "Fernwartung", "Intervall", 6)
        Dim adr1 As Integer = Neu("adressen", "Firma1", "Erste")
        Dim adr2 As Integer = Neu("adressen", "Firma1", "Zweite")
        Dim t1 As Integer = Neu("ticket", "Adresse", adr1)
        Dim t2 As Integer = Neu("ticket", "Adresse", adr2)
        Dim vorOrt As Integer = Neu("tickets", "TICKETID", t1, "Typ", stunde)
        Dim fern As Integer = Neu("tickets", "TICKETID", t1, "Typ", sechs)
        Dim fern2 As Integer = Neu("tickets", "TICKETID", t2, "Typ", sechs)
        ' Moving the day by the fresh address ID gives each run a different day, which keeps
        ' earlier runs' times out of the one-day query.
        Dim tag As Date = New Date(2001, 1, 1, 8, 0, 0).AddDays(adr1)
        ' Each call stores one time entry that starts the given hours after the day's start and
        ' lasts the given minutes; berechnet 1 marks it as billed already.
        Dim zeit = Sub(ticket As Integer, unterticket As Integer, adresse As Object, stunden As Integer, minuten As Integer, berechnet As Integer)
                       Neu("ticket_zeiten", "Ticket_ID", ticket, "Tickets_ID", unterticket, "Adresse", adresse, "Mitarbeiter", ma,
                           "Datum_von", tag.AddHours(stunden), "Datum_bis", tag.AddHours(stunden).AddMinutes(minuten), "Berechnet", berechnet)
                   End Sub
        zeit(t1, vorOrt, adr1, 0, 90, 0)   ' 120 minutes, 2 units
        zeit(t1, vorOrt, adr1, 3, 30, 1)   ' billed already: 60 minutes
        zeit(t1, fern, adr1, 5, 10, 0)     ' 12 minutes, 2 units
        zeit(t1, fern, adr1, 6, 4, 0)      ' 6 minutes, 1 unit
        zeit(t2, fern2, adr2, 1, 25, 0)    ' 30 minutes, 5 units
        zeit(t2, fern2, DBNull.Value, 2, 6, 0) ' no own address, so the ticket's: 6 minutes, 1 unit

        ' The day's times are grouped into one entry per address, each with one position per
        ' ticket type.
        Dim vorgaenge As clTemplateVorgang() = New clTicketBerechnen().FromTimeDiff(tag.Date, tag.Date.AddDays(1))

        Assert.Equal({adr1, adr2}, vorgaenge.Select(Function(v) v.Adresse))
        Dim erster As clTemplateVorgang = vorgaenge(0)
        ' For the first address, on-site work gives 2 units and remote work gives 2 + 1 = 3, so 5
        ' units are open.
        Assert.Equal({stunde, sechs}, erster.Positionen.Select(Function(p) p.Art))
        Assert.Equal(2.0, erster.Positionen(0).Anzahl)
        Assert.Equal(3.0, erster.Positionen(1).Anzahl)
        Assert.Equal(5.0, erster.Offen)
        ' The open minutes are 120 + 12 + 6 = 138, and the already billed 60 minutes count only in
        ' the total of 198.
        Assert.Equal(138.0, erster.ZeitenOffen)
        Assert.Equal(198.0, erster.ZeitGesamt)
        ' For the second address, 5 + 1 = 6 units, which shows the entry without its own address
        ' was grouped under the ticket's address.
        Assert.Equal(6.0, vorgaenge(1).Offen)

        ' FromAdresse limits the result to one address and FromTicket to one ticket, and both give
        ' the same open count as the day query.
        Assert.Equal({adr2}, New clTicketBerechnen().FromAdresse(adr2).Select(Function(v) v.Adresse))
        Dim ausTicket As clTemplateVorgang = New clTicketBerechnen().FromTicket(t1).Single
        Assert.Equal(adr1, ausTicket.Adresse)
        Assert.Equal(5.0, ausTicket.Offen)
    End Sub

    <Fact>
    Sub ArtOhneIntervallZaehltMinuten()
        Dim ma As Integer = Neu("mitarbeiter", "Vorname", "Ina", "Name", "Intervall")
        Dim ohne As Integer = Neu("Ticket_Art", "Bezeichnung", "ohne Intervall", "Intervall", 0)
        Dim adr As Integer = Neu("adressen", "Firma1", "Ohne")
        Dim t As Integer = Neu("ticket", "Adresse", adr)
        Dim ut As Integer = Neu("tickets", "TICKETID", t, "Typ", ohne)
        ' The type has interval 0, and the entry carries its own interval of 5.
        Neu("ticket_zeiten", "Ticket_ID", t, "Tickets_ID", ut, "Adresse", adr, "Mitarbeiter", ma, "CustomInterval", 5,
            "Datum_von", New Date(2001, 7, 1, 8, 0, 0), "Datum_bis", New Date(2001, 7, 1, 8, 12, 0), "Berechnet", 0)
        Dim v As clTemplateVorgang = New clTicketBerechnen().FromTicket(t).Single
        ' 12 minutes rounded up to steps of 5 give 15, and without a type interval the count is in
        ' minutes, so 15 units.
        Assert.Equal(15.0, v.Positionen.Single.Anzahl)
        Assert.Equal(15.0, v.Offen)
    End Sub
End Class
