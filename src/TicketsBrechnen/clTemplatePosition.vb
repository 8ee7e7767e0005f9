Namespace TicketsBrechnen
''' <summary>
''' Groups time entries of one Art and keeps a running total of the duration of those entries marked
''' to be charged.
''' </summary>
Public Class clTemplatePosition
    Private _art As Integer
    Private _minutenOffen As TimeSpan
    Private _zeiten As New List(Of clTemplateTicketsZeiten)
    Public Property Art As Integer
        Get
            Return _art
        End Get
        Set
            _art = Value
        End Set
    End Property
    Public ReadOnly Property MinutenOffen As TimeSpan
        Get
            Return _minutenOffen
        End Get
    End Property
    ''' <summary>
    ''' Every entry is stored, but only entries whose Berechnen is ZuBerechnen add their
    ''' DauerIntervall to MinutenOffen; e.g. entries of 15 and 30 minutes where only the second is
    ''' ZuBerechnen give 00:30, while Zeiten holds both.
    ''' </summary>
    Public Sub AddZeit(ByVal Zeit As clTemplateTicketsZeiten)
        _zeiten.Add(Zeit)
        If Zeit.Berechnen = clTemplateTicketsZeiten.ZeitZuBerechnen.ZuBerechnen Then
            _minutenOffen = _minutenOffen.Add(Zeit.DauerIntervall)
        End If
    End Sub
    ''' <summary>
    ''' Returns a new array each time, so callers cannot add entries that bypass the MinutenOffen
    ''' total.
    ''' </summary>
    Public ReadOnly Property Zeiten As clTemplateTicketsZeiten()
        Get
            Return _zeiten.ToArray()
        End Get
    End Property
    Public Property Nr As Integer
    Public Property Artikelnummer As String
    Public Property Bezeichnung As String
    Public Property EinheitMinuten As Double
    Public Property Anzahl As Double
    Public Property Preis As Double
    Public Property GPreis As Double
    Public Property Postentext As String
End Class
End Namespace
