''' <summary>
''' Serializable contact person with ID, first name and last name, whose FullName is rebuilt from
''' the two names on every read.
''' </summary>
<Serializable>
Public Class clTemplateAnsprechpartner
    Public Property ID As Integer
    Public Property Name As String
    Public Property Vorname As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Writes the auto-property backing fields directly; the argument order is first name before
    ''' last name.
    ''' </summary>
    Public Sub New(ID As Integer, Vorname As String, Name As String)
        _ID = ID
        _Vorname = Vorname
        _Name = Name
    End Sub

    Public ReadOnly Property FullName As String
        Get
            Return BuildFullName()
        End Get
    End Property

    Private Function BuildFullName() As String
        Dim FullName As String = ""
        ' VB string = treats Nothing as "", so a missing name counts as empty: Vorname "A" with
        ' Name Nothing gives "A", both set gives "A B", and both empty gives "".
        If _Vorname = "" And _Name <> "" Then
            FullName = _Name
        ElseIf _Vorname <> "" And _Name = "" Then
            FullName = _Vorname
        ElseIf _Vorname = "" And _Name = "" Then
            FullName = ""
        ElseIf _Vorname <> "" And _Name <> "" Then
            FullName = _Vorname & " " & _Name
        End If
        Return FullName
    End Function
End Class
