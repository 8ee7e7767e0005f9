Namespace Verbindungen.Model
''' <summary>
''' One node of the flat folder-and-connection list that GetList builds. Parent holds the ID of a
''' folder node.
''' </summary>
Public Class mVerbindungenListe
    Private _iD As Integer
    Private _ordner As Boolean
    Private _parent As Integer
    Private _bezeichnung As String
    Private _dBID As Integer
    ''' <summary>
    ''' Node key. Folders use their database ID; connections get keys from -10 downward, so they
    ''' never equal a positive folder ID.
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
    ''' Always the real database ID, for folders and connections alike.
    ''' </summary>
    Public Property DBID As Integer
        Get
            Return _dBID
        End Get
        Set
            _dBID = Value
        End Set
    End Property
    Public Property Parent As Integer
        Get
            Return _parent
        End Get
        Set
            _parent = Value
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
    Public Property Ordner As Boolean
        Get
            Return _ordner
        End Get
        Set
            _ordner = Value
        End Set
    End Property
    ''' <summary>
    ''' Gives 0 for folder nodes and 1 for connection nodes.
    ''' </summary>
    Public ReadOnly Property ImageIndex As Integer
        Get
            If Ordner Then Return 0
            Return 1
        End Get
    End Property
End Class
End Namespace
