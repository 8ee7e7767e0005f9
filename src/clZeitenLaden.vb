' Loads time entries from ticket_zeiten into clTemplateTicketsZeiten arrays. The five public
' functions only build a WHERE condition for ticket, sub-ticket, date range, address or activity
' and pass it to LoadTimes, which adds the employee, sub-ticket and ticket type joins. Only the
' date range is passed as SQL parameters; the other filters put the ID into the text.
' ZeitBerechnen adds fallback columns for interval, type and address and fills Adresse and Art on
' each entry.
Imports System.Data.SqlClient
Imports System.Data.SqlDbType

Public Class clZeitenLaden
    Public Function LoadTimesTicket(TicketID As Integer, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()
        ' Matches tz.Ticket_ID, so all entries of a ticket, whereas LoadTimesTickets matches
        ' tz.Tickets_ID of one sub-ticket.
        Return LoadTimes(String.Format("tz.Ticket_ID={0}", TicketID), Nothing, ZeitBerechnen)
    End Function

    Public Function LoadTimesTickets(TicketsID As Integer, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()
        Return LoadTimes(String.Format("tz.Tickets_ID={0}", TicketsID), Nothing, ZeitBerechnen)
    End Function

    Public Function LoadTimesZeitraum(Von As DateTime, bis As DateTime, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()
        ' Both bounds are inclusive and apply to Datum_von only: an entry starting exactly at bis
        ' is included, one starting before Von that runs into the range is not.
        Return LoadTimes("tz.Datum_von >= @DatumVon and tz.Datum_von <= @DatumBis", {New SqlParameter With {.ParameterName = "DatumVon", .Value = Von}, New SqlParameter With {.ParameterName = "DatumBis", .Value = bis}}, ZeitBerechnen)
    End Function

    Public Function LoadTimesAdresse(AdressID As Integer, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()
        Return LoadTimes("tz.Adresse=" & AdressID, Nothing, ZeitBerechnen)
    End Function

    Public Function LoadTimesTaetigkeiten(TaetigkeitID As Integer, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()
        Return LoadTimes("tz.Taetigkeit_ID=" & TaetigkeitID, Nothing, ZeitBerechnen)
    End Function

    ''' <summary>
    ''' where must be a complete condition on the alias tz, and Para supplies values for every @
    ''' name it uses.
    ''' </summary>
    Private Function LoadTimes(where As String, Optional Para As SqlParameter() = Nothing, Optional ZeitBerechnen As Boolean = False) As clTemplateTicketsZeiten()
        ' Load Times 
        Dim sqlintervall As String = "Case when tz.CustomInterval is null then ta.Intervall else tz.CustomInterval end "
        ' Intervall prefers the entry's CustomInterval over the sub-ticket type's interval, while
        ' IntervallArt always takes the type's interval.
        Dim sqlIntervallArt As String = "ta.Intervall as IntervallArt "
        Dim sqlMehrerfelder As String = ""
        Dim sqljoins As String = ""

        ' Entries without a sub-ticket get NULL from the tickets and Ticket_Art joins.
        ' ZeitBerechnen then falls back to the entry's own TicketArt and, for an entry without
        ' its own address, takes the address from the phone log or the ticket.
        If ZeitBerechnen Then
            ' Wraps the earlier CASE, giving the order CustomInterval, sub-ticket type, then the
            ' entry's own TicketArt; with no CustomInterval, no sub-ticket and TicketArt 3,
            ' Intervall comes from Ticket_Art row 3.
            sqlintervall = String.Format("Case When {0} is Null then ", sqlintervall) &
                                   "(Select Intervall from Ticket_Art ta2 where ta2.ID=tz.TicketArt) " &
                                   String.Format("Else {0} end ", sqlintervall)
            sqlIntervallArt = "Case when ta.Intervall is Null then (Select Intervall from Ticket_Art ta2 where ta2.ID=tz.TicketArt) else ta.Intervall end as IntervallArt "
            ' AdresseBerechnet prefers the phone log's address over the ticket's, and Art prefers
            ' the sub-ticket type over tz.TicketArt.
            sqlMehrerfelder = ",Case when tl.Adresse is Null then t.Adresse else tl.Adresse end as AdresseBerechnet " &
                              ",Case when ta.ID Is Null then tz.TicketArt else ta.ID end as Art "
            ' These joins are needed only here, because only the ZeitBerechnen columns refer to tl
            ' and t.
            sqljoins =
                "Left Outer Join Telefon_log tl on tz.Telefon_log = tl.ID " &
                "Left Outer Join Ticket t on tz.Ticket_ID = t.ID "
        End If

        ' The inner join drops entries whose employee row is missing, while the left joins keep
        ' entries without a sub-ticket. The trailing space of each fragment keeps the joined SQL
        ' valid even when the optional parts are empty.
        Dim dt As DataTable = db.Ticket.SQLausführen("Select tz.*,mb.ID as MitarbeiterID, mb.Vorname, mb.Name, " &
                                                        sqlintervall & "as Intervall ," &
                                                        sqlIntervallArt &
                                                        sqlMehrerfelder &
                                                    "from ticket_zeiten tz " &
                                                    "Inner join Mitarbeiter mb on tz.Mitarbeiter = mb.ID " &
                                                    "Left Outer join tickets ts on ts.ID=tz.Tickets_ID " &
                                                    "Left Outer Join Ticket_Art ta on ts.Typ = ta.ID " &
                                                    sqljoins &
                                                    "where " & where, Para)
        Dim list As New List(Of clTemplateTicketsZeiten)
        For Each row As DataRow In dt.Rows
            Dim time As New clTemplateTicketsZeiten
            time.Start = SYRINEXConvert.ToDate(row("Datum_von"))
            time.Ende = SYRINEXConvert.ToDate(row("Datum_bis"))
            time.Intervall = SYRINEXConvert.ToInt(row("Intervall"))
            ' Berechnen is read from the Berechnet column; it holds the billing status that
            ' clTemplateTaetigkeiten compares.
            time.Berechnen = SYRINEXConvert.ToInt(row("Berechnet"))
            ' IntervallArt is read as Double, while Intervall is read as Integer.
            time.IntervallArt = SYRINEXConvert.ToDbl(row("IntervallArt"))
            time.Mitarbeiter = New clTemplateMitarbeiter(row)
            time.ID = SYRINEXConvert.ToInt(row("ID"))
            time.TelLogID = SYRINEXConvert.ToInt(row("Telefon_Log"))
            time.TicketID = SYRINEXConvert.ToInt(row("Ticket_ID"))
            time.TicketsID = SYRINEXConvert.ToInt(row("Tickets_ID"))
            ' AdresseBerechnet and Art are only selected with ZeitBerechnen. Reading them otherwise
            ' would fail because the columns are absent. The entry's own address comes first;
            ' without one, the address from the phone log or the ticket is taken.
            If ZeitBerechnen Then
                time.Adresse = SYRINEXConvert.ToInt(row("Adresse"))
                If time.Adresse = 0 Then time.Adresse = SYRINEXConvert.ToInt(row("AdresseBerechnet"))
                time.Art = SYRINEXConvert.ToInt(row("Art"))
            End If

            list.Add(time)
        Next row
        Return list.ToArray
    End Function

End Class
