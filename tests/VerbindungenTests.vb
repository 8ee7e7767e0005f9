Imports TelviMex.Core.Verbindungen
Imports TelviMex.Core.Verbindungen.Model

Public Class VerbindungenTests
    <Fact>
    Sub OrdnerUndVerschluesselteVerbindungen()
        Dim adr As Integer = Neu("adressen", "Firma1", "Fernwartung GmbH")
        Dim manager As New clVerbindungManager

        ' A fresh address already lists one folder, named after its firm, which acts as the root.
        Dim liste As mVerbindungenListe() = manager.GetList(adr)
        Dim ordner As mVerbindungenListe = liste.Single
        Assert.True(ordner.Ordner)
        Assert.Equal("Fernwartung GmbH", ordner.Bezeichnung)
        manager.CreateFolder(adr, ordner.DBID, "Server")
        Dim unterordner As mVerbindungenListe = manager.GetList(adr).Single(Function(l) l.Bezeichnung = "Server")
        ' The subfolder's Parent points back to the root's DBID.
        Assert.Equal(ordner.DBID, unterordner.Parent)

        ' Every secret field is filled, along with a note over 9000 characters long, to show that
        ' long content survives.
        manager.SaveVerbindung(New mVerbindung With {
            .OrdnerID = unterordner.DBID, .Bezeichnung = "DC01", .Verbindungsart = mVerbindung.eVerbindungsart.Remotedesktop,
            .IDIP = "dc01.intern", .Kennwort = "tv-geheim", .RDPBenutzer = "admin", .RDPKennwort = "rdp-geheim",
            .RDPFullscreen = True, .AlleDesktops = True, .Notiz = "nur nachts " & New String("x"c, 9000)})
        Dim eintrag As mVerbindungenListe = manager.GetList(adr).Single(Function(l) Not l.Ordner)
        Assert.Equal("DC01", eintrag.Bezeichnung)
        Assert.Equal(unterordner.DBID, eintrag.Parent)
        ' None of the plain values appears in the stored content column.
        Dim inhalt As String = CStr(Wert("select Inhalt from Verbindungen where ID=@p0", eintrag.DBID))
        For Each klartext As String In {"dc01.intern", "tv-geheim", "admin", "rdp-geheim", "nur nachts"}
            Assert.DoesNotContain(klartext, inhalt)
        Next

        ' Reading back returns all fields intact, including the long note.
        Dim v As mVerbindung = manager.GetVerbindung(eintrag.DBID)
        Assert.Equal(mVerbindung.eVerbindungsart.Remotedesktop, v.Verbindungsart)
        Assert.Equal(("dc01.intern", "tv-geheim", "admin", "rdp-geheim", "nur nachts " & New String("x"c, 9000)), (v.IDIP, v.Kennwort, v.RDPBenutzer, v.RDPKennwort, v.Notiz))
        Assert.True(v.RDPFullscreen AndAlso v.AlleDesktops)
        Assert.Equal((eintrag.DBID, unterordner.DBID, "DC01"), (v.ID, v.OrdnerID, v.Bezeichnung))

        v.Verbindungsart = mVerbindung.eVerbindungsart.TeamViewer
        v.IDIP = "123 456 789"
        v.Bezeichnung = "DC01 TV"
        ' The connection keeps its ID, so saving updates the existing row.
        manager.SaveVerbindung(v)
        Dim geaendert As mVerbindung = manager.GetVerbindung(v.ID)
        Assert.Equal((mVerbindung.eVerbindungsart.TeamViewer, "123 456 789", "DC01 TV"), (geaendert.Verbindungsart, geaendert.IDIP, geaendert.Bezeichnung))

        ' A minimal second connection, placed directly in the root folder.
        manager.SaveVerbindung(New mVerbindung With {.OrdnerID = ordner.DBID, .Bezeichnung = "NAS"})
        ' The count covers the connections in all folders of the address.
        Assert.Equal(2, manager.GetCountVerbindungen(adr))
        manager.VerbindungLoschen(v.ID)
        Assert.Equal(1, manager.GetCountVerbindungen(adr))
        ' Removing the root takes its connection with it, and afterwards the list holds only the
        ' subfolder.
        manager.OrdnerLoeschen(ordner.DBID)
        Assert.Equal(0, manager.GetCountVerbindungen(adr))
        Assert.Equal({"Server"}, manager.GetList(adr).Select(Function(l) l.Bezeichnung))
    End Sub
End Class
