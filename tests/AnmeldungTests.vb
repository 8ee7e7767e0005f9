''' <summary>
''' Logs in through clMitarbeiterLogin.Anmelden against mitarbeiter rows whose password is stored
''' either as plain text or as the "~X" hash. Each test checks both the accepted password and
''' rejected inputs.
''' </summary>
Public Class AnmeldungTests
    <Fact>
    Sub KlartextPasswort()
        ' The GUID suffix keeps the Anmeldename unique across runs, so the login can only match
        ' this row.
        Dim name As String = "klara" & Guid.NewGuid.ToString("N")
        Dim id As Integer = Neu("mitarbeiter", "Vorname", "Klara", "Name", "Klar", "Anmeldename", name, "Passwort", "geheim")
        Dim ma As clTemplateMitarbeiter = New clMitarbeiterLogin().Anmelden(name, "geheim")
        Assert.True(ma.AnmeldungErfolgreich)
        Assert.Equal(id, ma.ID)
        Assert.Equal("Klara Klar", ma.FullName)
        Assert.False(New clMitarbeiterLogin().Anmelden(name, "falsch").AnmeldungErfolgreich)
    End Sub

    <Fact>
    Sub Md5Passwort()
        Dim name As String = "moritz" & Guid.NewGuid.ToString("N")
        ' "~X" + upper-case MD5 of "USERPW" & password, as the program stores it.
        Dim hash As String = "~X" & Convert.ToHexString(Security.Cryptography.MD5.HashData(Text.Encoding.UTF8.GetBytes("USERPWgeheim")))
        Neu("mitarbeiter", "Vorname", "Moritz", "Name", "Hash", "Anmeldename", name, "Passwort", hash)
        Assert.True(New clMitarbeiterLogin().Anmelden(name, "geheim").AnmeldungErfolgreich)
        Assert.False(New clMitarbeiterLogin().Anmelden(name, "Geheim").AnmeldungErfolgreich)
        ' Typing the stored hash itself as the password must fail, so the hash is never compared
        ' to the input as it stands.
        Assert.False(New clMitarbeiterLogin().Anmelden(name, hash).AnmeldungErfolgreich)
    End Sub

    <Fact>
    Sub LeererNameOderLeeresPasswortMeldetNichtAn()
        Neu("mitarbeiter", "Vorname", "Leo", "Name", "Leer", "Anmeldename", "leo", "Passwort", "")
        ' An empty password is refused even though it equals the stored empty password.
        Assert.False(New clMitarbeiterLogin().Anmelden("leo", "").AnmeldungErfolgreich)
        Assert.False(New clMitarbeiterLogin().Anmelden("", "geheim").AnmeldungErfolgreich)
    End Sub
End Class
