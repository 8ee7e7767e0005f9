Public Class clTicketNummer
    ''' <summary>
    ''' Gibt dem Ticket die nächste Ticketnummer: eins über der höchsten, die ein Ticket in TicketNr
    ''' hält (1 für das erste).
    ''' </summary>
    Public Shared Sub SetNextTicketNummer(TicketID As Integer)
        Dim dt As DataTable = db.Ticket.SQLausführen("Select Max(TicketNr) from ticket", False)
        Dim Nummer As Integer = SYRINEXConvert.ToInt(dt.Rows(0)(0)) + 1
        db.Ticket.SQLausführen("Update ticket set TicketNr=@TicketNr where ID=@ID",
                               New SqlClient.SqlParameter With {.ParameterName = "@TicketNr", .Value = Nummer},
                               New SqlClient.SqlParameter With {.ParameterName = "@ID", .Value = TicketID})
    End Sub
End Class
