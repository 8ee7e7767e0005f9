''' <summary>
''' Loads all entries shown for a ticket's text history and turns them into a fixed-layout DataTable
''' for display. GetTicketTexte queries TicketTexte joined with the employee names, applying an
''' optional activity filter and an entry-type filter. When nothing is found and no filter is
''' active, it first migrates the legacy texts stored on the tickets row and any pending chat
''' messages into new entries through cl_TicketTexteDatenbank, then queries again. Each result row
''' is classified into an entry kind that decides how it is shown.
''' </summary>
Public Class cl_TicketTexteLaden
    Private cl_ttDB As cl_TicketTexteDatenbank

    Public Sub New()
        cl_ttDB = New cl_TicketTexteDatenbank
    End Sub
    ''' <summary>
    ''' Erzeugt die Struktur der DataTable
    ''' </summary>
    Private Shared Function GetDt() As DataTable
        ' Column order matters because rows are added positionally: rtfText, then the header text
        ' (in Bearbeiter), the entry ID, the VonAdresse value (in VonWem), the entry kind (in
        ' Von), the mail flag, the attachment ID and the date. Only Von and Datum are typed; the
        ' others default to String.
        Dim dt As New DataTable
        dt.Columns.Add("rtfText")
        dt.Columns.Add("Bearbeiter")
        dt.Columns.Add("ID")
        dt.Columns.Add("VonWem")
        dt.Columns.Add("Von", Type.GetType("System.Int32"))
        dt.Columns.Add("Mail")
        dt.Columns.Add("Anhang")
        dt.Columns.Add("Datum", Type.GetType("System.DateTime"))
        Return dt
    End Function
    ''' <summary>
    ''' Lädt alle Ticket-Texte
    ''' </summary>
    Public Function GetTicketTexte(TicketID As Integer,
                                   TicketsID As Integer,
                                   dbArt As String,
                                   dbConnstr As String,
                                   Optional Taetigkeit As Integer = 0,
                                   Optional Filter As TextFilter = TextFilter.Keiner) As DataTable
        ' Any exception is logged and the method returns Nothing, so callers must handle a missing
        ' table as well as an empty one.
        Try
            Dim dt_returnTexte As DataTable
            Dim sql As String
            dt_returnTexte = GetDt()
            sql = ""
            Dim Texte As DataTable

            If Taetigkeit > 0 Then
                sql = " and Taetigkeit=" & Taetigkeit.ToString
            End If

            ' The Select runs only when the enum converts to True, that is when its numeric value
            ' is nonzero. Each filter value adds exactly one extra condition to the WHERE clause.
            If Filter Then
                Select Case Filter
                    Case TextFilter.EigeneEinträge
                        sql &= " and tt.VonAdresse = 0"
                    Case TextFilter.VonAdresse
                        sql &= " and tt.VonAdresse > 0"
                    Case TextFilter.Emails
                        sql &= " and tt.Mail = 1"
                    Case TextFilter.Notizen
                        sql &= " and tt.Art = 4"
                End Select
            End If

            ' Entries are selected by TicketsID only; TicketID is used solely for the migration
            ' below. Deleted entries (Geloescht = 1) are excluded, and rows come newest first.
            Dim strWhereTickets As String = "and tt.TicketsID = " & TicketsID & sql

            Dim strSqlText As String = "Select tt.*, m.Vorname, m.Name " &
                                   "from TicketTexte tt " &
                                   "left outer Join mitarbeiter m on tt.Mitarbeiter = m.ID " &
                                   "where (tt.Geloescht is null or tt.Geloescht = 0) " & strWhereTickets & " order by tt.Datum DESC"

            Texte = db.Ticket.SQLausführen(strSqlText, False)

            ' Migration is attempted only for an unfiltered, empty result. A filtered empty result
            ' may just mean that no entry matches, and migrating then could create entries the
            ' unfiltered view already has.
            If Taetigkeit = 0 And Filter = TextFilter.Keiner Then
                If Texte.Rows.Count = 0 Then
                    AlteTicketTexteUebernehmen(db.Ticket, TicketID, TicketsID)
                    AlteChatNachrichtenUebernehmen(db.Ticket, TicketID, TicketsID)
                    Texte = db.Ticket.SQLausführen(strSqlText, False)
                End If
            End If

            For iRow = 0 To Texte.Rows.Count - 1
                Dim strTxt As String = ""
                Dim strplain As String = ""
                ' A NULL Datum leaves this at DateTime.MinValue, which then appears in the default
                ' header and the Datum column.
                Dim dtDatum As DateTime = Nothing
                Dim strVorname As String = ""
                Dim VonAdresse As Integer = 0
                Dim Eintragsart As Integer = 0
                Dim Art As Integer = 0
                Dim strVon As String = ""
                Dim AnhangID As Integer = 0

                If Not IsDBNull(Texte.Rows(iRow)("VonAdresse")) Then
                    VonAdresse = Texte.Rows(iRow)("VonAdresse")
                End If

                If Not IsDBNull(Texte.Rows(iRow)("RtfText")) Then
                    strTxt = Texte.Rows(iRow)("RtfText").ToString
                End If

                If Not IsDBNull(Texte.Rows(iRow)("PlainText")) Then
                    strplain = Texte.Rows(iRow)("PlainText").ToString
                End If

                If Not IsDBNull(Texte.Rows(iRow)("Datum")) Then
                    dtDatum = CDate(Texte.Rows(iRow)("Datum").ToString)
                End If

                If Not IsDBNull(Texte.Rows(iRow)("Vorname")) Then
                    strVorname = Texte.Rows(iRow)("Vorname").ToString
                End If

                If Not IsDBNull(Texte.Rows(iRow)("Name")) Then
                    strVorname &= " " & Texte.Rows(iRow)("Name").ToString
                End If

                If Not IsDBNull(Texte.Rows(iRow)("Art")) Then
                    Art = Texte.Rows(iRow)("Art")
                End If

                If Not IsDBNull(Texte.Rows(iRow)("Von")) Then
                    strVon = Texte.Rows(iRow)("Von").ToString
                End If

                ' Without a stored header the header becomes "Vorname Name - Datum". A NULL
                ' surname still adds a leading space before the date part.
                If strVon = "" Then
                    strVon = String.Format("{0} - {1}", strVorname, dtDatum)
                End If
                If strTxt = "" And Not strplain Is "" Then
                    strTxt = strplain
                End If

                ' Entry kind: 0 for own entries (VonAdresse 0) and 1 for entries from an address.
                ' Intern overrides both with 3, and a mail flag overrides everything with 2, so an
                ' internal mail is shown as kind 2.
                If VonAdresse = 0 Then
                    Eintragsart = 0
                Else
                    Eintragsart = 1
                End If

                If Art > TicketTextArt.Normal Then
                    If Art = TicketTextArt.Intern Then
                        Eintragsart = 3
                    End If
                End If

                Dim ist_email As Boolean = False
                If Not IsDBNull(Texte.Rows(iRow)("Mail")) Then
                    ist_email = Texte.Rows(iRow)("Mail")
                    If ist_email Then
                        Eintragsart = 2
                    End If
                End If

                If Not IsDBNull(Texte.Rows(iRow)("Anhang")) Then
                    AnhangID = Texte.Rows(iRow)("Anhang")
                End If

                ' The eight values match the column order created in GetDt. The ID column is read
                ' without a NULL check, so every entry row is assumed to have an ID.
                dt_returnTexte.Rows.Add(strTxt, strVon, CInt(Texte.Rows(iRow)("ID")), VonAdresse, Eintragsart, ist_email, AnhangID, dtDatum)
            Next


            Return dt_returnTexte

        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts the single tickets row with ID tsID into up to two TicketTexte entries: the
    ''' original ticket text and the reply (Bemerkung). Both are flagged Uebernommen = 1 and saved
    ''' through cl_ttDB. A missing row creates nothing.
    ''' </summary>
    Private Sub AlteTicketTexteUebernehmen(db_bgw As datenbank, tID As Integer, tsID As Integer)
        Dim dt As DataTable

        ' The company comes from the tickets row's own Adresse, falling back to the Adresse of the
        ' parent ticket when that is NULL. Kontaktart is resolved to its label by a subquery.
        dt = db_bgw.SQLausführen("Select " &
                                "ts.Bemerkung,ts.Bemerkung_Text," &
                                    "ts.Ticket,ts.Ticket_Text,ts.LastUpdate," &
                                    "ad.Firma1,mb.Vorname, mb.Name,ts.Bearbeiter," &
                                    "(Select Bezeichnung from Ticket_Art where ID=ts.Kontaktart) as Bez_Kontaktart " &
                                " from tickets ts" &
                                " left outer join adressen ad ON ad.ID = CASE WHEN ts.Adresse is null Then (Select Adresse from ticket where ID = ts.TICKETID) ELSE ts.Adresse end" &
                                " left outer join mitarbeiter mb on ts.Bearbeiter = mb.ID " &
                                " where ts.ID = " & tsID, False)

        If dt.Rows.Count > 0 Then
            Dim strKontakt As String = ""
            If Not IsDBNull(dt.Rows(0)("Bez_Kontaktart")) Then
                strKontakt = dt.Rows(0)("Bez_Kontaktart").ToString
            End If
            If Not IsDBNull(dt.Rows(0)("Ticket")) Then
                Dim strText As String = dt.Rows(0)("Ticket").ToString
                Dim strTicketPlain As String = ""

                If Not IsDBNull(dt.Rows(0)("Ticket_Text")) Then
                    strTicketPlain = dt.Rows(0)("Ticket_Text").ToString
                End If

                ' Without a stored plain text, it is extracted from the RTF by loading it into a
                ' DevExpress RichEditDocumentServer. A ticket whose text is still empty after that
                ' is not migrated.
                If strTicketPlain = "" Then
                    strTicketPlain = New DevExpress.XtraRichEdit.RichEditDocumentServer With {.RtfText = strText}.Text
                End If

                'Wenn es immer noch leer ist - dann übernehmen wir es nicht (war dort nie ein Text drin)
                If Not strTicketPlain = "" Then
                    Dim rttNeu As New stru_TicketText
                    ' Only the in-memory row is changed here; the tickets table keeps its NULL.
                    If IsDBNull(dt.Rows(0)("LastUpdate")) Then
                        dt.Rows(0)("LastUpdate") = Date.Now
                    End If
                    rttNeu.Mitarbeiter = dt.Rows(0)("Bearbeiter")
                    ' The ticket text is dated 10 seconds before LastUpdate, while the reply below
                    ' uses LastUpdate itself. With the newest-first ordering the reply therefore
                    ' always sorts above the original text instead of tying with it.
                    rttNeu.Datum = CDate(dt.Rows(0)("LastUpdate")).AddSeconds(-10)
                    rttNeu.PlainText = strTicketPlain
                    rttNeu.RtfText = strText
                    ' A nonzero VonAdresse makes GetTicketTexte classify the entry as coming from
                    ' an address (kind 1) unless it is a mail.
                    rttNeu.VonAdresse = 1
                    If IsDBNull(dt.Rows(0)("Firma1")) Then
                        rttNeu.Von_Header = dt.Rows(0)("LastUpdate").ToString
                    Else
                        rttNeu.Von_Header = String.Format("{0} / {1}", dt.Rows(0)("Firma1"), CDate(dt.Rows(0)("LastUpdate")))
                    End If
                    rttNeu.TicketID = tID
                    rttNeu.TicketsID = tsID
                    rttNeu.Uebernommen = 1

                    ' If the ticket has an attachment named 'Problem', the text is linked to it
                    ' and flagged as a mail, so it is shown as entry kind 2.
                    Dim dt_mail As DataTable = db_bgw.SQLausführen("Select ID from Ticket_Anhaenge where Bezeichnung='Problem' and Tickets_ID=" & tsID.ToString, False)
                    If dt_mail.Rows.Count > 0 Then
                        If Not IsDBNull(dt_mail.Rows(0)("ID")) Then
                            rttNeu.AnhangID = DirectCast(dt_mail.Rows(0)("ID"), Integer)
                            rttNeu.Mail = True
                        End If
                    End If

                    cl_ttDB.EintragSpeichern(rttNeu, db_bgw)
                End If
            End If

            'Antwort
            If Not IsDBNull(dt.Rows(0)("Bemerkung")) And Not IsDBNull(dt.Rows(0)("Bemerkung_Text")) Then
                Dim strText As String = dt.Rows(0)("Bemerkung").ToString
                Dim strTicketPlain As String = dt.Rows(0)("Bemerkung_Text").ToString
                ' The reply is migrated only when both its RTF and plain columns are non-NULL and
                ' the plain text is not empty. Its header uses the assigned employee's name, with
                ' a space only when both name parts exist.
                If strTicketPlain <> "" Then
                    'Wer hat es eingegeben?
                    Dim von_header = ""
                    If Not IsDBNull(dt.Rows(0)("Vorname")) Then
                        von_header = dt.Rows(0)("Vorname").ToString
                    End If
                    If Not IsDBNull(dt.Rows(0)("Name")) Then
                        If Not von_header = "" Then von_header &= " "
                        von_header &= dt.Rows(0)("Name").ToString
                    End If

                    Dim rttNeu As New stru_TicketText
                    ' Without a LastUpdate the reply is dated now, as the description above is.
                    If IsDBNull(dt.Rows(0)("LastUpdate")) Then dt.Rows(0)("LastUpdate") = Date.Now
                    rttNeu.Mitarbeiter = dt.Rows(0)("Bearbeiter")
                    rttNeu.Datum = dt.Rows(0)("LastUpdate")
                    rttNeu.PlainText = strTicketPlain
                    rttNeu.RtfText = strText
                    ' VonAdresse 0 marks the reply as the company's own entry (kind 0).
                    rttNeu.VonAdresse = 0
                    rttNeu.Von_Header = String.Format("{0} / {1}", von_header, CDate(dt.Rows(0)("LastUpdate")))
                    rttNeu.TicketID = tID
                    rttNeu.TicketsID = tsID
                    rttNeu.Uebernommen = 1
                    cl_ttDB.EintragSpeichern(rttNeu, db_bgw)
                End If
            End If

        End If

    End Sub

    Private Sub AlteChatNachrichtenUebernehmen(db_bgw As datenbank, tID As Integer, tsID As Integer)
        ' The name concatenation is written per database dialect: databases whose art is "my" get
        ' Concat(...), all others the + operator.
        Dim my_strAusMitarbeiterID As String = "mb.Vorname + ' ' + mb.Name"
        If db_bgw.art = "my" Then
            my_strAusMitarbeiterID = "Concat(mb.Vorname, ' ', mb.Name)"
        End If
        ' Only chat rows still marked as not migrated (Uebernommen NULL) are read, so
        ' already-migrated messages are not copied a second time.
        Dim dt_Chat As DataTable = db_bgw.SQLausführen(String.Format("Select c.*," &
                                                                     "(Select {0} from mitarbeiter mb where mb.ID = c.von_Mitarbeiter) as MitarbeiterName " &
                                                                     "from Chat c where c.TicketsID = {1} and c.Uebernommen is Null", my_strAusMitarbeiterID, tsID), False)

        If dt_Chat.Rows.Count > 0 Then
            For Each dr_chat As DataRow In dt_Chat.Rows
                ' Defaults for NULL columns: the current time as date, employee ID 0, and the name
                ' "Unbekannt" in the header.
                Dim datum As Date = Date.Now
                Dim nachricht_rtf As String = ""
                Dim nachricht_txt As String = ""
                Dim AusMitarbeiterID As Integer
                Dim AusMitarbeiterName As String = "Unbekannt"
                If Not IsDBNull(dr_chat.Item("von_Mitarbeiter")) Then
                    AusMitarbeiterID = dr_chat.Item("von_Mitarbeiter")
                End If
                If Not IsDBNull(dr_chat.Item("Datum")) Then
                    datum = dr_chat.Item("Datum")
                End If
                If Not IsDBNull(dr_chat.Item("nachricht_rtf")) Then
                    nachricht_rtf = dr_chat.Item("nachricht_rtf").ToString
                End If
                If Not IsDBNull(dr_chat.Item("nachricht_txt")) Then
                    nachricht_txt = dr_chat.Item("nachricht_txt").ToString
                End If
                If Not IsDBNull(dr_chat.Item("MitarbeiterName")) Then
                    AusMitarbeiterName = dr_chat.Item("MitarbeiterName").ToString
                End If

                ' The RTF falls back to the plain text. A message with both texts empty is skipped
                ' and never saved.
                If nachricht_rtf = "" Then nachricht_rtf = nachricht_txt
                If Not (nachricht_rtf = "" And nachricht_txt = "") Then
                    Dim rttNeu As New stru_TicketText
                    rttNeu.Mitarbeiter = AusMitarbeiterID
                    rttNeu.Datum = datum
                    rttNeu.PlainText = nachricht_txt
                    rttNeu.RtfText = nachricht_rtf
                    rttNeu.VonAdresse = 0
                    rttNeu.Von_Header = String.Format("{0} / {1}", AusMitarbeiterName, datum)
                    rttNeu.TicketID = tID
                    rttNeu.TicketsID = tsID
                    rttNeu.Uebernommen = 1
                    ' Chat messages are stored as internal entries, so GetTicketTexte shows them
                    ' as kind 3.
                    rttNeu.Art = TicketTextArt.Intern
                    ' The update that follows marks every pending chat row of this TicketsID, not
                    ' just this message, because only placeholder {1} is used. The loop still
                    ' walks the rows already loaded, so the remaining messages are saved anyway.
                    cl_ttDB.EintragSpeichern(rttNeu, db_bgw)
                    'markieren
                    db_bgw.SQLausführen(String.Format("Update Chat set Uebernommen=1 where TicketsID = {1} and Uebernommen is Null", my_strAusMitarbeiterID, tsID), False)
                End If

            Next
        End If

    End Sub
End Class
