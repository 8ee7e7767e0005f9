''' <summary>
''' Tests the markers that record which employee has a ticket open. Setting a marker adds or clears
''' the caller's own marker, the query returns the other employees' markers as name and date text,
''' and signing off removes all markers of one employee. Each test uses fresh employees and tickets,
''' so the markers it sees are its own plus one deliberately old row.
''' </summary>
Public Class TicketGeoeffnetTests
    <Fact>
    Sub AndereSehenWerDasTicketOffenHat()
        Dim anna As Integer = Neu("mitarbeiter", "Vorname", "Anna", "Name", "Offen")
        Dim bernd As Integer = Neu("mitarbeiter", "Vorname", "Bernd", "Name", "Schaut")
        Dim carl As Integer = Neu("mitarbeiter", "Vorname", "Carl", "Name", "Gestern")
        Dim ticket As Integer = Neu("ticket", "Bezeichnung", "offen")
        ' This marker is 25 hours old, so it must be ignored, and it is gone by the count check
        ' below.
        Neu("GeoeffneteTickets", "MitarbeiterID", carl, "TicketID", ticket, "Datum", Date.Now.AddHours(-25))

        clTicketGeoeffnet.SetTicketGeoeffnet(anna, ticket, True)

        Dim offen As String = clTicketGeoeffnet.GetCurrentMitarbeiterForTicket(bernd, ticket)
        Assert.StartsWith("Anna Offen - " & Date.Now.ToShortDateString, offen)
        Assert.DoesNotContain("Carl", offen)
        ' An owner's own marker is not reported back to them, so the result is empty.
        Assert.Equal("", clTicketGeoeffnet.GetCurrentMitarbeiterForTicket(anna, ticket))
        Assert.Equal(0L, Convert.ToInt64(Wert("select count(*) from GeoeffneteTickets where MitarbeiterID=@p0", carl)))

        clTicketGeoeffnet.UeberallAbmelden(anna)
        Assert.Equal("", clTicketGeoeffnet.GetCurrentMitarbeiterForTicket(bernd, ticket))
    End Sub

    <Fact>
    Sub SchliessenEntferntNurDieEigeneMarkierung()
        Dim anna As Integer = Neu("mitarbeiter", "Vorname", "Anna", "Name", "Zwei")
        Dim bernd As Integer = Neu("mitarbeiter", "Vorname", "Bernd", "Name", "Zwei")
        Dim ticket As Integer = Neu("ticket", "Bezeichnung", "zweimal offen")
        clTicketGeoeffnet.SetTicketGeoeffnet(anna, ticket, True)
        clTicketGeoeffnet.SetTicketGeoeffnet(bernd, ticket, True)
        ' Closing as the first employee leaves the second employee's marker in place.
        clTicketGeoeffnet.SetTicketGeoeffnet(anna, ticket, False)
        Assert.Equal("", clTicketGeoeffnet.GetCurrentMitarbeiterForTicket(bernd, ticket))
        Assert.StartsWith("Bernd Zwei", clTicketGeoeffnet.GetCurrentMitarbeiterForTicket(anna, ticket))
    End Sub
End Class
