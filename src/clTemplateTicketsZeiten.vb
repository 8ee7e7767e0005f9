''' <summary>
''' Records one booked time span on a ticket and derives the billable duration and units from it.
''' Setting Start or Ende recomputes the real duration, and that and the Intervall setter both round
''' it up to whole intervals. Einheiten is only computed inside the IntervallArt setter from the
''' already-rounded duration. Callers must therefore set Start, Ende and Intervall before
''' IntervallArt, or Einheiten keeps a stale or zero value. Berechnen tracks whether the entry still
''' needs billing, is billed, or is excluded.
''' </summary>
<Serializable> _
<System.ComponentModel.DisplayName("Zeiten")>
Public Class clTemplateTicketsZeiten
    Private _iD As Integer
    Private _ticketID As Integer
    Private _ticketsID As Integer
    Private _start As Date
    Private _ende As Date
    Private _intervall As Integer
    Private _dauerEcht As TimeSpan
    Private _dauerIntervall As TimeSpan
    Private _berechnen As ZeitZuBerechnen
    Private _einheiten As Double
    Private _mitarbeiter As clTemplateMitarbeiter
    Private _intervallArt As Double 'Ist dann 1 Stunde oder 6 minuten
    Private _TelLogID As Integer
    Private _adresse As Integer
    Private _art As Integer

    Public Sub New()
        'Sub new für Deserialisierung
    End Sub
    ''' <summary>
    ''' Billing state of the entry; the numeric values 0 to 2 are what gets stored, so they must not
    ''' be renumbered.
    ''' </summary>
    Public Enum ZeitZuBerechnen
        ''' <summary>
        ''' Noch nicht berechnet/bestätigt
        ''' </summary>
        ZuBerechnen = 0
        ''' <summary>
        ''' Ist bereits berechnet
        ''' </summary>
        Berechnet = 1
        ''' <summary>
        ''' Soll nicht berechnet werden
        ''' </summary>
        NichtBerechnen = 2

    End Enum

    Public Property ID As Integer
        Get
            Return Me._iD
        End Get
        Set(value As Integer)
            Me._iD = value
        End Set
    End Property

    Public Property TicketID As Integer
        Get
            Return Me._ticketID
        End Get
        Set(value As Integer)
            Me._ticketID = value
        End Set
    End Property

    Public Property TicketsID As Integer
        Get
            Return Me._ticketsID
        End Get
        Set(value As Integer)
            Me._ticketsID = value
        End Set
    End Property

    Public Property Start As Date
        Get
            Return Me._start
        End Get
        Set(value As Date)
            Me._start = value
            TimeDiff()
        End Set
    End Property

    Public Property Ende As Date
        Get
            Return Me._ende
        End Get
        Set(value As Date)
            Me._ende = value
            TimeDiff()
        End Set
    End Property

    Public Property Intervall As Integer
        Get
            Return Me._intervall
        End Get
        Set(value As Integer)
            Me._intervall = value
            CalculateFullTime()
        End Set
    End Property

    Public ReadOnly Property DauerEcht As TimeSpan
        Get
            Return Me._dauerEcht
        End Get
    End Property

    Public ReadOnly Property DauerIntervall As TimeSpan
        Get
            Return Me._dauerIntervall
        End Get
    End Property

    Public Property Berechnen As ZeitZuBerechnen
        Get
            Return Me._berechnen
        End Get
        Set(value As ZeitZuBerechnen)
            Me._berechnen = value
        End Set
    End Property

    Public ReadOnly Property Einheiten As Double
        Get
            Return Me._einheiten
        End Get
    End Property

    Public Property Mitarbeiter As clTemplateMitarbeiter
        Get
            Return Me._mitarbeiter
        End Get
        Set(value As clTemplateMitarbeiter)
            Me._mitarbeiter = value
        End Set
    End Property

    ''' <summary>
    ''' Runs only when both dates are set (Ticks &gt; 0) and Ende is strictly after Start. Otherwise
    ''' the previous DauerEcht and DauerIntervall stay as they were, so swapping the dates does not
    ''' clear an earlier result. Whichever of Start or Ende is set second triggers the real
    ''' computation.
    ''' </summary>
    Private Sub TimeDiff()
        If Me._start.Ticks > 0 And Me._ende.Ticks > 0 Then
            If Me.Ende > Me.Start Then
                Dim intervall As TimeSpan = (Me.Ende - Me.Start)
                Me._dauerEcht = intervall
                CalculateFullTime()
            End If
        End If
    End Sub

    Private Sub CalculateFullTime()
        If Me._dauerEcht.TotalSeconds > 0 And Me._intervall > 0 Then
            ' Rounds the real duration up to whole blocks of Intervall minutes: 20 minutes (1200
            ' s) with Intervall 15 gives 1200 / 900 = 1.33, which rounds up to 2 blocks, so the
            ' result is 1800 s, i.e. 30 minutes. An exact multiple such as 30 minutes stays 2
            ' blocks.
            Dim berechnBar As Integer = Math.Ceiling(Me._dauerEcht.TotalSeconds / (Me.Intervall * 60))
            Dim EffektivSeconds As Integer = (Me.Intervall * 60) * berechnBar
            Me._dauerIntervall = TimeSpan.FromSeconds(EffektivSeconds)
        End If
    End Sub

    Public Property IntervallArt As Double
        Get
            Return Me._intervallArt
        End Get
        Set(value As Double)
            Me._intervallArt = value
            ' Units are the rounded duration divided by the IntervallArt length in minutes, to two
            ' decimals. For 1800 s, IntervallArt 60 gives 0.5 and IntervallArt 6 gives 5. A zero
            ' IntervallArt is divided as 1 minute, although 0 is what gets stored. Nothing is
            ' computed until DauerIntervall is positive.
            If Me._dauerIntervall.TotalSeconds > 0 Then
                If value = 0 Then value = 1
                Me._einheiten = Math.Round(Me._dauerIntervall.TotalSeconds / (value * 60), 2)
            End If
        End Set
    End Property

    Public Property TelLogID As Integer
        Get
            Return Me._TelLogID
        End Get
        Set(value As Integer)
            Me._TelLogID = value
        End Set
    End Property

    Public Property Adresse As Integer
        Get
            Return Me._adresse
        End Get
        Set(value As Integer)
            Me._adresse = value
        End Set
    End Property

    Public Property Art As Integer
        Get
            Return Me._art
        End Get
        Set(value As Integer)
            Me._art = value
        End Set
    End Property

End Class
