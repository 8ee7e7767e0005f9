' Stand-in for DevExpress (no registry here serves it): reads the text out of RTF and writes the
' text as RTF for RichEditDocumentServer.
Imports System.Text

Friend Module RtfFormat
    ''' <summary>
    ''' Destinations whose group holds no text of the document.
    ''' </summary>
    Private ReadOnly Auslassen As New HashSet(Of String) From {
        "fonttbl", "colortbl", "stylesheet", "info", "pict", "object", "header", "headerl", "headerr",
        "headerf", "footer", "footerl", "footerr", "footerf", "listtable", "listoverridetable", "rsidtbl",
        "generator", "xmlnstbl", "themedata", "colorschememapping", "latentstyles", "datastore", "fldinst"}

    Private ReadOnly Ansi As Encoding = GetAnsi()

    Private Function GetAnsi() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(1252)
    End Function

    ''' <summary>
    ''' Line breaks become \par, \ { } are escaped and characters outside ASCII are written as \uN?.
    ''' </summary>
    Function Schreiben(text As String) As String
        Dim sb As New StringBuilder("{\rtf1\ansi\ansicpg1252\deff0{\fonttbl{\f0 Arial;}}\uc1\f0 ")
        For Each c As Char In text.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            Select Case c
                Case "\"c, "{"c, "}"c
                    sb.Append("\"c).Append(c)
                Case vbLf(0)
                    sb.Append("\par ")
                Case vbTab(0)
                    sb.Append("\tab ")
                Case Else
                    Dim code As Integer = AscW(c)
                    If code > 127 Then
                        sb.Append("\u").Append(If(code > 32767, code - 65536, code)).Append("?"c)
                    Else
                        sb.Append(c)
                    End If
            End Select
        Next
        Return sb.Append("}"c).ToString
    End Function

    ''' <summary>
    ''' Paragraph and line marks become line breaks, \'hh and \uN their characters; the groups of
    ''' the tables and of {\* ...} are left out. A text that is not RTF is taken as it is.
    ''' </summary>
    Function Lesen(rtf As String) As String
        If rtf Is Nothing Then Return ""
        If Not rtf.TrimStart.StartsWith("{\rtf") Then Return rtf
        Dim sb As New StringBuilder
        Dim gruppen As New Stack(Of (Boolean, Integer))
        Dim ueberspringen As Boolean = False
        Dim uc As Integer = 1
        Dim ersatzZeichen As Integer = 0
        Dim i As Integer = 0

        ' Adds text unless the group is left out or it is the fallback of a preceding \uN.
        Dim anfuegen = Sub(s As String)
                           If ersatzZeichen > 0 Then
                               ersatzZeichen -= 1
                           ElseIf Not ueberspringen Then
                               sb.Append(s)
                           End If
                       End Sub

        While i < rtf.Length
            Dim c As Char = rtf(i)
            If c = "{"c Then
                gruppen.Push((ueberspringen, uc))
                i += 1
            ElseIf c = "}"c Then
                If gruppen.Count > 0 Then
                    Dim vorher = gruppen.Pop()
                    ueberspringen = vorher.Item1
                    uc = vorher.Item2
                End If
                ersatzZeichen = 0
                i += 1
            ElseIf c = vbCr(0) OrElse c = vbLf(0) Then
                i += 1
            ElseIf c <> "\"c OrElse i + 1 >= rtf.Length Then
                anfuegen(c)
                i += 1
            Else
                Dim n As Char = rtf(i + 1)
                If Char.IsAsciiLetter(n) Then
                    Dim start As Integer = i + 1
                    i = start
                    While i < rtf.Length AndAlso Char.IsAsciiLetter(rtf(i))
                        i += 1
                    End While
                    Dim wort As String = rtf.Substring(start, i - start)
                    Dim zahlStart As Integer = i
                    If i < rtf.Length AndAlso rtf(i) = "-"c Then i += 1
                    While i < rtf.Length AndAlso Char.IsAsciiDigit(rtf(i))
                        i += 1
                    End While
                    Dim zahl As Integer = 0
                    Dim hatZahl As Boolean = Integer.TryParse(rtf.AsSpan(zahlStart, i - zahlStart), zahl)
                    If i < rtf.Length AndAlso rtf(i) = " "c Then i += 1

                    Select Case wort
                        Case "par", "line"
                            anfuegen(Environment.NewLine)
                        Case "tab"
                            anfuegen(vbTab)
                        Case "uc"
                            uc = zahl
                        Case "u"
                            If hatZahl Then
                                anfuegen(ChrW(If(zahl < 0, zahl + 65536, zahl)))
                                ersatzZeichen = uc
                            End If
                        Case Else
                            If Auslassen.Contains(wort) Then ueberspringen = True
                    End Select
                ElseIf n = "'"c AndAlso i + 3 < rtf.Length Then
                    Dim wert As Byte
                    If Byte.TryParse(rtf.AsSpan(i + 2, 2), Globalization.NumberStyles.HexNumber, Nothing, wert) Then
                        anfuegen(Ansi.GetString({wert}))
                    End If
                    i += 4
                Else
                    Select Case n
                        Case "*"c
                            ueberspringen = True
                        Case "~"c
                            anfuegen(ChrW(160))
                        Case "_"c
                            anfuegen("-")
                        Case "\"c, "{"c, "}"c
                            anfuegen(n)
                    End Select
                    i += 2
                End If
            End If
        End While
        Return sb.ToString
    End Function
End Module
