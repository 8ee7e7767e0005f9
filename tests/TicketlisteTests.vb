''' <summary>
''' Tests the ticket overview list: which tickets it shows for an employee, an address or a search
''' text, in what order, and with which display fields. The Ticket helper inserts a ticket whose
''' last update lies the given hours back, appends any extra column/value pairs, and links the
''' employee as editor. Each ticket below therefore differs from the visible ones by one column.
''' </summary>
Public Class TicketlisteTests
    Private Shared Function Ticket(ma As Integer, adr As Integer, art As Integer, bezeichnung As String, stunden As Integer, ParamArray mehr As Object()) As Integer
        Dim id As Integer = Neu("ticket", New Object() {"Bezeichnung", bezeichnung, "Adresse", adr, "Mitarbeiter", ma, "Art", art,
                                                        "LastUpdate", Date.Now.AddHours(-stunden)}.Concat(mehr).ToArray)
        Neu("ticket_bearbeiter", "Ticket", id, "Mitarbeiter", ma)
        Return id
    End Function

    <Fact>
    Sub UebersichtNachMitarbeiterAdresseUndSuche()
        Dim ma As Integer = Neu("mitarbeiter", "Vorname", "Uwe", "Name", "Liste")
        Dim adr As Integer = Neu("adressen", "Suchbegriff", "LISTE", "Firma1", "Liste GmbH")
        Dim art As Integer = Neu("Ticket_Art", "Bezeichnung", "Hotline")
        Dim wartet As Integer = Neu("Ticket_Status", "Rueckmeldung", 1)
        ' The number is built from the fresh address ID, so the search by number finds this ticket
        ' alone.
        Dim nummer As Integer = 700000 + adr
        Dim aelter As Integer = Ticket(ma, adr, art, "Netzwerk langsam", 5, "Sichtbar", 1)
        Dim neuer As Integer = Ticket(ma, adr, art, "Drucker Listentest" & adr, 1, "TicketNr", nummer, "Sichtbar", 1)
        ' The closed, status 100, hidden and waiting-status tickets must not appear.
        Ticket(ma, adr, art, "geschlossen", 2, "Abgeschlossen", 1, "Sichtbar", 1)
        Ticket(ma, adr, art, "erledigt", 2, "Status", 100, "Sichtbar", 1)
        Ticket(ma, adr, art, "versteckt", 2, "Sichtbar", 0)
        Ticket(ma, adr, art, "wartet", 2, "Status_ID", wartet, "Sichtbar", 1)

        Dim liste As clTemplateTicketliste() = New clLoadTicketliste().LoadUebersicht(ma)
        ' The newer update comes first: 1 hour back before 5.
        Assert.Equal({neuer, aelter}, liste.Select(Function(t) t.ID))
        Assert.Equal("Drucker Listentest" & adr, liste(0).Betreff)
        Assert.Equal("LISTE", liste(0).AdresseSuchbegriff)
        Assert.Equal("Hotline", liste(0).Art)
        Assert.Equal("Uwe Liste", liste(0).LetzterBearbeiter)

        Assert.Equal({neuer, aelter}, New clLoadTicketliste().LoadUebersicht(0, adr).Select(Function(t) t.ID))
        Assert.Equal({neuer}, New clLoadTicketliste().LoadUebersicht(0, 0, nummer.ToString).Select(Function(t) t.ID))
        Assert.Equal({neuer}, New clLoadTicketliste().LoadUebersicht(0, 0, "Listentest" & adr).Select(Function(t) t.ID))
        ' An apostrophe in the search text gives an empty list rather than an error.
        Assert.Empty(New clLoadTicketliste().LoadUebersicht(ma, 0, "keiner'"))
    End Sub
End Class
