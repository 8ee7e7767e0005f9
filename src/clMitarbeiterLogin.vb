''' <summary>
''' Checks a login name and password against the mitarbeiter table. It returns a
''' clTemplateMitarbeiter whose AnmeldungErfolgreich is set only when the password matches.
''' </summary>
Public Class clMitarbeiterLogin
    Public Function Anmelden(ByVal Anmeldename As String, ByVal Passwort As String) As clTemplateMitarbeiter
        Dim tm As New clTemplateMitarbeiter
        If Anmeldename <> "" And Passwort <> "" Then
            Dim dt As DataTable = db.Ticket.SQLausführen(
                "select ID,ID as MitarbeiterID,Vorname,Name,Passwort from mitarbeiter where Anmeldename=@Anmeldename",
                {New SqlClient.SqlParameter() With {.ParameterName = "@Anmeldename", .Value = Anmeldename}})

            If dt.Rows.Count > 0 AndAlso dt.Rows(0)("Passwort") IsNot DBNull.Value Then
                ' The object is filled from the row before the password is compared, so a wrong
                ' password still returns employee data.
                tm = New clTemplateMitarbeiter(dt.Rows(0))

                Dim pwDb As String = dt.Rows(0)("Passwort").ToString
                ' A stored value starting with "~X" is compared with "~X" plus the upper-cased
                ' clMD5.GetMd5Hash result of "USERPW" followed by the password. Any other value is
                ' compared as plain text.
                If pwDb.StartsWith("~X") Then
                    If ("~X" & clMD5.GetMd5Hash("USERPW" & Passwort).ToUpper) = pwDb Then
                        tm.AnmeldungErfolgreich = True
                    End If
                Else
                    If pwDb = Passwort Then tm.AnmeldungErfolgreich = True
                End If
            End If
        End If
        Return tm
    End Function
End Class
