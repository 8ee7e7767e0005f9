''' <summary>
''' One sub-ticket with its texts, attachments and time entries. The time totals below are derived
''' from Zeiten and BerechnenProzent.
''' </summary>
<Serializable> _
<System.ComponentModel.DisplayName("Unterticket")>
Public Class clTemplateUnterticket
    ''' <summary>
    ''' Termin and LastUpdate stay Date.MinValue until set; nothing in this class reads them.
    ''' </summary>
    Private _termin As Date
    Private _kontaktart As Integer
    Private _texte() As clTemplateTicketText
    Private _iD As Integer
    Private _emailCC As String
    Private _emailEmpfaenger As String
    ''' <summary>
    ''' Gruppen and Mitarbeiter hold plain integer IDs, and their getters return the stored arrays
    ''' themselves, not copies.
    ''' </summary>
    Private _gruppen() As Integer
    Private _mitarbeiter() As Integer
    Private _status As Integer
    ''' <summary>
    ''' Unlike the ticket's Adresse object, this holds only an integer, and Ansprechpartner and
    ''' AnsprechpartnerFull are likewise stored independently with no sync between them.
    ''' </summary>
    Private _adresse As Integer
    Private _ansprechpartner As Integer
    Private _art As Integer
    Private _anhaenge() As clTemplateTicketsAnhang
    ''' <summary>
    ''' Every time and unit total reads this array on each access; nothing is cached, so reassigning
    ''' Zeiten or changing an entry's Berechnen, Einheiten or DauerIntervall changes the totals
    ''' immediately.
    ''' </summary>
    Private _zeiten() As clTemplateTicketsZeiten
    Private _lastUpdate As Date
    ''' <summary>
    ''' Percentage applied only to ZeitenZuBerechnen and EinheitenZuBerechnen; 100 leaves them
    ''' unscaled, while ZeitenNichtZuBerechnen, ZeitenBereitsBerechnet and ZeitenGesamt ignore it.
    ''' </summary>
    Private _berechnenProzent As Integer
    Private _kontaktartBezeichnung As String
    Private _ansprechpartnerFull As clTemplateAnsprechpartner
    Private _bezeichnung As String
    Private _nummer As Integer
    Private _artBezeichnung As String
    ''' <summary>
    ''' Berechnen at this level is only stored; the totals filter on each time entry's own Berechnen
    ''' value instead.
    ''' </summary>
    Private _berechnen As Integer
    Private _taetigkeiten() As clTemplateTaetigkeiten

    Public Sub New()
        'Leer
    End Sub

    Public Property Art As Integer
        Get
            Return Me._art
        End Get
        Set(value As Integer)
            Me._art = value
        End Set
    End Property

    Public Property ArtBezeichnung As String
        Get
            Return Me._artBezeichnung
        End Get
        Set(value As String)
            Me._artBezeichnung = value
        End Set
    End Property

    Public Property Nummer As Integer
        Get
            Return Me._nummer
        End Get
        Set(value As Integer)
            Me._nummer = value
        End Set
    End Property

    Public Property Bezeichnung As String
        Get
            Return Me._bezeichnung
        End Get
        Set(value As String)
            Me._bezeichnung = value
        End Set
    End Property

    Public Property Mitarbeiter As Integer()
        Get
            Return Me._mitarbeiter
        End Get
        Set(value As Integer())
            Me._mitarbeiter = value
        End Set
    End Property

    Public Property Gruppen As Integer()
        Get
            Return Me._gruppen
        End Get
        Set(value As Integer())
            Me._gruppen = value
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

    Public Property Ansprechpartner As Integer
        Get
            Return Me._ansprechpartner
        End Get
        Set(value As Integer)
            Me._ansprechpartner = value
        End Set
    End Property

    Public Property AnsprechpartnerFull As clTemplateAnsprechpartner
        Get
            Return Me._ansprechpartnerFull
        End Get
        Set(value As clTemplateAnsprechpartner)
            Me._ansprechpartnerFull = value
        End Set
    End Property

    Public Property Status As Integer
        Get
            Return Me._status
        End Get
        Set(value As Integer)
            Me._status = value
        End Set
    End Property

    Public Property EmailEmpfaenger As String
        Get
            Return Me._emailEmpfaenger
        End Get
        Set(value As String)
            Me._emailEmpfaenger = value
        End Set
    End Property

    Public Property EmailCC As String
        Get
            Return Me._emailCC
        End Get
        Set(value As String)
            Me._emailCC = value
        End Set
    End Property

    Public Property ID As Integer
        Get
            Return Me._iD
        End Get
        Set(value As Integer)
            Me._iD = value
        End Set
    End Property

    Public Property Texte() As clTemplateTicketText()
        Get
            Return Me._texte
        End Get
        Set(value As clTemplateTicketText())
            Me._texte = value
        End Set
    End Property

    Public Property Berechnen As Integer
        Get
            Return Me._berechnen
        End Get
        Set(value As Integer)
            Me._berechnen = value
        End Set
    End Property

    Public Property Kontaktart As Integer
        Get
            Return Me._kontaktart
        End Get
        Set(value As Integer)
            Me._kontaktart = value
        End Set
    End Property

    Public Property KontaktartBezeichnung As String
        Get
            Return Me._kontaktartBezeichnung
        End Get
        Set(value As String)
            Me._kontaktartBezeichnung = value
        End Set
    End Property

    Public Property Anhaenge As clTemplateTicketsAnhang()
        Get
            Return Me._anhaenge
        End Get
        Set(value As clTemplateTicketsAnhang())
            Me._anhaenge = value
        End Set
    End Property

    Public Property Zeiten() As clTemplateTicketsZeiten()
        Get
            Return Me._zeiten
        End Get
        Set(value As clTemplateTicketsZeiten())
            Me._zeiten = value
        End Set
    End Property

    Public Property BerechnenProzent As Integer
        Get
            Return Me._berechnenProzent
        End Get
        Set(value As Integer)
            Me._berechnenProzent = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the billable time scaled by BerechnenProzent, rounded up to a whole second; 0
    ''' percent gives TimeSpan.Zero. Example: 420 s to bill at 33% gives 138.6 s, returned as 139 s.
    ''' </summary>
    Public ReadOnly Property ZeitenZuBerechnen As TimeSpan
        Get
            ' Zeiten is not read on this path, so a zero percentage gives a result even when
            ' Zeiten was never set.
            If Me._berechnenProzent = 0 Then
                ' Nothing converts to the TimeSpan default, which is the zero duration.
                Return Nothing
            Else
                ' Only entries in the ZuBerechnen state are summed here, using their
                ' DauerIntervall.
                Dim Zeit As TimeSpan = GesamtZeit(clTemplateTicketsZeiten.ZeitZuBerechnen.ZuBerechnen)

                ' With Integer operands, VB's / yields a Double, so 33 / 100 is 0.33 rather than
                ' 0; the ceiling works on TotalSeconds, so at 100% a total of 90.2 s comes back as
                ' 91 s.
                Zeit = TimeSpan.FromSeconds(Math.Ceiling(Zeit.TotalSeconds * (Me._berechnenProzent / 100)))

                Return Zeit
            End If
        End Get
    End Property
    Public ReadOnly Property ZeitenNichtZuBerechnen As TimeSpan
        Get
            ' Returned as summed, with no percentage and no extra rounding.
            Return GesamtZeit(clTemplateTicketsZeiten.ZeitZuBerechnen.NichtBerechnen)
        End Get
    End Property

    Public ReadOnly Property ZeitenBereitsBerechnet As TimeSpan
        Get
            Return GesamtZeit(clTemplateTicketsZeiten.ZeitZuBerechnen.Berechnet)
        End Get
    End Property

    ''' <summary>
    ''' Sums every entry regardless of billing state. Like all totals here, it uses the rounded-up
    ''' DauerIntervall, not DauerEcht. Zeiten must be set before these totals are read; an empty
    ''' array gives zero.
    ''' </summary>
    Public ReadOnly Property ZeitenGesamt As TimeSpan
        Get
            Dim Zeit As New TimeSpan

            ' Each entry is counted once whatever its state; if every entry is NichtBerechnen,
            ' Berechnet or ZuBerechnen, this equals the two unscaled state totals plus the
            ' ZuBerechnen sum before scaling.
            For Each z In Me._zeiten
                Zeit = Zeit.Add(z.DauerIntervall)
            Next

            Return Zeit
        End Get
    End Property
    ''' <summary>
    ''' Returns the units of entries still to bill, scaled by BerechnenProzent and rounded to two
    ''' decimals. Example: 1.75 units at 80% gives 1.4. 0 percent gives 0.
    ''' </summary>
    Public ReadOnly Property EinheitenZuBerechnen As Double
        Get
            ' As with the time total, Zeiten is not read when the percentage is 0.
            If Me._berechnenProzent = 0 Then
                Return 0
            Else
                Dim Anzahl As Double = 0
                For Each t In Me._zeiten
                    ' Entries already billed or not to be billed add no units.
                    If t.Berechnen = clTemplateTicketsZeiten.ZeitZuBerechnen.ZuBerechnen Then
                        Anzahl += t.Einheiten
                    End If
                Next

                ' The same Double division applies, and Math.Round without a mode rounds halves to
                ' even; for example, 1 unit at 33% gives 0.33.
                Anzahl = Math.Round(Anzahl * (Me._berechnenProzent / 100), 2)

                Return Anzahl
            End If
        End Get
    End Property
    ''' <summary>
    ''' Sums DauerIntervall only for entries in the given billing state.
    ''' </summary>
    Private Function GesamtZeit(Art As clTemplateTicketsZeiten.ZeitZuBerechnen) As TimeSpan
        Dim Zeit As New TimeSpan
        ' This loop is shared by all three state totals, so a change to how entries are matched or
        ' summed affects each of them.
        For Each z In Me._zeiten
            If z.Berechnen = Art Then
                Zeit = Zeit.Add(z.DauerIntervall)
            End If
        Next

        Return Zeit
    End Function

    ''' <summary>
    ''' Example: Nummer 12 with Bezeichnung Drucker gives "Nr.:12 - Drucker". Without Bezeichnung,
    ''' KontaktartBezeichnung followed by " Kontakt" is used. The number prefix is left out when
    ''' Nummer is 0 or less.
    ''' </summary>
    Public ReadOnly Property Header As String
        Get
            Dim sb As New System.Text.StringBuilder
            ' The check reads the field but the format uses the Nummer property; both give the
            ' same value because the getter returns the field unchanged.
            If Me._nummer > 0 Then
                sb.Append(String.Format("Nr.:{0} - ", Me.Nummer))
            End If

            ' In VB, comparing Nothing with "" is True, so a Bezeichnung of Nothing also falls
            ' through to the Kontakt text.
            If Not Me._bezeichnung = "" Then
                sb.Append(Me._bezeichnung)
            Else
                ' The & operator treats Nothing as empty, so a missing KontaktartBezeichnung
                ' yields " Kontakt" with a leading space; KontaktartBezeichnung Telefon with
                ' Nummer 0 gives "Telefon Kontakt".
                sb.Append(Me._kontaktartBezeichnung & " Kontakt")
            End If

            Return sb.ToString()
        End Get
    End Property

    Public Property LastUpdate As Date
        Get
            Return Me._lastUpdate
        End Get
        Set(value As Date)
            Me._lastUpdate = value
        End Set
    End Property

    Public Property Taetigkeiten As clTemplateTaetigkeiten()
        Get
            Return Me._taetigkeiten
        End Get
        Set(value As clTemplateTaetigkeiten())
            Me._taetigkeiten = value
        End Set
    End Property

    Public Property Termin As Date
        Get
            Return Me._termin
        End Get
        Set(value As Date)
            Me._termin = value
        End Set
    End Property

End Class
