''' <summary>
''' Holds an employee's ID, first name and surname, plus a flag for whether login succeeded, and
''' builds a display name from the two name parts. Instances are filled either through the
''' parameterless constructor and property setters, which deserialisation relies on, or from a
''' DataRow. FullName is recomputed from the current fields on every read, so it never holds a
''' separate copy that could go out of date.
''' </summary>
<Serializable> _
Public Class clTemplateMitarbeiter
    Private _iD As Integer
    Private _vorname As String
    Private _name As String
    Private _anmeldungErfolgreich As Boolean

    Public Sub New()
        'Sub New für Deserialisierung
    End Sub

    ''' <summary>
    ''' Each column is read only if the row's table has it, so a query that omits a column leaves
    ''' that field at its default (0 or Nothing) instead of throwing; the columns read are
    ''' MitarbeiterID, Vorname and Name.
    ''' </summary>
    Public Sub New(dr As DataRow)
        If dr.Table.Columns.Contains("MitarbeiterID") Then
            Me._iD = SYRINEXConvert.ToInt(dr("MitarbeiterID"))
        End If

        If dr.Table.Columns.Contains("Vorname") Then
            Me._vorname = SYRINEXConvert.ToStr(dr("Vorname"))
        End If

        If dr.Table.Columns.Contains("Name") Then
            Me._name = SYRINEXConvert.ToStr(dr("Name"))
        End If

    End Sub

    Public Property ID As Integer
        Get
            Return Me._iD
        End Get
        Set(value As Integer)
            Me._iD = value
        End Set
    End Property

    Public Property Vorname As String
        Get
            Return Me._vorname
        End Get
        Set(value As String)
            Me._vorname = value
            BuildFullName()
        End Set
    End Property

    Public Property Name As String
        Get
            Return Me._name
        End Get
        Set(value As String)
            Me._name = value
            BuildFullName()
        End Set
    End Property

    Public ReadOnly Property FullName As String
        Get
            Return BuildFullName()
        End Get
    End Property

    ''' <summary>
    ''' VB's string = treats Nothing as equal to "", so a missing part counts as empty. Only the
    ''' non-empty parts appear, with one space when both are set: first name "A" and surname "B"
    ''' give "A B", and surname alone gives "B". Both empty give "".
    ''' </summary>
    Private Function BuildFullName() As String
        Dim fullName As String = ""
        If Me._vorname = "" And Not Me._name = "" Then
            fullName = Me._name
        ElseIf Not Me._vorname = "" And Me._name = "" Then
            fullName = Me._vorname
        ElseIf Me._vorname = "" And Me._name = "" Then
            fullName = ""
        ElseIf Not Me._vorname = "" And Not Me._name = "" Then
            fullName = Me._vorname & " " & Me._name
        End If

        Return fullName
    End Function

    Public Property AnmeldungErfolgreich As Boolean
        Get
            Return Me._anmeldungErfolgreich
        End Get
        Set(value As Boolean)
            Me._anmeldungErfolgreich = value
        End Set
    End Property

End Class
