Imports TelviMex.Core.clTemplateTicketsZeiten

Public Class ZeitenTests
    ''' <summary>
    ''' These are set in the constructor, which xUnit runs anew for each test.
    ''' </summary>
    Private ReadOnly Ticket, Unterticket, Adresse, Taetigkeit As Integer
    Private ReadOnly ViertelStunde, Mitarbeiter As Integer

    Sub New()
        Mitarbeiter = Neu("mitarbeiter", "Vorname", "Zoe", "Name", "Zeit")
        Adresse = Neu("adressen", "Firma1", "Zeiten KG")
        ViertelStunde = Neu("Ticket_Art", "Bezeichnung", "Wartung", "Intervall", 15)
        Ticket = Neu("ticket", "Bezeichnung", "Zeiten", "Adresse", Adresse)
        ' The sub-ticket uses a 15-minute type and is billed at 80 percent.
        Unterticket = Neu("tickets", "TICKETID", Ticket, "Typ", ViertelStunde, "Berechnen_prozent", 80)
        Taetigkeit = Neu("Taetigkeiten", "TicketsID", Unterticket, "Bezeichnung", "Update")
    End Sub

    ''' <summary>
    ''' Stores one time entry of the given length on this sub-ticket and appends any extra
    ''' column/value pairs.
    ''' </summary>
    Private Function Zeit(von As Date, minuten As Integer, berechnet As ZeitZuBerechnen, ParamArray mehr As Object()) As Integer
        Return Neu("ticket_zeiten", New Object() {"Ticket_ID", Ticket, "Tickets_ID", Unterticket, "Adresse", Adresse, "Mitarbeiter", Mitarbeiter,
                                                  "Datum_von", von, "Datum_bis", von.AddMinutes(minuten), "Berechnet", CInt(berechnet)}.Concat(mehr).ToArray)
    End Function

    <Fact>
    Sub ZeitenEinesTicketsUnterticketsZeitraumsAdresseUndEinerTaetigkeit()
        ' Offsetting by the fresh address ID gives each run a different day, which keeps other
        ' runs' times out of the range query.
        Dim start As Date = New Date(2002, 1, 1, 8, 0, 0).AddDays(Adresse)
        Dim a As Integer = Zeit(start, 17, ZeitZuBerechnen.ZuBerechnen, "Taetigkeit_ID", Taetigkeit)
        ' A custom interval of 10 replaces the type's 15 minutes.
        Dim b As Integer = Zeit(start.AddHours(2), 17, ZeitZuBerechnen.ZuBerechnen, "CustomInterval", 10)
        Dim c As Integer = Zeit(start.AddHours(4), 60, ZeitZuBerechnen.NichtBerechnen, "Taetigkeit_ID", Taetigkeit)
        ' This entry starts 30 minutes before the others and overlaps the first one.
        Dim vorher As Integer = Zeit(start.AddMinutes(-30), 60, ZeitZuBerechnen.ZuBerechnen)

        Dim laden As New clZeitenLaden
        Dim zeiten As clTemplateTicketsZeiten() = laden.LoadTimesTickets(Unterticket)
        Assert.Equal({a, b, c, vorher}, zeiten.Select(Function(z) z.ID).OrderBy(Function(i) i))
        Dim erste As clTemplateTicketsZeiten = zeiten.Single(Function(z) z.ID = a)
        Assert.Equal("Zoe Zeit", erste.Mitarbeiter.FullName)
        Assert.Equal(TimeSpan.FromMinutes(17), erste.DauerEcht)
        ' 17 minutes rounded up to 15-minute steps give 30 minutes, which is 2 units.
        Assert.Equal(TimeSpan.FromMinutes(30), erste.DauerIntervall)
        Assert.Equal(2.0, erste.Einheiten)
        Dim eigenesIntervall As clTemplateTicketsZeiten = zeiten.Single(Function(z) z.ID = b)
        Assert.Equal(TimeSpan.FromMinutes(20), eigenesIntervall.DauerIntervall)
        ' 17 minutes in 10-minute steps give 20, and 20 / 15 gives 1.33 units after rounding to
        ' two decimals.
        Assert.Equal(1.33, eigenesIntervall.Einheiten)

        Assert.Equal(4, laden.LoadTimesTicket(Ticket).Length)
        Assert.Equal(4, laden.LoadTimesAdresse(Adresse).Length)
        ' Only the two entries linked to the activity are returned.
        Assert.Equal({a, c}, laden.LoadTimesTaetigkeiten(Taetigkeit).Select(Function(z) z.ID).OrderBy(Function(i) i))
        ' Both bounds count, on the start only.
        Assert.Equal({a, b, c}, laden.LoadTimesZeitraum(start, start.AddHours(4)).Select(Function(z) z.ID).OrderBy(Function(i) i))

        Dim ut As clTemplateUnterticket = New clTicketLaden().LoadTickets(Ticket).Single
        ' To bill: 30 + 20 + 60 minutes and 2 + 1.33 + 4 units, each at 80 percent.
        Assert.Equal(TimeSpan.FromMinutes(88), ut.ZeitenZuBerechnen)
        ' 7.33 times 0.8 is 5.864, which is expected as 5.86.
        Assert.Equal(5.86, ut.EinheitenZuBerechnen)
        Assert.Equal(TimeSpan.FromMinutes(60), ut.ZeitenNichtZuBerechnen)
        ' The total of 30 + 20 + 60 + 60 = 170 is not reduced by the percentage.
        Assert.Equal(TimeSpan.FromMinutes(170), ut.ZeitenGesamt)
        Dim geladen As clTemplateTaetigkeiten = ut.Taetigkeiten.Single
        ' The activity's figures are not reduced: 30 minutes and 2 units from the first entry, and
        ' 60 minutes not to bill from the third.
        Assert.Equal(TimeSpan.FromMinutes(30), geladen.ZeitenZuBerechnen)
        Assert.Equal(TimeSpan.FromMinutes(60), geladen.ZeitenNichtZuBerechnen)
        Assert.Equal(TimeSpan.FromMinutes(90), geladen.ZeitenGesamt)
        Assert.Equal(2.0, geladen.EinheitenZuBerechnen)
    End Sub
End Class
