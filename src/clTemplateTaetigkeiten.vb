''' <summary>
''' Serializable activity of a sub-ticket that holds its time entries and sums them. The three
''' per-status totals go through GesamtZeit, ZeitenGesamt adds every entry whatever its status, and
''' EinheitenZuBerechnen adds the units of entries still to be billed. Every total is recomputed
''' from Zeiten on each read.
''' </summary>
<Serializable>
<System.ComponentModel.DisplayName("Taetigkeiten")>
Public Class clTemplateTaetigkeiten
    Public Property ID As Integer
    Public Property Sort As Integer
    Public Property Bezeichnung As String
    Public Property Abgeschlossen As Boolean
    Public Property Zeiten As clTemplateTicketsZeiten()

    Public ReadOnly Property ZeitenZuBerechnen As TimeSpan
        Get
            Return GesamtZeit(clTemplateTicketsZeiten.ZeitZuBerechnen.ZuBerechnen)
        End Get
    End Property

    Public ReadOnly Property ZeitenNichtZuBerechnen As TimeSpan
        Get
            Return GesamtZeit(clTemplateTicketsZeiten.ZeitZuBerechnen.NichtBerechnen)
        End Get
    End Property

    Public ReadOnly Property ZeitenBereitsBerechnet As TimeSpan
        Get
            Return GesamtZeit(clTemplateTicketsZeiten.ZeitZuBerechnen.Berechnet)
        End Get
    End Property

    Public ReadOnly Property ZeitenGesamt As TimeSpan
        Get
            Dim summe As TimeSpan
            ' Nothing for the TimeSpan structure is TimeSpan.Zero, so the sum starts at zero and
            ' an empty array yields zero.
            summe = Nothing
            For Each zeit In _Zeiten
                summe = summe.Add(zeit.DauerIntervall)
            Next
            Return summe
        End Get
    End Property

    ''' <summary>
    ''' Adds Einheiten only for ZuBerechnen entries, independent of their durations.
    ''' </summary>
    Public ReadOnly Property EinheitenZuBerechnen As Double
        Get
            Dim EinZuBer As Double = 0
            For Each zeit In _Zeiten
                If zeit.Berechnen = clTemplateTicketsZeiten.ZeitZuBerechnen.ZuBerechnen Then
                    EinZuBer += zeit.Einheiten
                End If
            Next
            Return EinZuBer
        End Get
    End Property

    ''' <summary>
    ''' Adds DauerIntervall only for entries whose Berechnen equals Art. For example, entries of 30
    ''' and 15 minutes where only the first is ZuBerechnen give 30 minutes for ZeitenZuBerechnen.
    ''' </summary>
    Private Function GesamtZeit(Art As clTemplateTicketsZeiten.ZeitZuBerechnen) As TimeSpan
        Dim summe As TimeSpan
        summe = Nothing
        For Each zeit In _Zeiten
            If zeit.Berechnen = Art Then
                summe = summe.Add(zeit.DauerIntervall)
            End If
        Next
        Return summe
    End Function
End Class
