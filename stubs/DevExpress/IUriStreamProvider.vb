' Stand-in for DevExpress (no registry here serves it): the interface through which the document
' server asks for the bytes of an image that a document names by URI.
Imports System.IO

Namespace DevExpress.Office.Services
    Public Interface IUriStreamProvider
        Function GetStream(uri As String) As Stream
    End Interface
End Namespace
