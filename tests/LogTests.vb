Imports System.IO

Public Class LogTests
    <Fact>
    Sub MeldungLandetImTagesprotokollUndLoestDasEreignisAus()
        Dim gemeldet As New List(Of String)
        ' Each raised event is recorded as origin, a colon, then the text, so origin and message
        ' are compared in one string.
        Dim handler As SYRINEXLog.FehlerAufgetretenEventHandler = Sub(text, ort) gemeldet.Add(ort & ": " & text)
        AddHandler SYRINEXLog.FehlerAufgetreten, handler
        Try
            ' The daily log file sits in a Log folder beside the test binaries and is named from
            ' the user name and today's date.
            Dim datei As String = Path.Combine(AppContext.BaseDirectory, "Log", $"{Environment.UserName}_{Date.Now:dd_MM_yyyy}_Ticket.log")
            Dim meldung As String = "Testmeldung " & Guid.NewGuid.ToString
            SYRINEXLog.Write(meldung, Me)
            Assert.Contains(meldung, File.ReadAllText(datei))
            ' Passing Me gives the class name as origin, and exactly one event arrives.
            Assert.Equal({"LogTests: " & meldung}, gemeldet)

            Dim laenge As Long = New FileInfo(datei).Length
            SYRINEXLog.Write("ohne Herkunft", Nothing)
            ' An unchanged file length shows that a call without origin writes nothing, and the
            ' single recorded event shows that it raises none.
            Assert.Equal(laenge, New FileInfo(datei).Length)
            Assert.Single(gemeldet)
        Finally
            ' Removed in Finally because the event is shared and would otherwise keep collecting
            ' in later tests.
            RemoveHandler SYRINEXLog.FehlerAufgetreten, handler
        End Try
    End Sub
End Class
