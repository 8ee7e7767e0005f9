''' <summary>
''' Loads one fully built ticket and checks that the loader fills the ticket, its address,
''' sub-tickets, editors, texts, activities and times. It also checks that the print template picks
''' up a shared ticket ID once. The constructor inserts all rows, and xUnit runs it anew for each
''' test, so each test reads its own fresh ticket through the IDs kept in the read-only fields.
''' </summary>
Public Class TicketLadenTests
    Private ReadOnly Ticket As Integer
    Private ReadOnly Adresse As Integer
    Private ReadOnly Erstes As Integer
    Private ReadOnly Mitarbeiter As Integer

    Sub New()
        Mitarbeiter = Neu("mitarbeiter", "Vorname", "Lena", "Name", "Laden")
        Adresse = Neu("adressen", "Firma1", "Laden GmbH", "Nummer", "10042", "Ort", "Köln", "Plz", "50667")
        Dim art As Integer = Neu("Ticket_Art", "Bezeichnung", "Support", "Intervall", 15)
        ' This type has no interval and serves only as the contact type of both sub-tickets.
        Dim telefon As Integer = Neu("Ticket_Art", "Bezeichnung", "Telefon")
        Ticket = Neu("ticket", "Bezeichnung", "Server faellt aus", "Adresse", Adresse, "TicketNr", 4711, "Status", 2, "Prioritaet", "hoch", "Abgeschlossen", 0)
        Erstes = Neu("tickets", "TICKETID", Ticket, "Nr", 1, "Bezeichnung", "Festplatte", "Typ", art, "Kontaktart", telefon, "Berechnen_prozent", 100)
        ' The second sub-ticket has no description, so its expected header is built from the
        ' contact type instead.
        Neu("tickets", "TICKETID", Ticket, "Nr", 2, "Kontaktart", telefon)
        Neu("ticket_bearbeiter", "Ticket", Ticket, "Tickets", Erstes, "Mitarbeiter", Mitarbeiter)
        ' One editor row names an employee and the other names a group, and the loader returns
        ' them in separate arrays.
        Neu("ticket_bearbeiter", "Ticket", Ticket, "Tickets", Erstes, "Gruppe", 3)
        Dim doc As New DevExpress.XtraRichEdit.RichEditDocumentServer With {.Text = "Platte defekt"}
        ' The RTF holds different text from the PlainText column, and the test expects the loaded
        ' plain text to come from the RTF.
        Neu("TicketTexte", "TicketID", Ticket, "TicketsID", Erstes, "Mitarbeiter", Mitarbeiter, "Datum", Date.Now, "RtfText", doc.RtfText, "PlainText", "alt", "Von", "Kunde", "Art", 3)
        Dim taetigkeit As Integer = Neu("Taetigkeiten", "TicketsID", Erstes, "Bezeichnung", "Austausch", "Sort", 1)
        ' 17 minutes under the 15-minute type become 30 minutes to bill, at 100 percent.
        Neu("ticket_zeiten", "Ticket_ID", Ticket, "Tickets_ID", Erstes, "Taetigkeit_ID", taetigkeit, "Mitarbeiter", Mitarbeiter,
            "Datum_von", New Date(2026, 3, 2, 9, 0, 0), "Datum_bis", New Date(2026, 3, 2, 9, 17, 0), "Berechnet", 0)
    End Sub

    <Fact>
    Sub TicketMitAdresseUnterticketsTextenUndTaetigkeiten()
        Dim t As clTemplateTicket = New clTicketLaden().LoadTicket(Ticket)
        Assert.Equal(Ticket, t.ID)
        Assert.Equal("Server faellt aus", t.Bezeichnung)
        ' The number is stored as an integer but read back as text.
        Assert.Equal("4711", t.TicketNr)
        Assert.Equal(2, t.Status)
        Assert.Equal("hoch", t.Prioritaet)
        Assert.False(t.Abgeschlossen)
        Assert.Equal(Adresse, t.AdresseID)
        Assert.Equal(Adresse, t.Adresse.ID)
        Assert.Equal("Laden GmbH", t.Adresse.Suchbegriff)
        Assert.Equal("10042", t.Adresse.Nummer)
        Assert.Equal("Kln", t.Adresse.Ort)

        Assert.Equal(2, t.Unterticket.Length)
        Dim u As clTemplateUnterticket = t.Unterticket.Single(Function(x) x.ID = Erstes)
        Assert.Equal({Mitarbeiter}, u.Mitarbeiter)
        Assert.Equal({3}, u.Gruppen)
        Assert.Equal("Nr.:1 - Festplatte", u.Header)
        Assert.Equal("Support", u.ArtBezeichnung)
        Assert.Equal("Nr.:2 - Telefon Kontakt", t.Unterticket.Single(Function(x) x.ID <> Erstes).Header)
        Assert.Equal("Platte defekt", u.Texte.Single.PlainText)
        Assert.Equal("Lena Laden", u.Texte.Single.MitarbeiterOb.FullName)
        Assert.Equal("Austausch", u.Taetigkeiten.Single.Bezeichnung)
        Assert.Equal(TimeSpan.FromMinutes(30), u.Taetigkeiten.Single.ZeitenGesamt)
        Assert.Equal(TimeSpan.FromMinutes(30), u.ZeitenZuBerechnen)
    End Sub

    <Fact>
    Sub DruckvorlageLaedtDasTicketEinmal()
        ' The template's constructor reads this shared ID, and a second new template gets ID 0, so
        ' the ID is used for one construction only.
        clTicketDruckID.TicketDruckID = Ticket
        Dim vorlage As New clTemplateTicket
        Assert.Equal(Ticket, vorlage.ID)
        Assert.Equal("Laden GmbH", vorlage.Adresse.Firma1)
        Assert.Equal(0, New clTemplateTicket().ID)
    End Sub
End Class
