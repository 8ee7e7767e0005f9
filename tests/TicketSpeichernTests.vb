Imports System.IO

Public Class TicketSpeichernTests
    <Fact>
    Sub NeuesTicketAusEinerEmailUndErneutesSpeichern()
        Dim bearbeiter As Integer = Neu("mitarbeiter", "Vorname", "Sven", "Name", "Speicher")
        Dim kollege As Integer = Neu("mitarbeiter", "Vorname", "Gina", "Name", "Gruppe")
        ' The group number comes from the fresh employee ID, so group rows from earlier runs do
        ' not mix in, and the colleague is added as its member.
        Dim gruppe As Integer = 40 + bearbeiter
        Neu("gruppen_mitarbeiter", "Gruppe", gruppe, "Mitarbeiter", kollege)
        Dim adr As Integer = Neu("adressen", "Firma1", "Speicher AG")
        Dim ap As Integer = Neu("ansprechpartner", "Adresse", adr, "Vorname", "Ute", "Name", "Kontakt")
        ' The new ticket must take the next number after the current highest.
        Dim hoechste As Integer = SYRINEXConvert.ToInt(Wert("select max(TicketNr) from ticket"))
        ' This is an e-mail text, and its sender header and mail ID must reach the stored text
        ' row.
        Dim text As New clTemplateTicketText With {.Datum = Date.Now, .VonHeader = "kunde@example.org", .MailID = 9}
        text.SetHTMLText("<p>Bitte helfen</p>")
        ' The second attachment's name points into the parent folder, and the checks below show
        ' that it is not written there.
        Dim ticket As New clTemplateTicket With {
            .AdresseID = adr, .LetzterBearbeiter = bearbeiter, .Bezeichnung = "Mail: Server steht",
            .Unterticket = {New clTemplateUnterticket With {
                .Ansprechpartner = ap, .Mitarbeiter = {bearbeiter}, .Gruppen = {gruppe}, .Texte = {text},
                .Anhaenge = {New clTemplateTicketsAnhang With {.Identifikation = "log.txt", .Bezeichnung = "Protokoll", .Data = {1, 2, 3}},
                             New clTemplateTicketsAnhang With {.Identifikation = Path.Combine("..", "raus.txt"), .Data = {4}}}}}}

        ' Saving a new ticket returns its ID and also writes the IDs back into the object and its
        ' sub-ticket.
        Dim id As Integer = New clTicketSpeichern().TicketSpeichern(ticket)

        Assert.True(id > 0)
        Assert.Equal(id, ticket.ID)
        Dim t As DataRow = Abfrage("select * from ticket where ID=@p0", id).Rows(0)
        Assert.Equal(hoechste + 1, CInt(t("TicketNr")))
        Assert.Equal("Mail: Server steht", CStr(t("Bezeichnung")))
        Assert.Equal(adr, CInt(t("Adresse")))
        ' The creator is taken from LetzterBearbeiter.
        Assert.Equal(bearbeiter, CInt(t("Ersteller")))
        Dim ut As Integer = ticket.Unterticket(0).ID
        Dim ts As DataRow = Abfrage("select * from tickets where ID=@p0", ut).Rows(0)
        Assert.Equal(id, CInt(ts("TICKETID")))
        Assert.Equal(ap, CInt(ts("Ansprechpartner")))
        ' The sub-ticket takes over the ticket's address.
        Assert.Equal(adr, CInt(ts("Adresse")))
        ' There is one editor row for the employee and one for the group.
        Assert.Equal(2, Abfrage("select * from ticket_bearbeiter where Tickets=@p0", ut).Rows.Count)
        Dim logId As Integer = CInt(Wert("select ID from log where TicketsID=@p0", ut))
        Assert.Equal("Sven Speicher", CStr(Wert("select Angemeldet from log where ID=@p0", logId)))
        ' The log lists the employee assigned directly and the group's member, with the direct one
        ' first when ordered by Gruppe.
        Assert.Equal({bearbeiter, kollege}, Abfrage("select Mitarbeiter from Log_Mitarbeiter where Log_ID=@p0 order by Gruppe", logId).Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
        Dim tt As DataRow = Abfrage("select * from TicketTexte where TicketsID=@p0", ut).Rows(0)
        ' The HTML text is stored with its tags stripped.
        Assert.Equal("Bitte helfen", CStr(tt("PlainText")))
        Assert.Equal("kunde@example.org", CStr(tt("Von")))
        Assert.Equal(9, CInt(tt("MailID")))

        ' Attachments go to a folder named after the ticket ID, under the path read from the INI
        ' file.
        Dim ordner As String = Path.Combine(db.INI.WertLesen("Anhaenge_pfad", "Pfad", "", 1024), id.ToString)
        Assert.Equal({1, 2, 3}, File.ReadAllBytes(Path.Combine(ordner, "log.txt")).Select(Function(b) CInt(b)))
        Assert.False(File.Exists(Path.Combine(ordner, "..", "raus.txt")))
        ' Only the first attachment gets a row, and its Bezeichnung is stored as Beschreibung.
        Dim anhang As DataRow = Abfrage("select * from Ticket_Anhaenge where Tickets_ID=@p0", ut).Rows.Cast(Of DataRow).Single
        Assert.Equal("Protokoll", CStr(anhang("Beschreibung")))
        Assert.EndsWith("log.txt", CStr(anhang("Identifikation")))

        Dim geladen As clTemplateTicket = New clTicketLaden().LoadTicket(id)
        geladen.Bezeichnung = "Server laeuft wieder"
        ' Saving the reloaded ticket updates it in place: it keeps the same ID and number and
        ' still has one sub-ticket.
        Assert.Equal(id, New clTicketSpeichern().TicketSpeichern(geladen))
        Assert.Equal("Server laeuft wieder", CStr(Wert("select Bezeichnung from ticket where ID=@p0", id)))
        Assert.Equal(hoechste + 1, CInt(Wert("select TicketNr from ticket where ID=@p0", id)))
        Assert.Equal(1L, Convert.ToInt64(Wert("select count(*) from tickets where TICKETID=@p0", id)))
    End Sub

    <Fact>
    Sub UnbekannteTicketIdGibtNull()
        ' Saving under an ID that has no row returns 0.
        Assert.Equal(0, New clTicketSpeichern().TicketSpeichern(New clTemplateTicket With {.ID = 99999999, .Bezeichnung = "x"}))
    End Sub
End Class
