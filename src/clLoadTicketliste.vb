''' <summary>
''' Lists up to 100 open, visible tickets, newest LastUpdate first, for one employee, one address or
''' everyone, optionally narrowed by a search term. LoadUebersicht builds the SQL from
''' dialect-specific fragments, adds the filters, runs it through db.Ticket and copies selected
''' columns into clTemplateTicketliste objects.
''' </summary>
Public Class clLoadTicketliste
    ''' <summary>
    ''' A positive MBID takes precedence and Adresse is then ignored. With both at 0, tickets of
    ''' every owner are listed. No matches give an empty array.
    ''' </summary>
    Public Function LoadUebersicht(ByVal MBID As Integer, Optional ByVal Adresse As Integer = 0, Optional ByVal suche As String = "") As clTemplateTicketliste()
        Dim sMitarbeiter As String = ""
        Dim sAbgeschlossen As String = ""

        ' db.Ticket.art "ms" joins first and last name with the + operator; any other value uses
        ' CONCAT.
        If db.Ticket.art = "ms" Then
            sMitarbeiter = "(m.Vorname + ' ' + m.Name)"
            sAbgeschlossen = "cast(t.Abgeschlossen as bit)"
            sAbgeschlossen = "t.Abgeschlossen "
        Else
            sMitarbeiter = "CONCAT(m.Vorname , ' ' , m.Name)"
            sAbgeschlossen = "CAST(t.Abgeschlossen as INT)"
            sAbgeschlossen = "t.Abgeschlossen"
        End If


        Dim param As New List(Of SqlClient.SqlParameter)
        Dim Bedingung As String = ""
        If MBID > 0 Then
            ' Matches tickets through their ticket_bearbeiter entries, not through the
            ' t.Mitarbeiter column.
            Bedingung = $"and t.ID in (select ticket from ticket_bearbeiter where Mitarbeiter = {MBID} and Ticket=t.ID) "
        ElseIf Adresse > 0 Then
            Bedingung = $"and t.Adresse={Adresse} "
        End If

        ' Quotes are stripped first, so a term made only of quotes becomes empty and no search
        ' filter is added. The term matches either an exact TicketNr or any part of Bezeichnung;
        ' for example, "abc" becomes the LIKE pattern %abc%.
        suche = suche.Replace("'", "")
        suche = suche.Replace("""", "")
        If suche <> "" Then
            Bedingung &= "and (t.TicketNr=@Suche or t.Bezeichnung like @SucheLike) "
            param.Add(New SqlClient.SqlParameter() With {.ParameterName = "@Suche", .Value = suche})
            param.Add(New SqlClient.SqlParameter() With {.ParameterName = "@SucheLike", .Value = "%" & suche & "%"})
        End If

        ' A ticket is listed only if Abgeschlossen is not 1, Status is not 100, Prioritaet is not
        ' 'Warten auf Rückmeldung', its Ticket_Status has neither Abgeschlossen nor Rueckmeldung
        ' set to 1, and Sichtbar is 1. NULL passes each of the first five checks.
        Dim sql As String = "select Top 100 t.ID as TicketID,t.Bezeichnung,a.Suchbegriff,t.Prioritaet,t.LastUpdate,t.Datum,ta.Bezeichnung as Art,t.Status," &
                            sMitarbeiter & " as zug_Mitarbeiter, " & sAbgeschlossen & " as Offen,a.Nummer " &
                            "from ticket t " &
                            " left outer join Adressen a on t.Adresse = a.ID  " &
                            " left outer join Mitarbeiter m on t.Mitarbeiter = m.ID " &
                            " left outer join Ticket_Art ta on t.Art = ta.ID" &
                            " left outer join Ticket_Status ts on t.Status_ID = ts.ID" &
                            " where (((t.Abgeschlossen <> 1 or t.Abgeschlossen Is Null) and (t.Status <> 100 or t.Status Is Null)" &
                            " and (t.Prioritaet <> 'Warten auf Rückmeldung' or t.Prioritaet is null)) and" &
                            " ((ts.Abgeschlossen <> 1 or ts.Abgeschlossen is null) and (ts.Rueckmeldung <> 1 or ts.Rueckmeldung is null)) ) " & Bedingung &
                            "and t.Sichtbar=1 order by t.LastUpdate desc"

        Dim dt As DataTable = db.Ticket.SQLausführen(sql, param.ToArray)
        Dim cl As New List(Of clTemplateTicketliste)
        ' Copies only six columns. LetzterBearbeiter gets the name of the employee in
        ' t.Mitarbeiter.
        For Each row As DataRow In dt.Rows
            Dim c As New clTemplateTicketliste
            c.ID = SYRINEXConvert.ToInt(row("TicketID"))
            c.Betreff = SYRINEXConvert.ToStr(row("Bezeichnung"))
            c.Art = SYRINEXConvert.ToStr(row("Art"))
            c.LastUpdate = SYRINEXConvert.ToDate(row("LastUpdate"))
            c.LetzterBearbeiter = SYRINEXConvert.ToStr(row("zug_Mitarbeiter"))
            c.AdresseSuchbegriff = SYRINEXConvert.ToStr(row("Suchbegriff"))
            cl.Add(c)
        Next
        Return cl.ToArray
    End Function
End Class

''' <summary>
''' One row as returned by LoadUebersicht. Betreff holds the ticket's Bezeichnung.
''' </summary>
Public Class clTemplateTicketliste
    Private _iD As Integer
    Private _betreff As String
    Private _adresseSuchbegriff As String
    Private _art As String
    Private _letzterBearbeiter As String
    Private _lastUpdate As DateTime
    Public Property ID As Integer
        Get
            Return _iD
        End Get
        Set
            _iD = Value
        End Set
    End Property
    Public Property Betreff As String
        Get
            Return _betreff
        End Get
        Set
            _betreff = Value
        End Set
    End Property
    Public Property AdresseSuchbegriff As String
        Get
            Return _adresseSuchbegriff
        End Get
        Set
            _adresseSuchbegriff = Value
        End Set
    End Property
    Public Property Art As String
        Get
            Return _art
        End Get
        Set
            _art = Value
        End Set
    End Property
    Public Property LetzterBearbeiter As String
        Get
            Return _letzterBearbeiter
        End Get
        Set
            _letzterBearbeiter = Value
        End Set
    End Property
    Public Property LastUpdate As Date
        Get
            Return _lastUpdate
        End Get
        Set
            _lastUpdate = Value
        End Set
    End Property
End Class
