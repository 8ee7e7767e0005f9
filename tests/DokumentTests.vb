Imports System.IO
Imports System.Net
Imports DevExpress.Office.Services
Imports DevExpress.XtraRichEdit

''' <summary>
''' Checks that HTML set on a clTemplateTicketText becomes plain text and RTF, and that the RTF
''' reads back to the same text. It also checks that CustomImageStreamProvider fetches image bytes
''' over HTTP and gives an empty stream when a fetch fails.
''' </summary>
Public Class DokumentTests
    <Fact>
    Sub HtmlWirdZuTextUndRtf()
        Dim text As New clTemplateTicketText
        ' The head and style content are dropped and &amp;, &uuml; and &auml; are decoded. <br>
        ' and each paragraph end start a new line, and "liegt   bei." collapses to "liegt bei.".
        text.SetHTMLText("<html><head><style>p {color:red}</style></head><body><p>Sehr geehrte Damen &amp; Herren,</p>" & vbCrLf &
                         "<div><p>die Rechnung f&uuml;r M&auml;rz<br>liegt   bei.</p></div><p>Grüße</p></body></html>")
        Dim erwartet As String = String.Join(Environment.NewLine, "Sehr geehrte Damen & Herren,", "die Rechnung für März", "liegt bei.", "Grüße")
        Assert.Equal(erwartet, text.PlainText)
        Assert.DoesNotContain("ü", text.RtfText)
        Dim gelesen As New RichEditDocumentServer
        gelesen.RtfText = text.RtfText
        Assert.Equal(erwartet, gelesen.Text)
    End Sub

    <Fact>
    Sub BilderWerdenUeberDieUriGeladen()
        Dim port As Integer
        ' Port 0 lets the system pick a free port. The probe closes again so that HttpListener can
        ' take that port.
        Using probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
        End Using
        ' HttpListener takes each connection on a pool thread and the provider gives up after one
        ' second, so the pool may not have to wait before it adds threads.
        Dim arbeiter, ein As Integer
        Threading.ThreadPool.GetMinThreads(arbeiter, ein)
        Threading.ThreadPool.SetMinThreads(Math.Max(arbeiter, 16), ein)
        Using listener As New HttpListener
            listener.Prefixes.Add($"http://127.0.0.1:{port}/")
            listener.Start()
            Dim bild As Byte() = {137, 80, 78, 71, 1, 2, 3}
            Dim antwort = Task.Run(Sub()
                                       Dim ctx As HttpListenerContext = listener.GetContext()
                                       ctx.Response.OutputStream.Write(bild, 0, bild.Length)
                                       ctx.Response.Close()
                                   End Sub)
            Dim provider As IUriStreamProvider = New CustomImageStreamProvider
            Dim stream As Stream = provider.GetStream($"http://127.0.0.1:{port}/bild.png")
            ' The provider hands back the stream rewound to position 0, so it can be read from the
            ' start.
            Assert.Equal(0, stream.Position)
            Dim gelesen As New MemoryStream
            stream.CopyTo(gelesen)
            Assert.Equal(bild, gelesen.ToArray)
            ' Waiting here makes sure the server task has finished and has not thrown.
            antwort.Wait()

            ' Nothing calls GetContext for this request, so the provider gives up and returns an
            ' empty stream.
            Dim fehler As Stream = provider.GetStream($"http://127.0.0.1:{port}/fehlt.png")
            Assert.Equal(0, fehler.Length)
            ' A string that is not a URI also gives an empty stream.
            Assert.Equal(0, provider.GetStream("kein uri").Length)
        End Using
    End Sub
End Class
