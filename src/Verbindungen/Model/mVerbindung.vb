Namespace Verbindungen.Model
''' <summary>
''' Holds one remote connection. clVerbindungManager serializes the whole object with XmlSerializer,
''' encrypts it and stores it in one column, so each public read/write property here becomes part of
''' that stored text.
''' </summary>
Public Class mVerbindung
    Private _iD As Integer
    Private _ordnerID As Integer
    Private _verbindungsart As eVerbindungsart
    Private _bezeichnung As String
    Private _iDIP As String
    Private _kennwort As String
    Private _rDPBenutzer As String
    Private _rDPKennwort As String
    Private _rDPFullscreen As Boolean
    Private _alleDesktops As Boolean
    Private _notiz As String

    ''' <summary>
    ''' Set from the table row when loaded. A value below 1 makes SaveVerbindung insert a new row
    ''' instead of updating.
    ''' </summary>
    Public Property ID As Integer
        Get
            Return _iD
        End Get
        Set
            _iD = Value
        End Set
    End Property
    ''' <summary>
    ''' GetVerbindung overwrites this and Bezeichnung from the row's own columns after
    ''' deserializing, so the copies inside the encrypted XML are not what callers see.
    ''' </summary>
    Public Property OrdnerID As Integer
        Get
            Return _ordnerID
        End Get
        Set
            _ordnerID = Value
        End Set
    End Property
    Public Property Verbindungsart As eVerbindungsart
        Get
            Return _verbindungsart
        End Get
        Set
            _verbindungsart = Value
        End Set
    End Property
    Public Property Bezeichnung As String
        Get
            Return _bezeichnung
        End Get
        Set
            _bezeichnung = Value
        End Set
    End Property
    Public Property IDIP As String
        Get
            Return _iDIP
        End Get
        Set
            _iDIP = Value
        End Set
    End Property
    Public Property Kennwort As String
        Get
            Return _kennwort
        End Get
        Set
            _kennwort = Value
        End Set
    End Property
    Public Property RDPBenutzer As String
        Get
            Return _rDPBenutzer
        End Get
        Set
            _rDPBenutzer = Value
        End Set
    End Property
    Public Property RDPKennwort As String
        Get
            Return _rDPKennwort
        End Get
        Set
            _rDPKennwort = Value
        End Set
    End Property
    Public Property RDPFullscreen As Boolean
        Get
            Return _rDPFullscreen
        End Get
        Set
            _rDPFullscreen = Value
        End Set
    End Property
    Public Property AlleDesktops As Boolean
        Get
            Return _alleDesktops
        End Get
        Set
            _alleDesktops = Value
        End Set
    End Property
    Public Property Notiz As String
        Get
            Return _notiz
        End Get
        Set
            _notiz = Value
        End Set
    End Property
    ''' <summary>
    ''' XmlSerializer writes enum values by member name, so renaming a member stops already stored
    ''' connections of that kind from deserializing.
    ''' </summary>
    Enum eVerbindungsart
        Remotedesktop
        TeamViewer
    End Enum
End Class
End Namespace
