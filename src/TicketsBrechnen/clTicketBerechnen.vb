Namespace TicketsBrechnen
    ''' <summary>
    ''' Sammelklasse zum gruppieren und Brechnen der verschiedenen Ticketzeiten
    ''' </summary>
    Public Class clTicketBerechnen
        ''' <summary>
        ''' Holt die Zeiten anhand der Datumsangaben und gruppiert nach Kunden und Arten
        ''' </summary>
        ''' <param name="von">Zeitraum Anfang</param>
        ''' <param name="bis">Zeitraum Ende</param>
        ''' <returns>Array aus clTemplateVorgang</returns>
        Public Function FromTimeDiff(Optional ByVal von As Date? = Nothing, Optional ByVal bis As Date? = Nothing) As clTemplateVorgang()
            If von Is Nothing Then
                von = New Date(Date.Now.Year, Date.Now.Month, 1)
            End If

            If bis Is Nothing Then
                bis = Date.Now.AddDays(1)
            End If
            Dim clz As New clZeitenLaden
            Dim alleZeiten As clTemplateTicketsZeiten() = clz.LoadTimesZeitraum(von.Value, bis.Value, True)
            Return VerarbeiteZeiten(alleZeiten)
        End Function

        Public Function FromAdresse(ByVal Adresse As Integer) As clTemplateVorgang()
            Dim clz As New clZeitenLaden
            Dim alleZeiten As clTemplateTicketsZeiten() = clz.LoadTimesAdresse(Adresse, True)
            Return VerarbeiteZeiten(alleZeiten)
        End Function

        Public Function FromTicket(ByVal TicketID As Integer) As clTemplateVorgang()
            Dim clz As New clZeitenLaden
            Dim alleZeiten As clTemplateTicketsZeiten() = clz.LoadTimesTicket(TicketID, True)
            Return VerarbeiteZeiten(alleZeiten)
        End Function

        Private Function VerarbeiteZeiten(ByVal alleZeiten As clTemplateTicketsZeiten()) As clTemplateVorgang()
            'Griff = Adresse
            Dim Liste As New List(Of clTemplateVorgang)
            For Each zeit As clTemplateTicketsZeiten In alleZeiten
                Dim Found As Boolean = False

                For n As Integer = 0 To Liste.Count - 1
                    If Liste(n).Adresse = zeit.Adresse Then
                        Liste(n).AddZeit(zeit)
                        Found = True
                        Exit For
                    End If
                Next
                If Not Found Then
                    Dim t As New clTemplateVorgang
                    t.Adresse = zeit.Adresse
                    t.AddZeit(zeit)
                    Liste.Add(t)
                End If
            Next

            Return CheckVorgaenge(Liste.ToArray)
        End Function

        ''' <summary>
        ''' Füllt die Summen: je Position die offenen Minuten in Einheiten (EinheitMinuten 0 zählt
        ''' als 1), je Vorgang die offenen Minuten, die Minuten aller Zeiten und die offenen Einheiten.
        ''' </summary>
        Private Function CheckVorgaenge(ByVal Vorgaenge As clTemplateVorgang()) As clTemplateVorgang()
            For Each v As clTemplateVorgang In Vorgaenge
                For Each p As clTemplatePosition In v.Positionen
                    Dim Einheit As Double = If(p.EinheitMinuten = 0, 1, p.EinheitMinuten)
                    p.Anzahl = Math.Round(p.MinutenOffen.TotalMinutes / Einheit, 2)
                    v.Offen += p.Anzahl
                    v.ZeitenOffen += p.MinutenOffen.TotalMinutes
                    For Each z As clTemplateTicketsZeiten In p.Zeiten
                        v.ZeitGesamt += z.DauerIntervall.TotalMinutes
                    Next
                Next
            Next
            Return Vorgaenge
        End Function
    End Class
End Namespace
