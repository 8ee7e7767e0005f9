' Saves a ticket template to the database and returns its ID, or 0. The ticket row in table ticket
' is loaded or created through a DataSet, filled from the template and saved. Its sub-tickets are
' then written to table tickets together with their workers and groups, a log entry with
' per-worker notification rows, their texts and their attachment files. New IDs are read back as
' the highest matching ID and written into the template objects, so the later steps and the caller
' use them. A failed save or an uncaught exception returns 0.
Imports System.Data.SqlClient
Public Class clTicketSpeichern

    ''' <summary>
    ''' Ticket is passed ByRef, so the caller sees the new ID assigned for a new ticket. Returns the
    ''' ticket ID only when a sub-ticket is processed through to the end. It returns 0 when Ticket
    ''' is Nothing, when an existing ID has no row, when a save fails or when there are no
    ''' sub-tickets.
    ''' </summary>
    Public Function TicketSpeichern(ByRef Ticket As clTemplateTicket) As Integer
        Try
            If Ticket IsNot Nothing Then
                Dim ds As New DataSet
                Dim SQL As String = ""
                Dim cols As String = "ID,Datum,LDatum,LastUpdate,Adresse,Mitarbeiter,Ersteller,Bezeichnung,Art,Sichtbar,Abgeschlossen,Status_ID"
                ' ID 0 means a new ticket. The ID=0 query is expected to return no rows and only
                ' supplies the column layout, and Rows.Add appends the blank row that every later
                ' step fills in as Rows(0).
                If Ticket.ID = 0 Then
                    SQL = "Select {0} from ticket where ID=0"
                    SQL = String.Format(SQL, cols)
                    ds = db.Ticket.get_Dataset(SQL, ds, "Ticket")
                    ds.Tables(0).Rows.Add()
                Else
                    SQL = "Select {0} from ticket where ID=" & Ticket.ID.ToString
                    SQL = String.Format(SQL, cols)
                    ds = db.Ticket.get_Dataset(SQL, ds, "Ticket")
                End If

                ' An existing ID that matches no row skips every write and falls through to Return
                ' 0.
                If ds.Tables(0).Rows.Count > 0 Then
                    ' A default Date has 0 ticks, so an unset date leaves all three date columns
                    ' untouched. A set date is written to Datum, LDatum and LastUpdate alike, also
                    ' on updates.
                    If Ticket.Datum.Ticks > 0 Then
                        ds.Tables(0).Rows(0)("Datum") = Ticket.Datum
                        ds.Tables(0).Rows(0)("LDatum") = Ticket.Datum
                        ds.Tables(0).Rows(0)("LastUpdate") = Ticket.Datum
                    End If
                    ' An ID of 0 leaves the column as loaded, which is DBNull for a new row. The
                    ' same rule applies to the worker below, which fills both Mitarbeiter and
                    ' Ersteller.
                    If Ticket.AdresseID > 0 Then
                        ds.Tables(0).Rows(0)("Adresse") = Ticket.AdresseID
                    End If

                    If Ticket.LetzterBearbeiter > 0 Then
                        ds.Tables(0).Rows(0)("Mitarbeiter") = Ticket.LetzterBearbeiter
                        ds.Tables(0).Rows(0)("Ersteller") = Ticket.LetzterBearbeiter
                    End If

                    If Not Ticket.Bezeichnung Is Nothing Then
                        If Not Ticket.Bezeichnung = "" Then
                            ' An empty or Nothing description is never written. Any other
                            ' description passes through db.Ticket.ClearText before it is stored.
                            ds.Tables(0).Rows(0)("Bezeichnung") = db.Ticket.ClearText(Ticket.Bezeichnung)
                        End If
                    End If
                    ' These three fixed values are set on every save, so updating an existing
                    ' ticket also resets Abgeschlossen to 0.
                    ds.Tables(0).Rows(0)("Art") = 7
                    ds.Tables(0).Rows(0)("Sichtbar") = 1
                    ds.Tables(0).Rows(0)("Abgeschlossen") = 0
                    Try
                        ' Takes the first status by Sort, counting only rows that are not marked
                        ' deleted, where NULL counts as not deleted. If the table yields no row,
                        ' Rows(0) throws, the empty Catch swallows it and Status_ID keeps its
                        ' loaded value.
                        Dim dt As DataTable = db.Ticket.SQLausführen("Select Top 1 ID from Ticket_Status where Geloescht <> 1 or Geloescht is null order by Sort", False)
                        ds.Tables(0).Rows(0)("Status_ID") = CInt(dt.Rows(0)(0))
                    Catch ex As Exception

                    End Try

                    ' The same select text that produced the DataSet is passed along with it for
                    ' saving. A failed save aborts before any sub-ticket work.
                    If db.Ticket.save_Dataset({SQL}, ds) = False Then
                        Return 0
                    End If
                    ' The highest ID in ticket is taken as the row just inserted, then handed to
                    ' clTicketNummer.SetNextTicketNummer.
                    If Ticket.ID = 0 Then
                        'Ticket ID auslesen
                        Dim dtI As DataTable = db.Ticket.SQLausführen("Select top 1 ID from ticket order by id desc", False)
                        If dtI.Rows.Count > 0 Then
                            Ticket.ID = dtI.Rows(0)(0)
                            Call clTicketNummer.SetNextTicketNummer(Ticket.ID)
                        End If
                    End If
                    ' Sub-tickets are only written once the ticket has a positive ID, because
                    ' every sub-ticket row, worker row and log row references it.
                    If Ticket.ID > 0 Then
                        If Not Ticket.Unterticket Is Nothing Then
                            For Each UT As clTemplateUnterticket In Ticket.Unterticket
                                Dim ds2 As New DataSet
                                Dim SQL2 As String = ""
                                Dim cols2 As String = "ID,TICKETID,Typ,Adresse,Ansprechpartner,Email_empfaenger,Email_CC,Kontaktart"
                                ' Uses the same pattern as the ticket: a schema-only query plus a
                                ' blank row for a new sub-ticket, or a load by ID for an existing
                                ' one.
                                If UT.ID = 0 Then
                                    SQL2 = String.Format("Select {0} from tickets where ID=0", cols2)
                                    ds2 = db.Ticket.get_Dataset(SQL2, ds2, "Tickets")
                                    ds2.Tables(0).Rows.Add()
                                Else
                                    SQL2 = String.Format("Select {0} from tickets where ID={1}", cols2, UT.ID)
                                    ds2 = db.Ticket.get_Dataset(SQL2, ds2, "Tickets")
                                End If

                                If ds2.Tables(0).Rows.Count > 0 Then
                                    ' TICKETID is always set, so an existing sub-ticket is moved
                                    ' under this ticket if it pointed elsewhere.
                                    ds2.Tables(0).Rows(0)("TICKETID") = Ticket.ID
                                    If UT.Art > 0 Then
                                        ds2.Tables(0).Rows(0)("Typ") = UT.Art
                                    End If
                                    ' A sub-ticket without its own address inherits the ticket's
                                    ' address. The value is written back into UT as well.
                                    If UT.Adresse = 0 Then
                                        UT.Adresse = Ticket.AdresseID
                                    End If
                                    If UT.Adresse > 0 Then
                                        ds2.Tables(0).Rows(0)("Adresse") = UT.Adresse
                                    End If
                                    If UT.Ansprechpartner > 0 Then
                                        ds2.Tables(0).Rows(0)("Ansprechpartner") = UT.Ansprechpartner
                                    End If
                                    If UT.Kontaktart > 0 Then
                                        ds2.Tables(0).Rows(0)("Kontaktart") = UT.Kontaktart
                                    End If
                                    If Not UT.EmailEmpfaenger = "" Then
                                        ds2.Tables(0).Rows(0)("Email_empfaenger") = UT.EmailEmpfaenger
                                    End If
                                    If Not UT.EmailCC = "" Then
                                        ds2.Tables(0).Rows(0)("Email_CC") = UT.EmailCC
                                    End If

                                    ' A failed sub-ticket save returns 0 even though the ticket
                                    ' row was already saved.
                                    If db.Ticket.save_Dataset({SQL2}, ds2) = False Then
                                        Return 0
                                    End If

                                    ' The new sub-ticket ID is the highest tickets ID that belongs
                                    ' to this ticket.
                                    If UT.ID = 0 Then
                                        'Unterticket ID auslesen
                                        Dim dtI As DataTable = db.Ticket.SQLausführen("Select top 1 ID from tickets where TICKETID=" & Ticket.ID.ToString & " order by ID desc", False)
                                        If dtI.Rows.Count > 0 Then
                                            UT.ID = CInt(dtI.Rows(0)("ID"))
                                        End If
                                    End If

                                    If UT.ID > 0 Then
                                        If UT.Mitarbeiter Is Nothing Then
                                            ' An empty array lets the For Each and the Length
                                            ' check below run without a Nothing check.
                                            ReDim UT.Mitarbeiter(-1)
                                        End If
                                        'Bearbeiter in DB übertragen
                                        For Each MA As Integer In UT.Mitarbeiter
                                            ' Rows are only inserted here and never compared with
                                            ' existing ones. There is one row per worker, then one
                                            ' per group.
                                            db.Ticket.SQLausführen(String.Format("Insert Into ticket_bearbeiter (Ticket,Tickets,Mitarbeiter) VALUES ({0},{1},{2})", Ticket.ID, UT.ID, MA), False)
                                        Next
                                        If Not UT.Gruppen Is Nothing Then
                                            For Each Gruppe As Integer In UT.Gruppen
                                                db.Ticket.SQLausführen(String.Format("Insert Into ticket_bearbeiter (Ticket,Tickets,Gruppe) VALUES ({0},{1},{2})", Ticket.ID, UT.ID, Gruppe), False)
                                            Next
                                        End If

                                        'Log schreiben
                                        Dim SQL_Log As String = "Insert Into [log] (Art,Beschreibung,Datum,Angemeldet,Mitarbeiter,TicketID,TicketsID) VALUES ({0},'{1}',@Datum,@Angemeldet,{3},{4},{5})"
                                        Dim Log_MA As String = "E-Mail"
                                        ' The log's Angemeldet text is a worker's full name only
                                        ' when exactly one positive worker ID is assigned. For
                                        ' example, {5} gives "Vorname Name" of worker 5, while {5,
                                        ' 7} or {0} gives "E-Mail".
                                        If UT.Mitarbeiter.Length = 1 Then
                                            If UT.Mitarbeiter(0) > 0 Then
                                                Dim dtMA As DataTable = db.Ticket.SQLausführen("Select Vorname, Name from mitarbeiter where ID=" & UT.Mitarbeiter(0).ToString, False)
                                                Log_MA = String.Format("{0} {1}", dtMA.Rows(0)("Vorname"), dtMA.Rows(0)("Name"))
                                            End If
                                        End If
                                        ' Fills in the date for the log and the caller. This comes
                                        ' after the ticket row was saved, so that row's date
                                        ' columns stay unset.
                                        If Ticket.Datum.Ticks = 0 Then
                                            Ticket.Datum = Date.Now
                                        End If

                                        ' Gives Art 0, the fixed description and Mitarbeiter 0,
                                        ' plus the ticket and sub-ticket IDs. Log_MA fills the
                                        ' unused {2} slot and reaches the row only through
                                        ' @Angemeldet.
                                        SQL_Log = String.Format(SQL_Log, 0, "E-Mail zu Ticket", Log_MA, 0, Ticket.ID, UT.ID)
                                        Dim dtLog As DataTable = db.Ticket.SQLausführen(SQL_Log, New SqlClient.SqlParameter() {New SqlClient.SqlParameter With {.ParameterName = "@Datum", .Value = Ticket.Datum}, New SqlClient.SqlParameter With {.ParameterName = "@Angemeldet", .Value = Log_MA}})
                                        ' The first cell of the returned table is used as Log_ID.
                                        ' Without a returned row, no notification rows are
                                        ' created.
                                        If dtLog.Rows.Count > 0 Then
                                            Dim LogID As Integer = dtLog.Rows(0)(0)
                                            ' Adds one unseen, unopened entry for every worker row
                                            ' of this sub-ticket in ticket_bearbeiter, including
                                            ' rows from earlier saves.
                                            SQL_Log = String.Format("INSERT INTO Log_Mitarbeiter (Log_ID, Mitarbeiter,Gesehen,Geoeffnet) Select {0},Mitarbeiter,0,0 from ticket_bearbeiter where Tickets = {1} and Mitarbeiter is not null", LogID, UT.ID)
                                            db.Ticket.SQLausführen(SQL_Log, False)

                                            ' Adds an entry for each member of every group
                                            ' assigned to this sub-ticket. These are marked with
                                            ' Gruppe 1 to tell them apart from direct assignments.
                                            SQL_Log = String.Format("INSERT INTO Log_Mitarbeiter (Log_ID,Mitarbeiter,Gesehen,Gruppe,Geoeffnet) Select {0},gm.Mitarbeiter,0,1,0 from gruppen_mitarbeiter gm Inner join ticket_bearbeiter tb on gm.Gruppe = tb.Gruppe where tb.Tickets = {1} ", LogID, UT.ID)
                                            db.Ticket.SQLausführen(SQL_Log, False)
                                        End If

                                        ' Each text is stored as a taken-over normal mail text
                                        ' with Uebernommen, VonAdresse and Mail all 1. A worker ID
                                        ' of 0 and Nothing texts become NULL.
                                        For Each txt As clTemplateTicketText In UT.Texte
                                            Dim SQL_Txt As String = "Insert Into TicketTexte ([TicketID],[TicketsID],[Mitarbeiter],[Datum],[PlainText],[RtfText],[Uebernommen],[Art],[VonAdresse],[Von],[Mail],[MailID]) VALUES (@TicketID,@TicketsID,@Mitarbeiter,@Datum,@PlainText,@RtfText,@Uebernommen,@Art,@VonAdresse,@Von,@Mail,@MailID)"
                                            Dim ls As New List(Of SqlClient.SqlParameter)

                                            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@TicketID", .Value = Ticket.ID})
                                            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@TicketsID", .Value = UT.ID})
                                            If txt.Mitarbeiter > 0 Then
                                                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@Mitarbeiter", .Value = txt.Mitarbeiter})
                                            Else
                                                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@Mitarbeiter", .Value = DBNull.Value})
                                            End If

                                            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@Datum", .Value = txt.Datum})
                                            If txt.PlainText Is Nothing Then
                                                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@PlainText", .Value = DBNull.Value})
                                            Else
                                                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@PlainText", .Value = txt.PlainText})
                                            End If

                                            If txt.RtfText Is Nothing Then
                                                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@RtfText", .Value = DBNull.Value})
                                            Else
                                                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@RtfText", .Value = txt.RtfText})
                                            End If

                                            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@Uebernommen", .Value = 1})
                                            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@Art", .Value = CInt(TicketTextArt.Normal)})

                                            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@VonAdresse", .Value = 1})
                                            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@Von", .Value = txt.VonHeader})
                                            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@Mail", .Value = 1})

                                            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "@MailID", .Value = txt.MailID})

                                            db.Ticket.SQLausführen(SQL_Txt, ls.ToArray)

                                        Next

                                        If Not UT.Anhaenge Is Nothing Then
                                            For Each anhang As clTemplateTicketsAnhang In UT.Anhaenge
                                                If Not anhang.Data Is Nothing Then
                                                    'Datei direkt hier am richtigen Ort speichern
                                                    Try
                                                        ' The base folder comes from the INI entry
                                                        ' Anhaenge_pfad/Pfad. Each ticket gets a subfolder
                                                        ' named after its ID.
                                                        Dim datei As String = db.INI.WertLesen("Anhaenge_pfad", "Pfad", "", 1024)
                                                        datei = IO.Path.Combine(datei, Ticket.ID.ToString)
                                                        ' File.Exists is false for a folder, so
                                                        ' CreateDirectory runs every time. It does nothing
                                                        ' when the folder already exists.
                                                        If Not IO.File.Exists(datei) Then
                                                            IO.Directory.CreateDirectory(datei)
                                                        End If

                                                        ' Adding the trailing separator keeps a sibling such
                                                        ' as ...\1234 from passing the prefix test for
                                                        ' ...\123. A name like "..\124\x" resolves outside
                                                        ' the ticket folder and is rejected.
                                                        Dim ordner As String = IO.Path.GetFullPath(datei).TrimEnd(IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                                                        datei = IO.Path.Combine(datei, anhang.Identifikation)
                                                        If Not IO.Path.GetFullPath(datei).StartsWith(ordner, StringComparison.OrdinalIgnoreCase) Then
                                                            Throw New IO.IOException("Ungültiger Dateiname für Anhang: " & anhang.Identifikation)
                                                        End If
                                                        ' An existing file with the same name is
                                                        ' overwritten.
                                                        IO.File.WriteAllBytes(datei, anhang.Data)

                                                        Dim lsAnhang As New List(Of SqlClient.SqlParameter)
                                                        ' The full file path is stored as Identifikation.
                                                        ' Bezeichnung is always 'Datei', and a Nothing
                                                        ' description becomes an empty string.
                                                        lsAnhang.Add(New SqlClient.SqlParameter With {.ParameterName = "@Identifikation", .Value = datei})
                                                        lsAnhang.Add(New SqlClient.SqlParameter With {.ParameterName = "@Beschreibung", .Value = If(anhang.Bezeichnung, "")})
                                                        db.Ticket.SQLausführen("Insert into Ticket_Anhaenge (Ticket_ID,Tickets_ID,Bezeichnung,Identifikation,Beschreibung) VALUES (" & Ticket.ID & "," & UT.ID & ",'" & "Datei" & "',@Identifikation,@Beschreibung)", lsAnhang.ToArray)

                                                    Catch ex As Exception
                                                        ' A failing attachment is logged and skipped, and
                                                        ' the remaining attachments are still processed.
                                                        SYRINEXLog.Write(ex, Me)
                                                    End Try

                                                End If
                                            Next
                                        End If

                                        ' Returning here ends the method after the first
                                        ' sub-ticket that reaches this point, so any later entries
                                        ' in Ticket.Unterticket are not processed.
                                        Return Ticket.ID
                                    End If
                                End If
                            Next

                        End If
                    End If

                End If

            End If

            Return 0

        Catch ex As Exception
            ' Nothing here undoes writes made before the exception, so rows saved earlier stay in
            ' place while 0 is returned.
            SYRINEXLog.Write(ex, Me)
        End Try

        Return 0
    End Function

End Class
