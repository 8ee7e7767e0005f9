''' <summary>
''' Start der Bibliothek: meldet den Mitarbeiter mit Anmeldename und Passwort von der Kommandozeile
''' an und zeigt seine Ticketübersicht. Die Datenbank steht in Einstellungen/Einstellungen.ini.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("Aufruf: TelviMexExample <Anmeldename> <Passwort>")
            Return 2
        End If

        Dim Mitarbeiter As clTemplateMitarbeiter = New clMitarbeiterLogin().Anmelden(args(0), args(1))
        If Not Mitarbeiter.AnmeldungErfolgreich Then
            Console.WriteLine("Anmeldung fehlgeschlagen.")
            Return 1
        End If

        Console.WriteLine($"Angemeldet: {Mitarbeiter.FullName}")
        Dim Tickets As clTemplateTicketliste() = New clLoadTicketliste().LoadUebersicht(Mitarbeiter.ID)
        Console.WriteLine($"{Tickets.Length} offene Tickets:")
        For Each t As clTemplateTicketliste In Tickets
            Console.WriteLine($"  {t.ID}  {t.LastUpdate:g}  {t.Betreff}  [{t.AdresseSuchbegriff}]  {t.Art}  {t.LetzterBearbeiter}")
        Next
        Return 0
    End Function
End Module
