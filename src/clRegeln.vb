''' <summary>
''' One feature switch. ID 0 means no database row exists yet, and saving then inserts one.
''' NameIntern must match an EnumRegeln member name exactly.
''' </summary>
Public Class clRegeln

    ''' <summary>
    ''' DB - ID
    ''' </summary>
    Public Property ID As Integer
    ''' <summary>
    ''' Programmbezeichnung
    ''' setzt sich bei clRegelmanager.enumregeln zusammen
    ''' </summary>
    Public Property NameIntern As String
    ''' <summary>
    ''' Aktiviert bzw Deaktiviert
    ''' </summary>
    Public Property Aktiviert As Boolean
    ''' <summary>
    ''' Bezeichnung für angezeigte Optionen
    ''' </summary>
    Public Property Bezeichnung As String
    ''' <summary>
    ''' Ausführliche Beschreibung falls noch notwendig
    ''' </summary>
    Public Property Beschreibung As String


End Class
