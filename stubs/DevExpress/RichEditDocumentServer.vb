' Stand-in for DevExpress (no registry here serves it): a document server that holds the plain
' text of its document. RTF and HTML are read into that text, and RTF is written from it;
' formatting beyond the text is not kept.
Namespace DevExpress.XtraRichEdit
    Public Class RichEditDocumentServer
        Implements IDisposable

        Public ReadOnly Property Document As New API.Native.Document

        Public Property Text As String
            Get
                Return Document.Inhalt
            End Get
            Set(value As String)
                Document.Inhalt = If(value, "")
            End Set
        End Property

        Public Property RtfText As String
            Get
                Return RtfFormat.Schreiben(Document.Inhalt)
            End Get
            Set(value As String)
                Document.Inhalt = RtfFormat.Lesen(value)
            End Set
        End Property

        Public WriteOnly Property HtmlText As String
            Set(value As String)
                Document.Inhalt = HtmlFormat.Lesen(value)
            End Set
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace DevExpress.XtraRichEdit.API.Native
    ''' <summary>
    ''' The document's text. Each Append method adds at its end.
    ''' </summary>
    Public Class Document
        Friend Inhalt As String = ""

        Public Sub AppendText(text As String)
            Inhalt &= text
        End Sub

        Public Sub AppendRtfText(rtfText As String)
            Inhalt &= RtfFormat.Lesen(rtfText)
        End Sub

        Public Sub AppendHtmlText(htmlText As String)
            Inhalt &= HtmlFormat.Lesen(htmlText)
        End Sub
    End Class
End Namespace
