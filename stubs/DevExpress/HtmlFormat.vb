' Stand-in for DevExpress (no registry here serves it): reads the text out of HTML for
' RichEditDocumentServer.
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions

Friend Module HtmlFormat
    ''' <summary>
    ''' Tags are dropped, and head, style, script and comments with their content. A &lt;br&gt; is a
    ''' line break, and so is the end of a &lt;p&gt; or &lt;div&gt; where the line holds text. Runs of
    ''' white space count as one space, entities are decoded.
    ''' </summary>
    Function Lesen(html As String) As String
        If html Is Nothing Then Return ""
        html = Regex.Replace(html, "<!--.*?-->|<(head|style|script)\b.*?</\1\s*>", "", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        Dim sb As New StringBuilder
        For Each teil As Match In Regex.Matches(html, "<(/?)([a-zA-Z0-9]*)[^>]*>|[^<]+|<")
            Dim tag As String = teil.Groups(2).Value.ToLowerInvariant
            If Not teil.Value.StartsWith("<") OrElse teil.Value = "<" Then
                Dim text As String = WebUtility.HtmlDecode(Regex.Replace(teil.Value, "\s+", " "))
                If ZeilenAnfang(sb) Then text = text.TrimStart(" "c)
                sb.Append(text)
            ElseIf tag = "br" OrElse (teil.Groups(1).Value = "/" AndAlso (tag = "p" OrElse tag = "div") AndAlso
                                      Not ZeilenAnfang(sb)) Then
                While sb.Length > 0 AndAlso sb(sb.Length - 1) = " "c
                    sb.Length -= 1
                End While
                sb.Append(Environment.NewLine)
            End If
        Next
        Return sb.ToString.TrimEnd(" "c, vbCr(0), vbLf(0))
    End Function

    Private Function ZeilenAnfang(sb As StringBuilder) As Boolean
        Return sb.Length = 0 OrElse sb(sb.Length - 1) = vbLf(0)
    End Function
End Module
