''' <summary>
''' Puts an address, five orders and two contacts into the ERP database (db.Fremd), copies them with
''' cl_AdressenSync.adresse_uebernehmen and checks the internal rows. It then changes a contact and
''' syncs again under the same internal ID. Last it checks the two cases where nothing is copied.
''' </summary>
Public Class AdressenSyncTests
    <Fact>
    Sub AdresseUndAnsprechpartnerAusDemErpUebernehmen()
        Dim unused = db.Ticket
        ' The new ERP key is one above the highest Adresse in the table, or 1 if the table is
        ' empty, so each run uses an address number not seen before.
        Dim fremd As Integer = SYRINEXConvert.ToInt(db.Fremd.SQLausführen("select coalesce(max(Adresse),0)+1 from adressen", False).Rows(0)(0))
        NeuFremd("adressen", "Adresse", fremd, "Nummer", "K" & fremd, "Firma1", "ERP GmbH", "Ort", "Bonn",
                 "Plz-Postfach", "53001", "E-Mail", "info@erp.example")
        ' Only the first two orders may count toward WavMinuten: 30 + 90 = 120. The three orders
        ' with 1000 minutes are the cancelled one, the one that ended yesterday and the one of Art
        ' 3, and the assertion of 120 fails if any of them is added.
        NeuFremd("Auftrag", "Adresse1", fremd, "Art", 12, "storniert", 0, "Start", Date.Now.AddDays(-1), "inc_Min", 30)
        NeuFremd("Auftrag", "Adresse1", fremd, "Art", 12, "storniert", 0, "Deaktiviert", 0, "inc_Min", 90)
        NeuFremd("Auftrag", "Adresse1", fremd, "Art", 12, "storniert", 1, "inc_Min", 1000)
        NeuFremd("Auftrag", "Adresse1", fremd, "Art", 12, "storniert", 0, "Ende", Date.Now.AddDays(-1), "inc_Min", 1000)
        NeuFremd("Auftrag", "Adresse1", fremd, "Art", 3, "storniert", 0, "inc_Min", 1000)
        ' The returned Zaehler identifies Eva's contact row, so that the later update can rename
        ' exactly her.
        Dim zaehler As Integer = NeuFremd("Ansprechpartner", "Adresse", fremd, "Vorname", "Eva", "Name", "Erp", "EMail", "eva@erp.example")
        NeuFremd("Ansprechpartner", "Adresse", fremd, "Vorname", "Tom", "Name", "Erp")

        Dim sync As New cl_AdressenSync
        Dim intern As String = sync.adresse_uebernehmen(fremd.ToString, "")

        Dim adresse As DataRow = Abfrage("select * from adressen where ID=@p0", intern).Rows(0)
        Assert.Equal(fremd, CInt(adresse("Fremd_ID")))
        Assert.Equal("ERP GmbH", CStr(adresse("Firma1")))
        Assert.Equal("K" & fremd, CStr(adresse("Nummer")))
        ' The ERP columns Plz-Postfach and E-Mail arrive under the internal names Plz_Postfach and
        ' EMail.
        Assert.Equal("53001", CStr(adresse("Plz_Postfach")))
        Assert.Equal("info@erp.example", CStr(adresse("EMail")))
        Assert.Equal(120, CInt(adresse("WavMinuten")))
        Dim kontakte As DataTable = Abfrage("select * from ansprechpartner where Adresse=@p0 order by Fremd_ID", intern)
        Assert.Equal({"Eva", "Tom"}, kontakte.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Vorname"))))
        Assert.Equal("eva@erp.example", CStr(kontakte.Rows(0)("EMail")))

        db.Fremd.SQLausführen("Update Ansprechpartner set Name=@Name where Zaehler=@Zaehler",
                              New SqlClient.SqlParameter With {.ParameterName = "@Name", .Value = "Neu"},
                              New SqlClient.SqlParameter With {.ParameterName = "@Zaehler", .Value = zaehler})
        ' A second sync with the known internal ID must return that ID, carry over the new name
        ' and create neither a second address nor more contacts.
        Assert.Equal(intern, sync.adresse_uebernehmen(fremd.ToString, intern))
        kontakte = Abfrage("select * from ansprechpartner where Adresse=@p0 order by Fremd_ID", intern)
        Assert.Equal(2, kontakte.Rows.Count)
        Assert.Equal("Neu", CStr(kontakte.Rows(0)("Name")))
        Assert.Equal(1L, Convert.ToInt64(Wert("select count(*) from adressen where Fremd_ID=@p0", fremd)))

        ' The foreign ID "0" hands back the given internal ID unchanged. An ERP number with no row
        ' gives "".
        Assert.Equal("77", sync.adresse_uebernehmen("0", "77"))
        Assert.Equal("", sync.adresse_uebernehmen("999999", ""))
    End Sub
End Class
