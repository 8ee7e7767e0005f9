''' <summary>
''' Saves ticket text entries, reads them back as the table a ticket view uses (with and without
''' filters), and checks that texts stored on the sub-ticket row and chat messages are taken over
''' once. The constructor makes a fresh employee, address, ticket and sub-ticket for each test.
''' Eintrag writes through the text store, and Laden returns the IDs that the loader yields for a
''' filter or an activity.
''' </summary>
Public Class TicketTexteTests
    Private ReadOnly Mitarbeiter, Ticket, Unterticket As Integer

    Sub New()
        Mitarbeiter = Neu("mitarbeiter", "Vorname", "Tina", "Name", "Text")
        Dim adr As Integer = Neu("adressen", "Firma1", "Kunde GmbH")
        Ticket = Neu("ticket", "Adresse", adr)
        Unterticket = Neu("tickets", "TICKETID", Ticket)
    End Sub

    ''' <summary>
    ''' The hours argument sets both the time of day and the text, so the expected newest-first
    ''' order follows from it.
    ''' </summary>
    Private Function Eintrag(stunden As Integer, vonAdresse As Integer, Optional art As TicketTextArt = TicketTextArt.Normal,
                             Optional mail As Boolean = False, Optional anhang As Integer = 0, Optional von As String = Nothing,
                             Optional taetigkeit As Integer = 0) As Integer
        Return New cl_TicketTexteDatenbank().EintragSpeichern(New stru_TicketText With {
            .TicketID = Ticket, .TicketsID = Unterticket, .Mitarbeiter = Mitarbeiter, .Datum = Date.Today.AddHours(stunden),
            .PlainText = "Eintrag " & stunden, .VonAdresse = vonAdresse, .Art = art, .Mail = mail, .AnhangID = anhang,
            .Von_Header = von, .Taetigkeit = taetigkeit})
    End Function

    Private Function Laden(Optional filter As TextFilter = TextFilter.Keiner, Optional taetigkeit As Integer = 0) As Integer()
        Return New cl_TicketTexteLaden().GetTicketTexte(Ticket, Unterticket, "my", "", taetigkeit, filter).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).ToArray
    End Function

    <Fact>
    Sub EintraegeSpeichernUndGefiltertLaden()
        ' There are four entries: an own entry with activity 7, one from the address with the
        ' sender "Kunde", an internal note, and a mail from the address with attachment 5.
        Dim eigen As Integer = Eintrag(1, 0, taetigkeit:=7)
        Dim vonKunde As Integer = Eintrag(2, 1, von:="Kunde")
        Dim notiz As Integer = Eintrag(3, 0, TicketTextArt.Intern)
        Dim email As Integer = Eintrag(4, 1, mail:=True, anhang:=5)
        Assert.True(eigen > 0)

        Dim dt As DataTable = New cl_TicketTexteLaden().GetTicketTexte(Ticket, Unterticket, "my", "")
        ' The rows come newest first: 4, 3, 2 and then 1 hours after midnight.
        Assert.Equal({email, notiz, vonKunde, eigen}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))))
        Assert.Equal({2, 3, 1, 0}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Von"))))
        ' For an entry from the address, Bearbeiter shows the sender header, while own entries
        ' show the employee's name and the time.
        Assert.Equal("Kunde", CStr(dt.Rows(2)("Bearbeiter")))
        Assert.Equal("Tina Text - " & Date.Today.AddHours(1).ToString, CStr(dt.Rows(3)("Bearbeiter")))
        ' No RTF was saved, so the rtfText column carries the plain text.
        Assert.Equal("Eintrag 1", CStr(dt.Rows(3)("rtfText")))

        ' Own entries are those not from the address, and the mail counts as being from the
        ' address.
        Assert.Equal({notiz, eigen}, Laden(TextFilter.EigeneEinträge))
        Assert.Equal({email, vonKunde}, Laden(TextFilter.VonAdresse))
        Assert.Equal({email}, Laden(TextFilter.Emails))
        Assert.Equal({notiz}, Laden(TextFilter.Notizen))
        Assert.Equal({eigen}, Laden(taetigkeit:=7))

        ' An update without an attachment keeps Anhang and Mail, and stores the activity.
        Assert.Equal(email, New cl_TicketTexteDatenbank().EintragSpeichern(New stru_TicketText With {
            .ID = email, .Datum = Date.Today.AddHours(5), .PlainText = "geaendert", .VonAdresse = 1, .Taetigkeit = 9}))
        Dim row As DataRow = Abfrage("select * from TicketTexte where ID=@p0", email).Rows(0)
        Assert.Equal("geaendert", CStr(row("PlainText")))
        ' The update kept the attachment and mail flag from the first save.
        Assert.Equal(5, CInt(row("Anhang")))
        Assert.True(CBool(row("Mail")))
        Assert.Equal(9, CInt(row("Taetigkeit")))
    End Sub

    <Fact>
    Sub AlteTexteUndChatWerdenEinmalUebernommen()
        Dim stand As New Date(2026, 2, 3, 10, 0, 0)
        ' Fills the sub-ticket's own text columns: description and reply as RTF, reply plain text,
        ' editor and last update.
        Abfrage("Update tickets set Ticket=@p0, Bemerkung=@p1, Bemerkung_Text=@p2, Bearbeiter=@p3, LastUpdate=@p4 where ID=@p5",
                New DevExpress.XtraRichEdit.RichEditDocumentServer With {.Text = "Drucker druckt nicht"}.RtfText,
                New DevExpress.XtraRichEdit.RichEditDocumentServer With {.Text = "Treiber neu"}.RtfText,
                "Treiber neu", Mitarbeiter, stand, Unterticket)
        ' A chat message one hour earlier, not yet taken over.
        Neu("Chat", "TicketsID", Unterticket, "von_Mitarbeiter", Mitarbeiter, "Datum", stand.AddHours(-1), "nachricht_txt", "Bitte zurueckrufen")

        Dim dt As DataTable = New cl_TicketTexteLaden().GetTicketTexte(Ticket, Unterticket, "my", "")

        ' The reply comes before the description, and the chat comes last because it is an hour
        ' older.
        Assert.Equal({"Treiber neu", "Drucker druckt nicht", "Bitte zurueckrufen"},
                     dt.Rows.Cast(Of DataRow).Select(Function(r) New DevExpress.XtraRichEdit.RichEditDocumentServer With {.RtfText = CStr(r("rtfText"))}.Text))
        ' Reply and chat carry the employee and the description carries the address's firm name,
        ' each joined to its time with a slash.
        Assert.Equal({"Tina Text / " & stand.ToString, "Kunde GmbH / " & stand.ToString, "Tina Text / " & stand.AddHours(-1).ToString},
                     dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Bearbeiter"))))
        Assert.Equal({0, 1, 3}, dt.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Von"))))
        ' A second read still gives three rows, so the taken-over texts are not added twice.
        Assert.Equal(3, Laden().Length)
        Assert.True(CBool(Wert("select Uebernommen from Chat where TicketsID=@p0", Unterticket)))

        ' A reply with no LastUpdate and no description is taken over, dated now.
        Dim ohneDatum As Integer = Neu("tickets", "TICKETID", Ticket, "Bemerkung", "Erledigt", "Bemerkung_Text", "Erledigt", "Bearbeiter", Mitarbeiter)
        Dim antwort As DataRow = New cl_TicketTexteLaden().GetTicketTexte(Ticket, ohneDatum, "my", "").Rows.Cast(Of DataRow).Single
        ' This reply is plain text, not RTF, and comes back as it is.
        Assert.Equal("Erledigt", CStr(antwort("rtfText")))
        Assert.StartsWith("Tina Text / " & Date.Today.ToShortDateString, CStr(antwort("Bearbeiter")))
    End Sub
End Class
