''' <summary>
''' Holds the data of one ticket text entry: who wrote it and when, the sender header, the text as
''' RTF and plain text, and ids and flags for the mail, activity, attachment and kind. SetHTMLText
''' fills the plain and RTF text together from one HTML source by way of a DevExpress
''' RichEditDocumentServer. clTicketDruckID keeps two shared print ids that all code in the process
''' sees. The structure holds the same values as the class, adds ticket ids and an Uebernommen
''' field, and types Art as the enum where the class uses an Integer.
''' </summary>
<Serializable()> _
<System.ComponentModel.DisplayName("TicketText")> _
Public Class clTemplateTicketText
    Private _mitarbeiter As Integer
    Private _datum As Date

    Private _vonHeader As String

    Private _rtfText As String
    Private _plainText As String
    ''' <summary>
    ''' SetHTMLText never writes this field, so it changes only through the EmptyHtml property.
    ''' </summary>
    Private _emptyHtml As String

    ''' <summary>
    ''' This nested enum is a separate type from the top-level TicketTextArt, even though its names
    ''' and values match, so moving a value between the two needs a cast.
    ''' </summary>
    Enum TicketTextArt
        Normal = 3
        Intern = 4
        Extern = 5
    End Enum


    Private _mailID As Integer
    Private _iD As Integer
    Private _vonAdresse As Integer
    Private _taetigkeit As Integer
    Private _art As Integer
    Private _mail As Boolean
    Private _anhang As Integer
    Private _mitarbeiterOb As clTemplateMitarbeiter

    Property PlainText As String
        Get
            Return _plainText
        End Get
        Set(value As String)
            _plainText = value
        End Set
    End Property

    Property RtfText As String
        Get
            Return _rtfText
        End Get
        Set(value As String)
            _rtfText = value
        End Set
    End Property

    Property EmptyHtml As String
        Get
            Return _emptyHtml
        End Get
        Set(value As String)
            _emptyHtml = value
        End Set
    End Property
    Property VonHeader As String
        Get
            Return _vonHeader
        End Get
        Set(value As String)
            _vonHeader = value
        End Set
    End Property
    Property Datum As Date
        Get
            Return _datum
        End Get
        Set(value As Date)
            _datum = value
        End Set
    End Property
    Property Mitarbeiter As Integer
        Get
            Return _mitarbeiter
        End Get
        Set(value As Integer)
            _mitarbeiter = value
        End Set
    End Property
    Property MitarbeiterOb As clTemplateMitarbeiter
        Get
            Return _mitarbeiterOb
        End Get
        Set(value As clTemplateMitarbeiter)
            _mitarbeiterOb = value
        End Set
    End Property
    ''' <summary>
    ''' One parse fills both _plainText and _rtfText, so the two stay in step, while EmptyHtml and
    ''' VonHeader keep their values; each call builds a new document server.
    ''' </summary>
    Sub SetHTMLText(HTML As String)
        Dim doc As New DevExpress.XtraRichEdit.RichEditDocumentServer
        doc.HtmlText = HTML
        _plainText = doc.Text
        _rtfText = doc.RtfText
    End Sub

    Property MailID As Integer
        Get
            Return _mailID
        End Get
        Set(value As Integer)
            _mailID = value
        End Set
    End Property

    Property ID As Integer
        Get
            Return _iD
        End Get
        Set(value As Integer)
            _iD = value
        End Set
    End Property

    Property VonAdresse As Integer
        Get
            Return _vonAdresse
        End Get
        Set(value As Integer)
            _vonAdresse = value
        End Set
    End Property

    Property Taetigkeit As Integer
        Get
            Return _taetigkeit
        End Get
        Set(value As Integer)
            _taetigkeit = value
        End Set
    End Property

    Property Mail As Boolean
        Get
            Return _mail
        End Get
        Set(value As Boolean)
            _mail = value
        End Set
    End Property

    Property Anhang As Integer
        Get
            Return _anhang
        End Get
        Set(value As Integer)
            _anhang = value
        End Set
    End Property

    ''' <summary>
    ''' Art accepts any Integer; only 3, 4 and 5 match TicketTextArt members, and no check is made.
    ''' </summary>
    Property Art As Integer
        Get
            Return _art
        End Get
        Set(value As Integer)
            _art = value
        End Set
    End Property
End Class

<Serializable()> _
Public Class clTicketDruckID
    ''' <summary>
    ''' These shared fields are held once per process rather than per instance, and serialization
    ''' does not include them.
    ''' </summary>
    Public Shared TicketDruckID As Integer = 0
    Public Shared TicketsDruckID As Integer = 0

End Class

''' <summary>
''' The values run from 0 to 4, so the default of 0 is Keiner.
''' </summary>
Public Enum TextFilter
    Keiner
    EigeneEinträge
    Notizen
    VonAdresse
    Emails
End Enum

Public Enum TicketTextArt
    Normal = 3
    Intern = 4
    Extern = 5
End Enum

Public Structure stru_TicketText
    Dim Mitarbeiter As Integer
    Dim Datum As Date

    Dim PlainText As String
    Dim RtfText As String

    Dim VonAdresse As Integer
    Dim Von_Header As String

    Dim TicketID As Integer
    Dim TicketsID As Integer

    Dim Uebernommen As Integer
    Dim ID As Integer
    Dim AnhangID As Integer
    Dim Mail As Boolean
    ''' <summary>
    ''' A new structure starts with Art at 0, which matches none of the members 3, 4 or 5.
    ''' </summary>
    Dim Art As TicketTextArt
    Dim Taetigkeit As Integer
    Dim MailID As Integer
End Structure
