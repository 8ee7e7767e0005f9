Imports DevExpress.XtraRichEdit.Model

Public Class db
    Private Shared _ticket As datenbank
    Private Shared _fremd As datenbank
    Private Shared _iNI As INIDatei

    ''' <summary>
    ''' Dient der DB-Verbindung zur Ticketdatenbank
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property Ticket As datenbank
        Get
            If _ticket Is Nothing Then
                _ticket = GetDB()
            End If
            Return _ticket
        End Get
    End Property

    ''' <summary>
    ''' Dient der DB-Verbindung zu einer fremden Datenbank
    ''' </summary>
    ''' <returns></returns>
    Public Shared ReadOnly Property Fremd As datenbank
        Get
            If _fremd Is Nothing Then
                _fremd = GetDB_Fremd()
            End If
            Return _fremd
        End Get
    End Property

    Public Shared ReadOnly Property INI As INIDatei
        Get
            Return _iNI
        End Get
    End Property

    ''' <summary>
    ''' Liest die INI Datei aus und stellt die Verbindung zur DB bereit
    ''' </summary>
    ''' <returns></returns>
    Private Shared Function GetDB() As datenbank
        Dim my_pfade As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Einstellungen", "Einstellungen.ini")

        If IO.File.Exists(my_pfade) Then
            _iNI = New INIDatei(my_pfade)
            Dim my_art As String = _iNI.WertLesen("SQL", "db_art", "", 1024)
            Dim my_connstr As String = _iNI.WertLesen("SQL", "db_connstr", "", 1024)
            Return New datenbank(my_art, my_connstr)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Liest die INI-Datei aus und stellt die Verbindung zur Fremddatenbank bereit
    ''' </summary>
    ''' <returns></returns>
    Private Shared Function GetDB_Fremd() As datenbank
        Dim my_pfade As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Einstellungen", 
                                                 "Einstellungen.ini")

        If IO.File.Exists(my_pfade) Then
            _iNI = New INIDatei(my_pfade)
            Dim my_art As String = INI.WertLesen("SQL_Anbindung", "db_art", "", 1024)
            Dim my_connstr As String = INI.WertLesen("SQL_Anbindung", "db_connstr", "", 1024)

            ' Kein Connection-String konfiguriert.
            If my_connstr = "" Then Return Nothing

            Return New datenbank(my_art, my_connstr)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Dient der DB-Anbindung zu verschiedenen Datenbanken
    ''' </summary>
    ''' <param name="my_art">Die Art der Datenbank</param>
    ''' <param name="my_connstr">Der ConnectionString zur Datenbank</param>
    ''' <returns></returns>
    Public Shared Function GetDB_Custom(ByVal my_art As String, my_connstr As String) As datenbank
        Return New datenbank(my_art, my_connstr)
    End Function
End Class
