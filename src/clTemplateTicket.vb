''' <summary>
''' Root data object of the ticket print template.
''' </summary>
<Serializable> _
<DevExpress.DataAccess.ObjectBinding.HighlightedClassAttribute()> _
<System.ComponentModel.DisplayName("Ticket")> _
Public Class clTemplateTicket
    ''' <summary>
    ''' Fields keep their type defaults (Nothing, 0, False, Date.MinValue) until the constructor's
    ''' load or a caller sets them through the matching property.
    ''' </summary>
    Private _prioritaet As String
    ''' <summary>
    ''' The Unterticket getter returns this array itself, not a copy, so element changes made
    ''' through the property show up in this ticket.
    ''' </summary>
    Private _unterticket() As clTemplateUnterticket
    Private _iD As Integer
    Private _status As Integer
    Private _abgeschlossen As Boolean
    Private _bezeichnung As String
    Private _adresseID As Integer
    Private _datum As Date
    ''' <summary>
    ''' Adresse and AdresseID are stored separately and setting one never updates the other, so
    ''' whoever fills the ticket must keep them consistent.
    ''' </summary>
    Private _adresse As clTemplateAdresse
    Private _ticketNr As String
    Private _letzterBearbeiter As Integer

    ''' <summary>
    ''' The DevExpress object-binding attribute highlights this parameterless constructor when the
    ''' class is bound as a report data source.
    ''' </summary>
    <DevExpress.DataAccess.ObjectBinding.HighlightedMemberAttribute()>
    Public Sub New()
        ' The constructor takes no arguments, so the ticket to print is read from the shared IDs
        ' in clTicketDruckID. These are reset to 0 after loading, so only the first instance
        ' created after they are set gets filled; later instances stay empty.
        If clTicketDruckID.TicketDruckID > 0 Then
            Dim cl As New clTicketLaden
            ' Me is handed to LoadTicket as the target, so the loaded values land in this
            ' instance; both shared IDs are read here, before either is cleared.
            cl.LoadTicket(clTicketDruckID.TicketDruckID, clTicketDruckID.TicketsDruckID, Me, False)
            ' Clearing happens only after LoadTicket returns, so if loading throws, the IDs stay
            ' set and the next instance tries the same ticket again.
            clTicketDruckID.TicketDruckID = 0
            clTicketDruckID.TicketsDruckID = 0
        End If
    End Sub

    ''' <summary>
    ''' Datum is Date.MinValue unless it is loaded or set, because Date is a value type.
    ''' </summary>
    Public Property Datum As Date
        Get
            Return Me._datum
        End Get
        Set(value As Date)
            Me._datum = value
        End Set
    End Property

    Public Property AdresseID As Integer
        Get
            Return Me._adresseID
        End Get
        Set(value As Integer)
            Me._adresseID = value
        End Set
    End Property

    Public Property Adresse As clTemplateAdresse
        Get
            Return Me._adresse
        End Get
        Set(value As clTemplateAdresse)
            Me._adresse = value
        End Set
    End Property

    Public Property TicketNr As String
        Get
            Return Me._ticketNr
        End Get
        Set(value As String)
            Me._ticketNr = value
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

    Public Property Abgeschlossen As Boolean
        Get
            Return Me._abgeschlossen
        End Get
        Set(value As Boolean)
            Me._abgeschlossen = value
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

    Public Property ID As Integer
        Get
            Return Me._iD
        End Get
        Set(value As Integer)
            Me._iD = value
        End Set
    End Property

    Public Property Prioritaet As String
        Get
            Return Me._prioritaet
        End Get
        Set(value As String)
            Me._prioritaet = value
        End Set
    End Property

    Public Property Unterticket() As clTemplateUnterticket()
        Get
            Return Me._unterticket
        End Get
        Set(value As clTemplateUnterticket())
            Me._unterticket = value
        End Set
    End Property

    Public Property LetzterBearbeiter As Integer
        Get
            Return Me._letzterBearbeiter
        End Get
        Set(value As Integer)
            Me._letzterBearbeiter = value
        End Set
    End Property

End Class
