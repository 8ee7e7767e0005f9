Imports DevExpress.XtraRichEdit

''' <summary>
''' Builds a ticket with a customer entry, two staff entries and one internal entry. It then checks
''' what cl_TicketTexteFunktionen.AllesNeuAufBauen returns and writes back to the tickets row.
''' </summary>
Public Class KorrespondenzTests
    <Fact>
    Sub SchriftverkehrNeuAufbauen()
        Dim ticket As Integer = Neu("ticket", "Bezeichnung", "Korrespondenz")
        Dim ut As Integer = Neu("tickets", "TICKETID", ticket)
        ' Each entry stores its text as RTF made by the stub document server, with Art 3.
        Dim eintrag = Sub(stunden As Integer, vonAdresse As Integer, von As String, text As String)
                          Neu("TicketTexte", "TicketsID", ut, "Datum", Date.Today.AddHours(stunden), "VonAdresse", vonAdresse, "Von", von,
                              "RtfText", New RichEditDocumentServer With {.Text = text}.RtfText, "Art", 3)
                      End Sub
        eintrag(1, 1, "kunde@example.org", "Drucker druckt nicht")
        eintrag(2, 0, "Tina", "Treiber installiert")
        ' This entry has only PlainText and no RtfText, and its text must still show up in the
        ' result.
        Neu("TicketTexte", "TicketsID", ut, "Datum", Date.Today.AddHours(3), "VonAdresse", 0, "Von", "Tina", "PlainText", "Bitte testen", "Art", 3)
        eintrag(4, 0, "intern", "nur intern")
        ' Setting Art to 4 makes the "intern" entry internal. It appears only when
        ' AllesZurückgeben is True.
        Abfrage("Update TicketTexte set Art=4 where TicketsID=@p0 and Von=@p1", ut, "intern")

        Dim funktionen As New cl_TicketTexteFunktionen
        Dim alles As String = funktionen.AllesNeuAufBauen(ut, AllesZurückgeben:=True)
        Assert.Contains("nur intern", New RichEditDocumentServer With {.RtfText = alles}.Text)
        ' The call that returns everything leaves the Ticket column untouched (still NULL).
        Assert.True(IsDBNull(Wert("select Ticket from tickets where ID=@p0", ut)))

        Dim antwort As String = funktionen.AllesNeuAufBauen(ut)
        ' The newer Tina entry comes first with no name line. The older one follows after an empty
        ' line under "Tina:". The customer's entry goes into Ticket and Ticket_text instead.
        Dim erwartet As String = String.Join(Environment.NewLine, "Bitte testen", "", "Tina:", "Treiber installiert")
        Assert.Equal(erwartet, New RichEditDocumentServer With {.RtfText = antwort}.Text)
        Dim row As DataRow = Abfrage("select * from tickets where ID=@p0", ut).Rows(0)
        Assert.Equal("Drucker druckt nicht", CStr(row("Ticket_text")))
        Assert.Equal("Drucker druckt nicht", New RichEditDocumentServer With {.RtfText = CStr(row("Ticket"))}.Text)
        Assert.Equal(erwartet, CStr(row("Bemerkung_text")))
        Assert.Equal(antwort, CStr(row("Bemerkung")))
    End Sub
End Class
