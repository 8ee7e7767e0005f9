''' <summary>
''' Attachment data for print templates. Data holds the content as bytes and stays Nothing until
''' set.
''' </summary>
<Serializable> _
<System.ComponentModel.DisplayName("Anhaenge")>
Public Class clTemplateTicketsAnhang
    Private _iD As Integer
    Private _bezeichnung As String
    Private _identifikation As String
    ''' <summary>
    ''' Data's getter and setter pass the array reference through without copying, so editing the
    ''' returned bytes edits this attachment's content.
    ''' </summary>
    Private _data() As Byte

    ''' <summary>
    ''' The empty constructor leaves ID at 0 and both strings and Data at Nothing; callers fill the
    ''' object through its properties.
    ''' </summary>
    Public Sub New()
        'Leer
    End Sub

    Public Property ID As Integer
        Get
            Return Me._iD
        End Get
        Set(value As Integer)
            Me._iD = value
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

    Public Property Identifikation As String
        Get
            Return Me._identifikation
        End Get
        Set(value As String)
            Me._identifikation = value
        End Set
    End Property

    Public Property Data As Byte()
        Get
            Return Me._data
        End Get
        Set(value As Byte())
            Me._data = value
        End Set
    End Property

End Class
