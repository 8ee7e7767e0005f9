Public Class clTicketGeoeffnet
    ''' <summary>
    ''' Setzt eine neue Geoeffnet Markierung, beseitigt dabei alle >24 Stunden
    ''' </summary>
    ''' <param name="MbID">Mitarbeiter ID</param>
    ''' <param name="TicketID">TicketID</param>
    ''' <param name="Geoeffnet">Soll das Ticket als Geöffnet eingetragen werden?</param>
    Public Shared Sub SetTicketGeoeffnet(ByVal MbID As Integer, ByVal TicketID As Integer, ByVal Geoeffnet As Boolean)
        db.Ticket.SQLausführen($"Delete from GeoeffneteTickets where (MitarbeiterID={MbID} and TicketID={TicketID}) or " &
                                "Datum < @Letzte24Stunden", {New SqlClient.SqlParameter() With {.ParameterName = "@Letzte24Stunden",
                                                             .Value = Date.Now.AddHours(-24)}})
        If Geoeffnet Then
            db.Ticket.SQLausführen($"Insert Into GeoeffneteTickets (MitarbeiterID,TicketID,Datum) VALUES ({MbID},{TicketID},@Datum)",
                                   {New SqlClient.SqlParameter() With {.ParameterName = "@Datum",
                                                                       .Value = Date.Now}})
        End If
    End Sub
    ''' <summary>
    ''' Ermittelt ob aktuell ein Ticket geöffnet ist. Sowohl Eigen als auch anderer Mitarbeiter
    ''' </summary>
    ''' <param name="MbID">Mitarbeiter ID</param>
    ''' <param name="TicketID">TicketID</param>
    ''' <returns>Leer oder die Geöffneten Mitarbeiter</returns>
    Public Shared Function GetCurrentMitarbeiterForTicket(ByVal MbID As Integer, ByVal TicketID As Integer) As String
        Dim dt As DataTable = db.Ticket.SQLausführen("Select * from GeoeffneteTickets gt " &
                                                     "Inner Join Mitarbeiter mb on gt.MitarbeiterID = mb.ID " &
                                                     $"where gt.TicketID={TicketID} and gt.MitarbeiterID<>{MbID} " &
                                                     $"and gt.Datum > @Letzte24Stunden", {New SqlClient.SqlParameter() With {.ParameterName = "@Letzte24Stunden",
                                                             .Value = Date.Now.AddHours(-24)}})
        If dt.Rows.Count = 0 Then Return ""
        Dim str As New Text.StringBuilder
        For Each row As DataRow In dt.Rows
            str.AppendLine($"{SYRINEXConvert.ToStr(row("Vorname"))} {SYRINEXConvert.ToStr(row("Name"))} - {SYRINEXConvert.ToDate(row("Datum")).ToString()}")
        Next
        Return str.ToString
    End Function
    ''' <summary>
    ''' Meldet den angemeldeten Mitarbeiter von allen Tickets ab. Das geschieht beim starten des Programms.
    ''' </summary>
    ''' <param name="MbID">Mitarbeiter ID</param>
    Public Shared Sub UeberallAbmelden(ByVal MbID As Integer)
        db.Ticket.SQLausführen($"Delete from GeoeffneteTickets where MitarbeiterID={MbID}", False)
    End Sub
End Class
