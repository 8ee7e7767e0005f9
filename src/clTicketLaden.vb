' Loads a ticket with its address and sub-tickets from the database into the template classes.
' LoadTicket reads the ticket head row and gets the sub-tickets through LoadTickets. For each
' sub-ticket, LoadTickets then reads processors and groups and, unless details are suppressed,
' time entries via clZeitenLaden, texts via LoadTexts and activities via LoadTaetigkeiten. Every
' query goes through db.Ticket.SQLausführen with the IDs built into the SQL text, and row values
' pass through SYRINEXConvert.
Imports System.Data.SqlClient

Public Class clTicketLaden
    ''' <summary>
    ''' Fills the passed Ticket, or a new one, and returns it. If no row has TicketID, the object
    ''' comes back unchanged. A non-zero TicketsID narrows the sub-tickets to that single
    ''' sub-ticket.
    ''' </summary>
    Public Function LoadTicket(TicketID As Integer, Optional TicketsID As Integer = Nothing, Optional ByRef Ticket As clTemplateTicket = Nothing, Optional UnterticketsOhneDetails As Boolean = False) As clTemplateTicket
        If Ticket Is Nothing Then Ticket = New clTemplateTicket
        Dim dt_AdresseDaten As DataTable = db.Ticket.SQLausführen("Select ID,Status,Adresse,TicketNR,Bezeichnung,Abgeschlossen,Prioritaet from ticket where ID=" & TicketID, False)
        If dt_AdresseDaten.Rows.Count > 0 Then
            Dim row As DataRow = dt_AdresseDaten.Rows(0)
            Ticket.ID = row("ID")
            Ticket.Status = SYRINEXConvert.ToInt(row("Status"))
            Ticket.AdresseID = SYRINEXConvert.ToInt(row("Adresse"))
            Ticket.TicketNr = SYRINEXConvert.ToStr(row("TicketNR"))
            Ticket.Prioritaet = SYRINEXConvert.ToStr(row("Prioritaet"))
            ' The address is queried only for a positive ID; otherwise Ticket.Adresse is left
            ' untouched.
            If Ticket.AdresseID > 0 Then
                Dim dt_Adresse As DataTable = db.Ticket.SQLausführen("Select * from adressen where ID=" & Ticket.AdresseID.ToString, False)
                If dt_Adresse.Rows.Count > 0 Then
                    Ticket.Adresse = New clTemplateAdresse
                    ' FillClass fills the new instance from row 0 of the result, and the result is
                    ' cast back to clTemplateAdresse.
                    Ticket.Adresse = DirectCast(SYRINEXHelper.FillClass(Ticket.Adresse, dt_Adresse, 0), clTemplateAdresse)
                End If
            End If

            Ticket.Bezeichnung = SYRINEXConvert.ToStr(row("Bezeichnung"))
            Ticket.Abgeschlossen = SYRINEXConvert.ToBool(row("Abgeschlossen"))
            ' Sub-tickets are loaded only when the ticket row exists; UnterticketsOhneDetails
            ' skips their times, texts and activities.
            Ticket.Unterticket = LoadTickets(TicketID, TicketsID, UnterticketsOhneDetails)

        End If
        Return Ticket
    End Function

    ''' <summary>
    ''' Returns all sub-tickets of TicketID or, when TicketsID is non-zero, only the sub-ticket with
    ''' that ID, ignoring TicketID. No matching rows give an empty array.
    ''' </summary>
    Public Function LoadTickets(TicketID As Integer, Optional TicketsID As Integer = Nothing, Optional OhneDetails As Boolean = False) As clTemplateUnterticket()
        Dim ts As New List(Of clTemplateUnterticket)
        Dim dtTickets As DataTable
        ' Left joins keep sub-tickets without contact, type or contact kind, whose names then
        ' arrive as NULL. Ticket_Art is joined twice, for Typ and for Kontaktart, so the aliases
        ' keep the two names apart.
        Dim sqlTicket As String = "Select ts.*,ap.Vorname as ApVorname, ap.[Name] as ApName,ta.Bezeichnung as ArtBezeichnung,KonArt.Bezeichnung as KontaktartBezeichnung " &
                                "from tickets ts " &
                                "left outer Join ansprechpartner ap on ts.Ansprechpartner = ap.ID " &
                                "left outer Join Ticket_Art ta on ts.Typ = ta.ID " &
                                "left outer Join Ticket_Art KonArt on KonArt.ID = ts.Kontaktart "
        ' Comparing an Integer with Nothing compares it with 0, so TicketsID 0 selects by ticket.
        If TicketsID = Nothing Then
            sqlTicket &= String.Format("where ts.TICKETID={0}", TicketID)
        Else
            sqlTicket &= String.Format("where ts.ID={0}", TicketsID)
        End If
        dtTickets = db.Ticket.SQLausführen(sqlTicket, False)
        For Each dtTicket As DataRow In dtTickets.Rows
            Dim u As New clTemplateUnterticket
            u.ID = SYRINEXConvert.ToInt(dtTicket("ID"))
            u.Bezeichnung = SYRINEXConvert.ToStr(dtTicket("Bezeichnung"))
            u.Kontaktart = SYRINEXConvert.ToInt(dtTicket("Kontaktart"))
            u.KontaktartBezeichnung = SYRINEXConvert.ToStr(dtTicket("KontaktartBezeichnung"))
            u.Art = SYRINEXConvert.ToInt(dtTicket("Typ"))
            u.ArtBezeichnung = SYRINEXConvert.ToStr(dtTicket("ArtBezeichnung"))
            u.Status = SYRINEXConvert.ToInt(dtTicket("Status"))
            u.Berechnen = SYRINEXConvert.ToInt(dtTicket("Berechnen"))
            u.BerechnenProzent = SYRINEXConvert.ToInt(dtTicket("Berechnen_prozent"))
            u.Nummer = SYRINEXConvert.ToInt(dtTicket("Nr"))
            ' Two extra queries per sub-ticket read processors and groups from ticket_bearbeiter,
            ' each limited to rows where its own column is not null.
            u.Mitarbeiter = SYRINEXConvert.ToIntArray(db.Ticket.SQLausführen(String.Format("Select Mitarbeiter from ticket_bearbeiter where Tickets = {0} And Mitarbeiter Is Not null", u.ID), False))
            u.Gruppen = SYRINEXConvert.ToIntArray(db.Ticket.SQLausführen(String.Format("Select Gruppe from ticket_bearbeiter where Tickets = {0} And Gruppe Is Not null", u.ID), False))

            u.LastUpdate = SYRINEXConvert.ToDate(dtTicket("LastUpdate"))
            u.Termin = SYRINEXConvert.ToDate(dtTicket("Erinnerung"))

            ' OhneDetails leaves Zeiten, Texte and Taetigkeiten unset, saving per sub-ticket one
            ' time query, one text query, one activity query and one time query per activity.
            If Not OhneDetails Then
                Dim clz As New clZeitenLaden
                u.Zeiten = clz.LoadTimesTickets(u.ID)
                u.Texte = LoadTexts(u.ID)
                u.Taetigkeiten = LoadTaetigkeiten(u.ID)
            End If

            ' The contact object is created for every sub-ticket, including one whose
            ' Ansprechpartner is NULL, with names from the left join.
            u.AnsprechpartnerFull = New clTemplateAnsprechpartner(SYRINEXConvert.ToInt(dtTicket("Ansprechpartner")), SYRINEXConvert.ToStr(dtTicket("ApVorname")), SYRINEXConvert.ToStr(dtTicket("ApName")))

            ts.Add(u)
        Next
        Return ts.ToArray
    End Function

    ''' <summary>
    ''' Returns the non-deleted texts of one sub-ticket with Art below 4, newest first, each joined
    ''' to its employee.
    ''' </summary>
    Public Function LoadTexts(Tickets As Integer) As clTemplateTicketText()
        Dim sql As String = "Select tt.*,m.ID as MitarbeiterID, m.Vorname, m.Name from TicketTexte tt " &
            "left outer Join mitarbeiter m on tt.Mitarbeiter = m.ID " &
            "where (tt.Geloescht is null or tt.Geloescht = 0) " &
            String.Format("and tt.TicketsID={0} and tt.Art < 4 ", Tickets) &
            "order by tt.Datum DESC"
        Dim List As New List(Of clTemplateTicketText)
        Dim dt As DataTable = db.Ticket.SQLausführen(sql, False)
        For Each row As DataRow In dt.Rows
            Dim text As New clTemplateTicketText
            text.VonHeader = SYRINEXConvert.ToStr(row("Von"))
            text.RtfText = SYRINEXConvert.ToStr(row("RtfText"))
            text.PlainText = SYRINEXConvert.ToStr(row("PlainText"))
            ' With RTF present, the stored PlainText is replaced by the text a
            ' RichEditDocumentServer extracts from that RTF.
            If text.RtfText <> "" Then
                Dim plaintextDokument As New DevExpress.XtraRichEdit.RichEditDocumentServer
                plaintextDokument.RtfText = text.RtfText
                text.PlainText = plaintextDokument.Text
                plaintextDokument.Dispose()
            End If
            text.Datum = SYRINEXConvert.ToDate(row("Datum"))
            ' The query aliases m.ID as MitarbeiterID next to Vorname and Name, the same columns
            ' LoadTimes selects before building clTemplateMitarbeiter from a row.
            text.MitarbeiterOb = New clTemplateMitarbeiter(row)
            List.Add(text)
        Next
        Return List.ToArray
    End Function

    Public Function LoadTaetigkeiten(Tickets As Integer) As clTemplateTaetigkeiten()
        ' No ORDER BY is used, so rows come in database order; Sort is only copied onto each
        ' object.
        Dim dtTaetigkeiten As DataTable = db.Ticket.SQLausführen("Select * from Taetigkeiten where TicketsID = " & Tickets.ToString, False)
        Dim rel As New List(Of clTemplateTaetigkeiten)
        For Each row As DataRow In dtTaetigkeiten.Rows
            Dim ts As New clTemplateTaetigkeiten
            ts.Bezeichnung = SYRINEXConvert.ToStr(row("Bezeichnung"))
            ts.Abgeschlossen = SYRINEXConvert.ToBool(row("Abgeschlossen"))
            ts.Sort = SYRINEXConvert.ToInt(row("Sort"))
            Dim clz As New clZeitenLaden
            ' Each activity triggers its own time query keyed by the activity row ID.
            ts.Zeiten = clz.LoadTimesTaetigkeiten(CType(row("ID"), Integer))
            rel.Add(ts)
        Next

        Return rel.ToArray
    End Function

End Class
