' Wraps database access for either MS SQL Server or MySQL, chosen by the field art ("ms" or "my")
' at construction. The public entry points SQLausführen, get_Dataset, update_Dataset, save_Dataset
' and insert_rtf pass each call to an _ms or _my variant, which opens its own connection from
' connstr, runs the statement and closes it again. The ParamArray overload of SQLausführen puts
' its parameters into the shared field par, where the back ends read them and reset it, so calls
' on one instance must not overlap. When a back end detects a lost connection it sets
' KeineConnectionZumServer, and SQLausführen then raises TimeoutToServer(False), waits ten seconds
' and retries, raising TimeoutToServer(True) once a retry gets through. Other errors reach eError
' and SYRINEXLog through SqlLog.
Imports Devart.Data.MySql
Imports System.Text.RegularExpressions
Imports System
Imports DevExpress.RichEdit
Imports System.Linq

''' <summary>
''' Instances keep only settings; apart from sql_conn, which is only read by insert_rtf and
''' conn_schließen, no connection outlives a single call.
''' </summary>
Public Class datenbank
    Delegate Sub TimeoutToServerEventHandler(ServerErreicht As Boolean)
    ''' <summary>
    ''' Wird zuerst ausgelöst, wenn die Verbindung zum Server verloren geht.
    ''' Dann wartet die Datenbank-Klasse 10 Sekunden und führt den Befehl erneut aus.
    ''' Sobald die Verbindung wieder vorhanden ist, wird dieses Event erneut ausgelöst. Ist Variable ServerErreicht auf True,
    ''' dann hat es wieder geklappt.
    ''' </summary>
    ''' <param name="ServerErreicht">Bestimmt, ob die Verbindung zum Server automatisch wieder hergestellt wurde.</param>
    Public Event TimeoutToServer As TimeoutToServerEventHandler
    Delegate Sub eErrorEventHandler(Fehler As String)
    ''' <summary>
    ''' Wird bei einem Fehler von SQL ausgelöst
    ''' </summary>
    ''' <param name="Fehler">Fehler-Meldung von SQL</param>
    Public Event eError As eErrorEventHandler

    ''' <summary>
    ''' Any value other than "ms" or "my" makes the dispatching methods run nothing and return their
    ''' defaults: an empty table, the unchanged ds, or False.
    ''' </summary>
    Public art As String = ""
    Public connstr As String = ""
    ''' <summary>
    ''' Untyped Object field; insert_rtf and conn_schließen treat it as the connection type that
    ''' matches art.
    ''' </summary>
    Public sql_conn
    Public Kennung As String = ""
    ''' <summary>
    ''' Wird auf true gesetzt, wenn die Datenbankverbindung gestört ist. Wird wieder False, 
    ''' sobald die Verbindung zum Server wieder hergestellt wurde.
    ''' </summary>
    Public KeineConnectionZumServer As Boolean = False
    ''' <summary>
    ''' Handed from the ParamArray overload to the back ends, which copy name and value onto their
    ''' own command and then set it to Nothing.
    ''' </summary>
    Dim par As SqlClient.SqlParameter()
    ''' <summary>
    ''' Moment at which WaitForServerConnection stops waiting; it stays Nothing until the first lost
    ''' connection.
    ''' </summary>
    Public TryConnectionAt As DateTime?

    ''' <summary>
    ''' For MySQL without a charset key, the server version is queried once and charset=utf8mb4 is
    ''' appended unless the version string contains "5.1".
    ''' </summary>
    Friend Sub New(my_art As String, my_connstr As String)
        art = my_art
        connstr = my_connstr
        If art = "my" Then
            'Charset=utf8mb4  oder Charset=utf8
            If connstr.Contains("charset") = False Then
                If SYRINEXConvert.ToStr(SQLausführen("select version()").Rows(0)(0)).Contains("5.1") = False Then
                    ' Appended without a separator, so my_connstr must already end with a
                    ' semicolon for the new key to be parsed as its own entry.
                    connstr = my_connstr & "charset=utf8mb4;"
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Meldet einen Datenbankfehler über das Event eError und schreibt ihn ins Log.
    ''' </summary>
    Private Sub SqlLog(Fehler As String, Optional befehl As String = "")
        ' The back ends set this flag before calling here, so lost-connection errors never reach
        ' eError or the log; TimeoutToServer reports them instead.
        If KeineConnectionZumServer = True Then
            Return
        End If
        RaiseEvent eError(Fehler & " " & befehl)
        SYRINEXLog.Write(Fehler & " " & befehl, Me)

    End Sub
    ''' <summary>
    '''   Ausführen eines SQL-Statements.
    '''   </summary>
    '''   <param name="befehl">SQL-Befehl</param>
    Public Function SQLausführen(ByVal befehl As String, Optional sql_boost As Boolean = False) As DataTable
        ' Reset so that a flag left over from an earlier call cannot trigger a retry.
        KeineConnectionZumServer = False


        Dim dt As New DataTable
        If art = "ms" Then
            dt = SQLausführen_ms(befehl, connstr, False, Nothing, "", False)
        ElseIf art = "my" Then
            dt = SQLausführen_my(befehl, connstr, False, Nothing, "", False)
        End If
        If KeineConnectionZumServer = True Then
            WaitForServerConnection()
            dt = SQLausführen(befehl, sql_boost)
            If KeineConnectionZumServer = False Then
                RaiseEvent TimeoutToServer(True)
            End If
            Return dt
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Replaces Nothing values with DBNull.Value on the caller's own parameter objects, so they are
    ''' sent as SQL NULL. A call with no parameters leaves par as an empty array rather than
    ''' Nothing, so the back ends take the parameterized branch and add nothing.
    ''' </summary>
    Public Function SQLausführen(befehl As String, ParamArray para As SQLClient.SqlParameter()) As DataTable
        KeineConnectionZumServer = False


        Dim dt As New DataTable
        par = para
        If par IsNot Nothing Then
            For i As Integer = 0 To par.Length - 1
                If par(i).Value Is Nothing Then
                    par(i).Value = DBNull.Value
                End If
            Next
        End If
        If art = "ms" Then
            dt = SQLausführen_ms(befehl, connstr, False, Nothing, "", False)
        ElseIf art = "my" Then
            dt = SQLausführen_my(befehl, connstr, False, Nothing, "", False)
        End If
        If KeineConnectionZumServer = True Then
            WaitForServerConnection()
            ' The retry passes the same para objects, which already carry the DBNull substitution
            ' and any @ prefix added by the MySQL back end.
            dt = SQLausführen(befehl, para)
            If KeineConnectionZumServer = False Then
                RaiseEvent TimeoutToServer(True)
            End If
        End If
        ' Also cleared here because a back end that fails before building its command, for example
        ' while opening the connection, leaves par set.
        par = Nothing
        Return dt
    End Function

    ''' <summary>
    ''' Blocks the calling thread for about ten seconds, checking the deadline once per second; the
    ''' False event is raised on this thread before the wait starts.
    ''' </summary>
    Private Sub WaitForServerConnection()
        RaiseEvent TimeoutToServer(False)
        TryConnectionAt = Date.Now.AddSeconds(10)

        Do While Date.Now < TryConnectionAt
            System.Threading.Thread.Sleep(1000)
        Loop

    End Sub
    ''' <summary>
    ''' Fills table tbl_Name of ds and returns it, without the lost-connection retry; an error
    ''' outside the fill step makes the back end return Nothing, which replaces ds.
    ''' </summary>
    Public Function get_Dataset(ByVal befehl As String, ds As DataSet, tbl_Name As String) As DataSet
        If art = "ms" Then
            ds = SQLausführen_ms(befehl, connstr, True, ds, tbl_Name, False)
        ElseIf art = "my" Then
            ds = SQLausführen_my(befehl, connstr, True, ds, tbl_Name, False)
        End If
        Return ds
    End Function
    ''' <summary>
    ''' befehl must pass the back end's read test, or it runs as a plain statement and ds comes back
    ''' unchanged; when it passes, a command builder derives insert, update and delete commands from
    ''' it and writes the pending changes of tbl_Name.
    ''' </summary>
    Public Function update_Dataset(ByVal befehl As String, ds As DataSet, tbl_Name As String) As DataSet
        If art = "ms" Then
            ds = SQLausführen_ms(befehl, connstr, True, ds, tbl_Name, True)
        ElseIf art = "my" Then
            ds = SQLausführen_my(befehl, connstr, True, ds, tbl_Name, True)
        End If
        Return ds
    End Function
    Private Function get_spalten(befehl As String) As String
        If befehl.ToLower.Contains("where") Then
            Dim such As String = befehl.ToLower.Remove(0, befehl.LastIndexOf("where") + 5)
            If such.ToLower.Contains("order") Then
                such = such.Remove(such.ToLower.IndexOf("order"))
            End If
            Dim ls As New List(Of String)
            Do While such.Contains(",") = False
                Dim split As String() = such.Split("=")
                ls.Add(split(0).Trim)
                such = such.Remove(0, such.IndexOf(",") + 1)
            Loop
            Return such.ToString
        Else
            Return ""
        End If
    End Function
    '''<summary>
    ''' Führt einen SQL-Befehl auf einem MS SQL Server aus.
    ''' </summary>
    ''' <param name="befehl">SQL-Abfrage</param>
    ''' <returns>DataTable oder DataSet</returns>
    ''' <remarks>Wird durch die Funktion SQLAusführen aufgerufen</remarks>
    Public Function SQLausführen_ms(ByVal befehl As String, connstr As String, Optional ds_erstellen As Boolean = False, Optional ds As DataSet = Nothing, Optional tbl_name As String = "", Optional soll_updaten As Boolean = False)
        Dim dt As New DataTable
        Dim conn As SqlClient.SqlConnection

        Try

            conn = New SqlClient.SqlConnection(connstr)
            conn.Open()

            ' bef is taken before the true/false substitution, so the classification sees the
            ' original text. The substitution is case-sensitive and hits every lowercase
            ' occurrence, including inside literals or names: "aktiv = true" becomes "aktiv = 1",
            ' while "TRUE" stays.
            Dim bef As String = befehl.ToUpper
            befehl = befehl.Replace("true", "1")
            befehl = befehl.Replace("false", "0")
            bef = bef.Trim()
            ' And binds tighter than Or, so the INTO exclusion applies only to SELECT; "SELECT a
            ' INTO b FROM c" therefore goes to the non-query branch.
            If bef.StartsWith("SELECT") And bef.IndexOf("INTO") < 0 Or
                bef.StartsWith("TRANSFORM") Or
                bef.StartsWith("SHAPE") Or
                bef.StartsWith("EXECUTE") Or
                bef.StartsWith("EXEC SYS.SP_HELPINDEX") Then

                Try
                    '<Daten abrufen>
                    Dim da As SqlClient.SqlDataAdapter
                    dt = New DataTable
                    ' AddWithValue copies only name and value, so type, size and direction set on
                    ' the original parameters are not carried over.
                    If par Is Nothing Then
                        da = New SqlClient.SqlDataAdapter(befehl, conn)

                    Else
                        Dim selcmd As New SqlClient.SqlCommand(befehl, conn)
                        For Each p As SqlClient.SqlParameter In par
                            selcmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                        Next
                        da = New SqlClient.SqlDataAdapter
                        da.SelectCommand = selcmd
                        par = Nothing
                    End If

                    If ds_erstellen = False Then
                        da.Fill(dt)
                    ElseIf soll_updaten = False Then
                        da.Fill(ds, tbl_name)
                    Else
                        ' The builder gives the adapter the update, insert and delete commands.
                        Dim SQLCb As New SqlClient.SqlCommandBuilder(da)
                        ' The builder generates its commands from the select's schema, which needs
                        ' a primary key or unique column in the result.
                        da.Update(ds, tbl_name)
                    End If
                    da.Dispose()
                    '</Daten abrufen>
                Catch ex As Exception
                    ' Read errors are logged but not rethrown, so the caller gets the empty or
                    ' partly filled table, or ds as it stood.
                    SqlLog(ex.Message, befehl)
                End Try
            Else
                '<Update oder Insert Befehl>

                Dim sqlcmd As New SqlClient.SqlCommand(befehl, conn)
                If par IsNot Nothing Then
                    For Each p As SqlClient.SqlParameter In par
                        sqlcmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                    Next
                    par = Nothing
                End If
                Try
                    sqlcmd.ExecuteNonQuery()

                    ' Runs on the same connection after the statement, so dt holds one row with
                    ' the session's last identity value, which is DBNull when none was generated.
                    Dim da As New SqlClient.SqlDataAdapter("SELECT @@IDENTITY", conn)
                    da.Fill(dt)
                Catch ex As Exception
                    SqlLog(ex.Message, befehl)
                End Try
                '</Update oder Insert Befehl>
            End If
            conn.Close()
            If ds_erstellen = False Then
                Return dt
            Else
                Return ds
            End If

        Catch expSQl As SqlClient.SqlException
            ' Only this exact ErrorCode counts as a lost connection and leads to the retry in
            ' SQLausführen; this path returns without closing conn.
            If expSQl.ErrorCode = -2146232060 Then
                '<Verbindung nicht hergestellt>
                KeineConnectionZumServer = True
                SqlLog(expSQl.Message, befehl)
                Return Nothing
                '</Verbindung nicht hergestellt>
            Else
                SqlLog(expSQl.Message, befehl)
                conn.Close()
                Return Nothing
            End If
        Catch expAll As System.IO.DirectoryNotFoundException

        Catch ex As Exception
            SqlLog(ex.Message, befehl)
            conn.Close()
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Rewrites MS-style syntax first. Brackets become backticks, and GETDATE becomes CURRENT_DATE,
    ''' so GETDATE() turns into CURRENT_DATE(), which carries no time of day. SELECT TOP n becomes a
    ''' trailing LIMIT n.
    ''' </summary>
    Public Function SQLausführen_my(ByVal befehl As String, connstr As String, Optional ds_erstellen As Boolean = False, Optional ds As DataSet = Nothing, Optional tbl_name As String = "", Optional soll_updaten As Boolean = False)
        befehl = befehl.Replace("[", "`")
        befehl = befehl.Replace("]", "`")
        befehl = befehl.Replace("GETDATE", "CURRENT_DATE")
        ' Detection ignores spaces and case, but the position search below only finds the
        ' lowercase form " top ", and only "top n" and "Top n" are removed afterwards.
        If befehl.Replace(" ", "").Trim.ToLower.Contains("selecttop") Then 'limit 1
            'SELECT TOP 1 %tbl_ticket.ID%, %tbl_ticket.Bezeichnung%,

            Dim z As Integer = befehl.IndexOf(" top ")
            ' z lands on the p of "top". The loop skips non-digits until the first digit run and
            ' stops on the character after it. For "SELECT top 5 ID FROM t", z starts at 9, the
            ' digit 5 is read at 11, the loop stops at 12, and the result is "SELECT  ID FROM t
            ' LIMIT 5".
            z += 3

            Dim ende As Boolean = False
            Dim is_int As Boolean = False
            Dim nr As String = ""
            Do While ende = False
                Dim zeichen As String = befehl(z)
                Dim e As Integer
                If Integer.TryParse(zeichen, e) = True Then
                    is_int = True
                    nr &= befehl(z)
                Else
                    If is_int = True Then
                        ende = True
                    End If
                End If
                z += 1
            Loop
            ' Replace removes every occurrence of the text "top n" in the statement, not only the
            ' one after SELECT.
            befehl = befehl.Replace("top " & nr, "")
            befehl = befehl.Replace("Top " & nr, "")
            ' Appended at the very end, so it follows any ORDER BY already present.
            befehl &= " LIMIT " & nr
        End If
        Dim dt As New DataTable

        Dim conn As MySqlConnection
        Try
            conn = New MySqlConnection(connstr)
            conn.Open()

            Dim bef As String = befehl.ToUpper
            bef = bef.Trim()
            ' Only procedures starting with SYRINEX_ and the two SHOW forms are read as result
            ' sets; any other CALL runs as a non-query.
            If bef.StartsWith("SELECT") And bef.IndexOf("INTO") < 0 Or
                    bef.StartsWith("TRANSFORM") Or
                    bef.StartsWith("SHAPE") Or
                    bef.StartsWith("CALL SYRINEX_") Or
                    bef.StartsWith("SHOW INDEX FROM") Or
                    bef.StartsWith("SHOW PROCEDURE ") Then
                Try
                    'Daten abrufen>
                    Dim da As MySqlDataAdapter
                    If par Is Nothing Then
                        da = New MySqlDataAdapter(befehl, conn)
                    Else
                        Dim selcmd As New MySqlCommand(befehl, conn)
                        For Each p As SqlClient.SqlParameter In par
                            ' The @ prefix is written back onto the caller's SqlParameter objects,
                            ' so a retry sees names that are already prefixed.
                            If p.ParameterName.StartsWith("@") = False Then
                                p.ParameterName = "@" & p.ParameterName
                            End If
                            selcmd.Parameters.AddWithValue(p.ParameterName, p.Value)
                        Next
                        da = New MySqlDataAdapter()
                        da.SelectCommand = selcmd
                        par = Nothing
                    End If

                    dt = New DataTable
                    If ds_erstellen = False Then
                        da.Fill(dt)
                    ElseIf soll_updaten = False Then
                        da.Fill(ds, tbl_name)
                    Else
                        ' The builder gives the adapter the update, insert and delete commands.
                        Dim SQLCb As New MySqlCommandBuilder(da)
                        da.Update(ds, tbl_name)
                    End If
                    da.Dispose()
                    ''</Daten abrufen>
                Catch ex As MySqlException
                    SqlLog(ex.Message, befehl)
                    Console.WriteLine("Error: " & ex.ToString())
                Finally
                    ' The connection is closed again further down; a second Close on a closed
                    ' connection has no effect.
                    conn.Close()
                End Try
            Else
                ' String parameter values are run through ClearText only in this non-query branch;
                ' parameters of read statements keep every character.
                Dim sqlcmd As New MySqlCommand(befehl, conn)
                If par IsNot Nothing Then
                    For Each p As SqlClient.SqlParameter In par
                        If p.ParameterName.StartsWith("@") = False Then
                            p.ParameterName = "@" & p.ParameterName
                        End If
                        Try

                            If p.Value IsNot Nothing Then
                                If p.Value.GetType = GetType(String) Then
                                    ' For MySQL this drops every character outside U+0000–U+007F,
                                    ' so "Müller" is stored as "Mller", and the stripped value
                                    ' stays on the caller's parameter object.
                                    p.Value = ClearText(p.Value.ToString)
                                End If
                            End If
                        Catch ex As Exception

                        End Try
                        sqlcmd.Parameters.AddWithValue(p.ParameterName, p.Value)


                    Next
                    par = Nothing
                End If
                Try
                    sqlcmd.ExecuteNonQuery()
                    ' dt receives one row holding LAST_INSERT_ID() for this connection, which is
                    ' the generated key after an insert into an auto-increment table.
                    Dim da As New MySqlDataAdapter("SELECT LAST_INSERT_ID()", conn)
                    da.Fill(dt)
                Catch ex As Exception
                    SqlLog(ex.Message, befehl)
                End Try
            End If
            conn.Close()
            If ds_erstellen = False Then
                Return dt
            Else
                Return ds
            End If
        Catch expMySQL As MySqlException
            ' Only this exact ErrorCode is treated as a lost connection; every other
            ' MySqlException is logged and yields Nothing.
            If expMySQL.ErrorCode = -2147467259 Then
                KeineConnectionZumServer = True
                SqlLog(expMySQL.Message, befehl)
                Return Nothing
            Else
                SqlLog(expMySQL.Message, befehl)
                conn.Close()
                Return Nothing
            End If
        Catch ex As Exception
            SqlLog(ex.Message, befehl)
            conn.Close()
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Entfernt bei MySQL Zeichen außerhalb des ASCII-Bereichs (z. B. "Ä") aus Zeichenfolgen.
    ''' </summary>
    ''' <param name="strIn">Text, der bereinigt werden soll</param>
    ''' <returns>Bereinigter Text</returns>
    Function ClearText(ByVal strIn As String) As String
        ' For "ms" the text is returned unchanged. The static Regex.Replace uses only the
        ' application domain's default match timeout, so the catch applies only when such a
        ' timeout is configured.
        If art = "my" Then
            Try
                ' Replace invalid characters with empty strings.
                Return Regex.Replace(strIn, "[^\u0000-\u007F]", String.Empty)
            Catch ex As RegexMatchTimeoutException
                ' Cancel the match.
                Return String.Empty
            End Try
        Else
            Return strIn
        End If

    End Function
    ''' <summary>
    ''' befehl(i) must be the select for ds.Tables(i), matched by position. Tables are written one
    ''' after another without a transaction, so the first failure returns False while earlier tables
    ''' stay saved.
    ''' </summary>
    Public Function save_Dataset(ByVal befehl As String(), ds As DataSet) As Boolean
        Dim gespeichert As Boolean

        If art = "ms" Then
            gespeichert = save_dataset_ms(ds, befehl, connstr)
        ElseIf art = "my" Then
            gespeichert = save_dataset_my(ds, befehl, connstr)

        End If
        Return gespeichert
    End Function
    ''' <summary>
    ''' Open sits outside the Try, so a failed connection throws to the caller instead of returning
    ''' False.
    ''' </summary>
    Private Function save_dataset_ms(ds As DataSet, befehl As String(), connstr As String) As Boolean
        Dim gespeichert As Boolean = False


        Dim conn As SqlClient.SqlConnection

        Dim da As SqlClient.SqlDataAdapter


        conn = New SqlClient.SqlConnection(connstr)
        conn.Open()
        Try


            For i As Integer = 0 To ds.Tables.Count - 1

                da = New SqlClient.SqlDataAdapter(befehl(i), conn)
                Dim SQLCb As New SqlClient.SqlCommandBuilder()
                SQLCb.DataAdapter = da
                ' SetAllValues=False makes updates set only the changed columns, and
                ' OverwriteChanges puts only the key in the WHERE clause, so the last writer wins
                ' without a concurrency check.
                SQLCb.SetAllValues = False
                SQLCb.ConflictOption = ConflictOption.OverwriteChanges
                ' Builds the update command before Update; the insert and delete commands are
                ' generated on demand from the same builder.
                SQLCb.GetUpdateCommand()
                da.Update(ds.Tables(i))
                da.Dispose()

            Next
            conn.Close()
            gespeichert = True
        Catch ex As Exception
            ' Logged with the first select, whichever table failed.
            SqlLog(ex.Message, befehl(0))
            conn.Close()
        End Try

        Return gespeichert
    End Function
    ''' <summary>
    ''' Same procedure as save_dataset_ms, through the MySQL provider; here too Open is outside the
    ''' Try.
    ''' </summary>
    Private Function save_dataset_my(ds As DataSet, befehl As String(), connstr As String) As Boolean

        Dim gespeichert As Boolean = False

        Dim conn As MySqlConnection


        Dim da As MySqlDataAdapter
        conn = New MySqlConnection(connstr)
        conn.Open()
        Try

            For i As Integer = 0 To ds.Tables.Count - 1
                Dim save_befehl As String = befehl(i)
                da = New MySqlDataAdapter(save_befehl, conn)
                Dim SQLCb As New MySqlCommandBuilder()
                SQLCb.DataAdapter = da
                SQLCb.SetAllValues = False
                SQLCb.ConflictOption = ConflictOption.OverwriteChanges
                SQLCb.GetUpdateCommand()
                da.Update(ds.Tables(i))
                da.Dispose()

            Next
            conn.Close()
            gespeichert = True
        Catch ex As Exception
            SqlLog(ex.Message, befehl(0))
            conn.Close()
        End Try

        Return gespeichert
    End Function
    ''' <param name="sql_befehl">SQL-Befehl, der ausgeführt werden soll</param>
    ''' <returns>True, wenn die Abfrage erfolgreich war.</returns>
    Public Function ms_test(connstr As String, Optional sql_befehl As String = "") As Boolean
        Dim erfolgreich As Boolean = False
        Dim dt As DataTable
        Dim conn As New SqlClient.SqlConnection(connstr)

        Try
            conn.Open()
            If sql_befehl <> "" Then
                Dim da As New SqlClient.SqlDataAdapter(sql_befehl, conn)
                dt = New DataTable
                da.Fill(dt)

            End If

            conn.Close()
            erfolgreich = True
        Catch ex As Exception
            conn.Close()
        End Try

        Return erfolgreich

    End Function
    ''' <param name="sql_befehl">SQL-Befehl, der ausgeführt werden soll</param>
    ''' <returns>True, wenn die Abfrage erfolgreich war.</returns>
    Public Function my_test(connstr As String, Optional sql_befehl As String = "") As Boolean
        Dim erfolgreich As Boolean = False
        Dim dt As DataTable
        Dim conn As New MySqlConnection(connstr)

        Try
            conn.Open()
            If sql_befehl <> "" Then
                Dim da As New MySqlDataAdapter(sql_befehl, conn)
                dt = New DataTable
                da.Fill(dt)

            End If

            conn.Close()
            erfolgreich = True
        Catch ex As Exception
            conn.Close()
        End Try

        Return erfolgreich

    End Function
    ''' <summary>
    ''' Gibt die Benutzerdatenbanken des MS SQL Servers zurück
    ''' </summary>
    Public Function ms_databases(connstr As String) As DataTable
        Dim dt As New DataTable
        Try
            Using conn As New SqlClient.SqlConnection(connstr)
                conn.Open()
                Dim da As New SqlClient.SqlDataAdapter("select name from sysdatabases where dbid > 4", conn)
                dt = New DataTable
                da.Fill(dt)
            End Using
        Catch ex As Exception
            SqlLog(ex.Message)
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Gibt die Datenbanken des MySQL-Servers zurück
    ''' </summary>
    Public Function my_databases(connstr As String) As DataTable
        Dim dt As New DataTable
        Dim conn As New MySqlConnection(connstr)
        Try

            conn.Open()
            Dim da As New MySqlDataAdapter("show databases", conn)
            dt = New DataTable
            da.Fill(dt)
            conn.Close()
        Catch ex As Exception
            SqlLog(ex.Message)
            conn.Close()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Inserts into tabelle when sql_where is empty and otherwise updates the rows sql_where
    ''' selects. It always returns a new empty DataTable. For MySQL, all three branches of the
    ''' sql_conn test make the same call with connstr, so sql_conn's state does not change what
    ''' runs.
    ''' </summary>
    Public Function insert_rtf(tabelle As String, sql_where As String, felder As String(), rtf_texte As Object()) As DataTable
        Dim dt As New DataTable
        If art = "ms" Then
            SQLausführen_ms_rtf(tabelle, sql_where, felder, rtf_texte, connstr)
        ElseIf art = "my" Then
            If sql_conn.GetType().ToString() <> "System.Object" Then
                If TryCast(sql_conn, MySqlConnection).State = ConnectionState.Open Then
                    SQLausführen_my_rtf(tabelle, sql_where, felder, rtf_texte, connstr)
                Else
                    SQLausführen_my_rtf(tabelle, sql_where, felder, rtf_texte, connstr)
                End If
            Else
                SQLausführen_my_rtf(tabelle, sql_where, felder, rtf_texte, connstr)
            End If
        End If
        Try
            ' Not reached when the MySQL writer throws, because that writer has no Catch and its
            ' exception leaves this method first.
            conn_schließen()
        Catch expAll As Exception

        End Try
        Return dt
    End Function
    Public Sub SQLausführen_ms_rtf(tabelle As String, sql_where As String, felder As String(), rtf_texte As Object(), connstr As String)
        Dim conn As New SqlClient.SqlConnection(connstr)
        Try
            conn.Open()

            If sql_where = "" Then
                Dim sql As String = "Insert Into " & tabelle & " ("
                For i As Integer = 0 To felder.Length - 1
                    sql &= felder(i) & ","
                Next
                sql = sql.Remove(sql.Length - 1)
                sql &= ") VALUES ("
                For i As Integer = 0 To felder.Length - 1
                    sql &= "@" & felder(i) & ","
                Next
                sql = sql.Remove(sql.Length - 1)
                sql &= ")"
                Dim cmdi As String = sql
                Dim scmd As New SqlClient.SqlCommand(cmdi, conn)
                For i As Integer = 0 To felder.Length - 1
                    scmd.Parameters.AddWithValue("@" & felder(i), rtf_texte(i))
                Next
                scmd.ExecuteNonQuery()
                scmd = Nothing
            Else
                Dim sql As String = "Update " & tabelle & " set "
                For i As Integer = 0 To felder.Length - 1
                    sql &= felder(i) & "=@" & felder(i) & ","
                Next
                sql = sql.Remove(sql.Length - 1)
                Dim cmdi As String = sql & " " & sql_where
                Dim scmd As New SqlClient.SqlCommand(cmdi, conn)
                ' The update runs only when the first value is not Nothing. The type of that first
                ' value decides whether every value is saved as an image byte array or passed as
                ' it is.
                If rtf_texte(0) IsNot Nothing Then
                    If rtf_texte(0).GetType().ToString().StartsWith("System.Drawing") Then
                        With scmd
                            For i As Integer = 0 To felder.Length - 1
                                Dim imagein As System.Drawing.Image = rtf_texte(i)
                                'Convert image to bytestream can be save to database :
                                Dim Mstream As New System.IO.MemoryStream

                                ' Saving in the image's own RawFormat keeps its original encoding
                                ' in the stored bytes.
                                imagein.Save(Mstream, imagein.RawFormat)
                                Dim arrImage() As Byte = Mstream.GetBuffer()
                                .Parameters.AddWithValue("@" & felder(i), arrImage)
                            Next
                            .ExecuteNonQuery()
                        End With
                    Else
                        With scmd
                            For i As Integer = 0 To felder.Length - 1
                                .Parameters.AddWithValue("@" & felder(i), rtf_texte(i))
                            Next
                            .ExecuteNonQuery()
                        End With
                    End If
                End If
            End If
        Catch ex As Exception
            ' The message is kept only in a local variable; errors are neither logged nor raised,
            ' so callers cannot tell a failed write.
            Dim err As String = ex.Message

        Finally

            conn.Close()
            conn.Dispose()
        End Try

    End Sub
    ''' <summary>
    ''' Builds the same statements as the MS variant but has no image handling, no Nothing check on
    ''' the first value and no ClearText. With no Catch, exceptions reach the caller once Finally
    ''' has closed the connection.
    ''' </summary>
    Public Sub SQLausführen_my_rtf(tabelle As String, sql_where As String, felder As String(), rtf_texte As Object(), connstr As String)
        Dim conn As New MySqlConnection(connstr)
        Try
            conn.Open()

            If sql_where = "" Then
                'Insert-Befehl
                Dim sql As String = "Insert Into " & tabelle & " ("
                For i As Integer = 0 To felder.Length - 1
                    sql &= felder(i) & ","

                Next
                sql = sql.Remove(sql.Length - 1)
                sql &= ") VALUES ("
                For i As Integer = 0 To felder.Length - 1
                    sql &= "@" & felder(i) & ","
                Next
                sql = sql.Remove(sql.Length - 1)
                sql &= ")"
                Dim cmdi As String = sql
                Dim scmd As New MySqlCommand(cmdi, conn)
                For i As Integer = 0 To felder.Length - 1
                    scmd.Parameters.AddWithValue("@" & felder(i), rtf_texte(i))
                Next
                scmd.ExecuteNonQuery()
                scmd = Nothing
            Else
                'Update-Befehl
                Dim sql As String = "Update " & tabelle & " set "
                For i As Integer = 0 To felder.Length - 1
                    sql &= felder(i) & "=@" & felder(i) & ","
                Next
                sql = sql.Remove(sql.Length - 1)
                Dim cmdi As String = sql & " " & sql_where
                Dim scmd As New MySqlCommand(cmdi, conn)
                For i As Integer = 0 To felder.Length - 1
                    scmd.Parameters.AddWithValue("@" & felder(i), rtf_texte(i))
                Next
                scmd.ExecuteNonQuery()
                scmd = Nothing
            End If
        Finally

            conn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Closes sql_conn only when it converts to the connection type matching art and is open;
    ''' conversion failures and close errors are swallowed.
    ''' </summary>
    Public Sub conn_schließen()
        If sql_conn IsNot Nothing Then
            Try
                If art = "ms" Then
                    Dim test As SqlClient.SqlConnection

                    test = sql_conn
                    If test.State = ConnectionState.Open Then
                        test.Close()
                    End If
                ElseIf art = "my" Then
                    Dim test As MySqlConnection

                    test = sql_conn
                    If test.State = ConnectionState.Open Then
                        test.Close()
                    End If
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub
End Class
