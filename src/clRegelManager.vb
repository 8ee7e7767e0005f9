Imports System.Data.SqlClient
Public Class clRegelManager

    ''' <summary>
    ''' Shared cache, loaded lazily when empty. Only the AlleRegeln setter reloads it, so
    ''' database changes made elsewhere stay unseen until then.
    ''' </summary>
    Private Shared Regeln As New Dictionary(Of EnumRegeln, clRegeln)

    Public Shared Function Aktiviert(Regel As EnumRegeln) As Boolean

        If Regeln.Count = 0 Then
            LoadRegeln()
        End If

        ' Every EnumRegeln member needs an AddRegel call in LoadRegeln. Otherwise this lookup
        ' throws KeyNotFoundException.
        Aktiviert = Regeln.Item(Regel).Aktiviert

    End Function

    ''' <summary>
    ''' Lädt alle Regeln in einem Array
    ''' </summary>
    Public Shared Property AlleRegeln As clRegeln()
        Get
            If Regeln.Count = 0 Then
                LoadRegeln()
            End If

            ' The array holds the cached objects themselves. Changing Aktiviert on them alters
            ' the cache at once, without saving.
            Dim l As New List(Of clRegeln)
            For Each r As KeyValuePair(Of EnumRegeln, clRegeln) In Regeln
                l.Add(r.Value)
            Next


            Return l.ToArray

        End Get
        Set(ByVal value As clRegeln())
            ' Saved first, then reloaded, so the cache reflects the stored rows and picks up
            ' the IDs of inserted rules.
            SaveRegeln(value)
            LoadRegeln()
        End Set
    End Property

    Private Shared Sub LoadRegeln()

        Regeln.Clear()

        ' These defaults apply whenever the database has no valid row for a rule.
        AddRegel(EnumRegeln.WarnungAdresseAnzeigen, True, "Warnung der Adresse anzeigen")
        AddRegel(EnumRegeln.ToDOAusblenden, False, "ToDo Ansicht ausblenden")
        AddRegel(EnumRegeln.WavAnzeigen, False, "Restliche Wartungsvertrags-Minuten errechnen und anzeigen")
        AddRegel(EnumRegeln.MehrfachOeffnenVerbieten, False, "Mehrfaches öffnen von Tickets verbieten")

        AddRegel(EnumRegeln.ErinnerungBeiTelefonaten, False, "Erinnerung für Telefonat anlegen", "Ist nur in der Telefonliste ersichtlich, nirgends sonst.")
        AddRegel(EnumRegeln.AutoExpandToDo, True, "Tickettabelle auf Startseite automatisch ausklappen")
        AddRegel(EnumRegeln.ZeitenChangeMitarbeiter, False, "Mitarbeiter von Zeiten im Ticket ändern erlauben")
        AddRegel(EnumRegeln.WarnenWennUserNichtAngemeldet, False, "Warnt Sie beim Zuordnen eines Bearbeiters zu einem Ticket wenn dieser nicht angemeldet ist.")
        Dim dt As DataTable = db.Ticket.SQLausführen("Select * from Regeln")
        For Each dr As DataRow In dt.Rows

            If dr.Item("NameIntern") IsNot DBNull.Value AndAlso dr.Item("Aktiviert") IsNot DBNull.Value Then
                Try

                    Dim sName As String = dr.Item("NameIntern").ToString
                    Dim sAktiviert As String = dr.Item("Aktiviert").ToString

                    ' Enum.Parse is case-sensitive. Unknown names throw, and the catch below
                    ' skips that row and goes on loading. With duplicate rows, the last one
                    ' wins.
                    Dim eRegel As EnumRegeln = CType([Enum].Parse(GetType(EnumRegeln), sName), EnumRegeln)
                    If Regeln.ContainsKey(eRegel) = True Then
                        ' Only "true" in any case or "1" enables a rule. Any other stored
                        ' value disables it.
                        If sAktiviert.ToLower = "true" Or sAktiviert = "1" Then
                            Regeln.Item(eRegel).Aktiviert = True
                        Else
                            Regeln.Item(eRegel).Aktiviert = False
                        End If
                        Regeln.Item(eRegel).ID = CInt(dr.Item("ID"))
                    End If
                Catch ex As Exception

                    'versuchen alles zu laden
                End Try

            End If
        Next

    End Sub

    Private Shared Sub AddRegel(Regel As EnumRegeln, Aktiv As Boolean, Bezeichnung As String, Optional beschreibung As String = "")

        Regeln.Add(Regel, New clRegeln With {.NameIntern = Regel.ToString,
                                                     .Aktiviert = Aktiv,
                                                     .Bezeichnung = Bezeichnung,
                                                     .Beschreibung = beschreibung})

    End Sub

    Private Shared Sub SaveRegeln(value As clRegeln())
        Dim Parameter As SqlParameter
        Dim ParameterName As SqlParameter

        For Each regel As clRegeln In value
            ' Rules without an ID get a new row. All others are updated by matching
            ' NameIntern, not by ID.
            If regel.ID = 0 Then
                Parameter = New SqlParameter With {.ParameterName = "@Aktiviert", .Value = regel.Aktiviert}
                ParameterName = New SqlParameter With {.ParameterName = "@NameIntern", .Value = regel.NameIntern}
                db.Ticket.SQLausführen("Insert Into Regeln (NameIntern,Aktiviert) VALUES " &
                                       "(@NameIntern,@Aktiviert)", Parameter, ParameterName)
            Else

                Parameter = New SqlParameter With {.ParameterName = "@Aktiviert", .Value = regel.Aktiviert}
                ParameterName = New SqlParameter With {.ParameterName = "@NameIntern", .Value = regel.NameIntern}
                db.Ticket.SQLausführen("Update Regeln Set NameIntern=@NameIntern, Aktiviert = @Aktiviert " &
                                       "Where NameIntern=@NameIntern", Parameter, ParameterName)
            End If


        Next

    End Sub

    Public Enum EnumRegeln
        ''' <summary>
        ''' Warnung in Telefonliste und bei Neue Ticket wird die Adresse angezeigt
        ''' z.b. wenn der Kunde aufgekündigt hat.  
        ''' </summary>
        WarnungAdresseAnzeigen
        ''' <summary>
        '''Diese Regel Blendet die ToDO´s der anderen User aus. Dadurch wird ein großes Ticketsystem
        ''' wesentlich beschleunigt, da weniger Tickets geladen werden müssen
        ''' </summary>
        ToDOAusblenden
        ''' <summary>
        ''' Warnen wenn ein Wartungsvertrag eine bestimmte Anzahl vondn Minuten und z.b. in den letzten 14 Tagen unterschritten wird.
        ''' </summary>
        WavAnzeigen
        ''' <summary>
        ''' Sobald eine etwas geöffnet wird, ist es für alle anderen nicht mehr möglich dieses Ticket zu öffnen
        ''' </summary>
        MehrfachOeffnenVerbieten
        ''' <summary>
        ''' Beim anlegen eines Telefonates wird gefragt ob auch gleich eine Erinnerung gespeichert werden soll.
        ''' </summary>
        ErinnerungBeiTelefonaten
        ''' <summary>
        ''' Die Ticket Tabelle auf der Startseite wird standartmäßig geöffnet.
        ''' </summary>
        AutoExpandToDo
        ''' <summary>
        ''' Ermöglicht das Ändern des Mitarbeiters in den Tickets 
        ''' </summary>
        ZeitenChangeMitarbeiter
        ''' <summary>
        ''' Warnt bei der Ticket-Speicherung, wenn der Zugewiesene Anwender nicht aktiv angemeldet ist
        ''' </summary>
        WarnenWennUserNichtAngemeldet

    End Enum

End Class
