''' <summary>
''' Serializable holder for the fields of one address, which clTicketLaden.LoadTicket fills from an
''' adressen row via SYRINEXHelper.FillClass.
''' </summary>
<Serializable>
Public Class clTemplateAdresse
    Public Property ID As Integer

    Private _suchbegriff As String
    Public Property Suchbegriff As String
        Get
            ' Until a search term is set, Suchbegriff reads as Firma1. Setting Nothing brings that
            ' fallback back, while an empty string is kept and returned as it is.
            If _suchbegriff Is Nothing Then Return Firma1
            Return _suchbegriff
        End Get
        Set
            _suchbegriff = Value
        End Set
    End Property

    Public Property Nummer As String
    Public Property Firma1 As String
    Public Property Name As String
    Public Property Vorname As String
    Public Property Strasse As String
    Public Property Plz As String
    Public Property Ort As String
    Public Property Telefon As String
    Public Property Art As String
    Public Property Handy As String
    Public Property Telefon2 As String
    Public Property Telefax As String
    Public Property EMail As String
    Public Property Internet As String

End Class
