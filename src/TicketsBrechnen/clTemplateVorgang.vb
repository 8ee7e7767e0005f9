Namespace TicketsBrechnen
''' <summary>
''' Sorts time entries into positions, one position per distinct Art.
''' </summary>
Public Class clTemplateVorgang
    Private _adresse As Integer
    Private _positionen As New List(Of clTemplatePosition)
    Public Property Adresse As Integer
        Get
            Return _adresse
        End Get
        Set
            _adresse = Value
        End Set
    End Property

    ''' <summary>
    ''' Searches the positions in order and hands the entry to the first with the same Art.
    ''' Otherwise it creates a position whose Nr counts up from 1 in creation order and whose
    ''' EinheitMinuten comes from the entry's IntervallArt. For example, entries of Art 5, 7, 5 give
    ''' two positions: Nr 1 with two entries and Nr 2 with one.
    ''' </summary>
    Public Sub AddZeit(ByVal zeit As clTemplateTicketsZeiten)
        Dim Found As Boolean = False

        For n As Integer = 0 To _positionen.Count - 1
            If _positionen(n).Art = zeit.Art Then
                _positionen(n).AddZeit(zeit)
                Found = True
                Exit For
            End If
        Next

        If Not Found Then
            Dim p As New clTemplatePosition
            p.Art = zeit.Art
            p.Nr = _positionen.Count + 1
            p.EinheitMinuten = zeit.IntervallArt
            p.AddZeit(zeit)
            _positionen.Add(p)
        End If
    End Sub

    ''' <summary>
    ''' The setter replaces the whole list. AddZeit then works on the new list and numbers new
    ''' positions from its Count.
    ''' </summary>
    Public Property Positionen As List(Of clTemplatePosition)
        Get
            Return _positionen
        End Get
        Set
            _positionen = Value
        End Set
    End Property

    Private _offen As Double
    Public Property Offen As Double
        Get
            Return _offen
        End Get
        Set
            _offen = Value
        End Set
    End Property

    Private _zeitenOffen As Double
    Public Property ZeitenOffen As Double
        Get
            Return _zeitenOffen
        End Get
        Set
            _zeitenOffen = Value
        End Set
    End Property

    Private _zeitGesamt As Double
    Public Property ZeitGesamt As Double
        Get
            Return _zeitGesamt
        End Get
        Set
            _zeitGesamt = Value
        End Set
    End Property

End Class
End Namespace
