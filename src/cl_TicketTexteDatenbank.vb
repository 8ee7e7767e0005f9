''' <summary>
''' Inserts or updates one row of TicketTexte from a stru_TicketText and returns its ID, or 0. The
''' ID decides the path: 0 builds an INSERT that also sets the ticket links and Uebernommen, while
''' any other ID builds an UPDATE on that ID. Zero-valued optional IDs are sent as NULL. The
''' statement runs on db2 when one is given, otherwise on db.Ticket.
''' </summary>
Public Class cl_TicketTexteDatenbank

    ''' <summary>
    ''' For an insert, the first cell of the returned table is taken as the new ID. For an update,
    ''' tt.ID is returned unchanged. Exceptions are logged and yield 0.
    ''' </summary>
    Public Function EintragSpeichern(tt As stru_TicketText, Optional db2 As datenbank = Nothing) As Integer
        Try
            Dim SQL As String
            'Erstellen
            If tt.ID = 0 Then
                SQL = "Insert Into TicketTexte (TicketID, TicketsID, Mitarbeiter,Datum,PlainText,RtfText,Uebernommen,VonAdresse,Von,Anhang,Mail,Art,Taetigkeit,MailID) VALUES (@TicketID, @TicketsID, @Mitarbeiter,@Datum,@PlainText,@RtfText,@Uebernommen,@VonAdresse,@Von,@Anhang,@Mail,@Art,@Taetigkeit,@MailID)"
            Else
                SQL = "Update TicketTexte Set Datum=@Datum,PlainText=@PlainText,RtfText=@RtfText,Mitarbeiter=@Mitarbeiter,VonAdresse=@VonAdresse,Von=@Von,Anhang=@Anhang,Mail=@Mail,Art=@Art,Taetigkeit=@Taetigkeit,MailID=@MailID where ID=" & tt.ID
            End If
            Dim ls As New List(Of SqlClient.SqlParameter)
            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "Mitarbeiter", .Value = tt.Mitarbeiter})
            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "Datum", .Value = tt.Datum})
            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "PlainText", .Value = tt.PlainText})
            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "RtfText", .Value = tt.RtfText})
            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "VonAdresse", .Value = tt.VonAdresse})
            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "Von", .Value = tt.Von_Header})
            ' Taetigkeit 0 is stored as NULL. MailID follows the same rule further down.
            If tt.Taetigkeit = 0 Then
                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "Taetigkeit", .Value = DBNull.Value})
            Else
                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "Taetigkeit", .Value = tt.Taetigkeit})
            End If

            ' For an enum, Nothing is its zero value, so an Art of 0 is stored as Normal.
            If tt.Art = Nothing Then
                tt.Art = TicketTextArt.Normal
            End If
            ls.Add(New SqlClient.SqlParameter With {.ParameterName = "Art", .Value = CInt(tt.Art)})

            ' Only the INSERT text uses TicketID, TicketsID and Uebernommen. A TicketID of 0
            ' stores both links as NULL, even when TicketsID is set.
            If tt.ID = 0 Then
                If tt.TicketID = 0 Then
                    ls.Add(New SqlClient.SqlParameter With {.ParameterName = "TicketID", .Value = DBNull.Value})
                    ls.Add(New SqlClient.SqlParameter With {.ParameterName = "TicketsID", .Value = DBNull.Value})
                Else
                    ls.Add(New SqlClient.SqlParameter With {.ParameterName = "TicketID", .Value = tt.TicketID})
                    ls.Add(New SqlClient.SqlParameter With {.ParameterName = "TicketsID", .Value = tt.TicketsID})
                End If
                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "Uebernommen", .Value = tt.Uebernommen})
            End If

            ' Without an attachment, an update drops Anhang and Mail from the SET list so their
            ' stored values stay. An insert stores Anhang as NULL and Mail from tt.
            If tt.AnhangID = 0 Then
                If tt.ID = 0 Then
                    ls.Add(New SqlClient.SqlParameter With {.ParameterName = "Anhang", .Value = DBNull.Value})
                    ls.Add(New SqlClient.SqlParameter With {.ParameterName = "Mail", .Value = tt.Mail})
                Else
                    SQL = SQL.Replace("Anhang=@Anhang,Mail=@Mail,", "")
                End If

            Else
                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "Anhang", .Value = tt.AnhangID})
                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "Mail", .Value = tt.Mail})
            End If

            If tt.MailID = 0 Then
                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "MailID", .Value = DBNull.Value})
            Else
                ls.Add(New SqlClient.SqlParameter With {.ParameterName = "MailID", .Value = tt.MailID})
            End If

            Dim dt As DataTable
            If db2 IsNot Nothing Then
                dt = db2.SQLausführen(SQL, ls.ToArray)
            Else
                dt = db.Ticket.SQLausführen(SQL, ls.ToArray)
            End If

            ' An insert with no returned row yields 0.
            If tt.ID = 0 Then
                If dt.Rows.Count > 0 Then
                    Return dt.Rows(0)(0)
                Else
                    Return 0
                End If

            Else
                Return tt.ID
            End If

        Catch ex As Exception
            SYRINEXLog.Write(ex, Me)
        End Try

        Return 0
    End Function

End Class
