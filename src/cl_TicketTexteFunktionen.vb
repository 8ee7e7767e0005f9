' Rebuilds the RTF texts of one sub-ticket from its TicketTexte rows, newest first, into two
' documents. Texts go into the first document, saved as Bemerkung, with headers until the first
' text from the address appears. From then on, unless OhneEigeneEmails is set, each text goes into
' the second document, saved as Ticket. The flags decide which rows are skipped, when the loop
' stops early, whether the tickets row is written and which RTF is returned.
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraRichEdit.API.Native

Public Class cl_TicketTexteFunktionen
    ''' <summary>
    ''' Returns the first document's RTF, or the second's with ProblemZuruckGeben. The tickets row
    ''' is updated only when AllesZurückgeben and ProblemZuruckGeben are both False.
    ''' </summary>
    Public Function AllesNeuAufBauen(TicketsID As Integer, Optional AllesZurückgeben As Boolean = False, Optional ImmerMitHeader As Boolean = False, Optional OhneEigeneEmails As Boolean = False, Optional ByVal GruppeInHeader As String = "", Optional ProblemZuruckGeben As Boolean = False) As String 'RTFStr
        Dim sql As String = "Select Von,RTFText,VonAdresse,Mail,Art,PlainText,Datum from TicketTexte where (Geloescht <> 1 or Geloescht Is Null) and TicketsID=" & TicketsID.ToString & " order by Datum desc"
        Dim dt As DataTable = db.Ticket.SQLausführen(sql, False)
        Dim schonMalGeschrieben As Boolean = False
        Dim rtf As New DevExpress.XtraRichEdit.RichEditDocumentServer
        Dim rtfOhnFremdeEmails As New DevExpress.XtraRichEdit.RichEditDocumentServer
        ' With AllesZurückgeben both variables point to one document, so the texts of both
        ' branches land in one RTF in loop order.
        If AllesZurückgeben Then rtfOhnFremdeEmails = rtf
        Dim erstesMal As Boolean = True
        For Each row As DataRow In dt.Rows
            Dim RTFTextAdresse = row("RTFText").ToString
            Dim plaintextAdresse As String = "" : If row("PlainText") IsNot System.DBNull.Value Then plaintextAdresse = row("PlainText").ToString
            ' Rows with only plain text are turned into RTF, so both branches can append RTF.
            If RTFTextAdresse = "" And plaintextAdresse <> "" Then
                Using plaintextDokument As New DevExpress.XtraRichEdit.RichEditDocumentServer
                    plaintextDokument.Text = plaintextAdresse
                    RTFTextAdresse = plaintextDokument.RtfText
                End Using
            End If
            Dim vonAdresse As Boolean = False
            Dim art As Integer = 0
            Dim vonAdresseStr As String = row("VonAdresse").ToString
            Select Case vonAdresseStr
                Case "True" : vonAdresseStr = "1"
                Case "False" : vonAdresseStr = "0"
            End Select
            If row("Art") IsNot System.DBNull.Value Then art = CType(row("Art"), Integer)
            ' Art above TicketTextArt.Normal is kept only with AllesZurückgeben and is dropped
            ' whenever OhneEigeneEmails is set.
            If art > TicketTextArt.Normal And Not AllesZurückgeben Then Continue For
            If art > TicketTextArt.Normal And OhneEigeneEmails Then Continue For
            If row("VonAdresse") Is System.DBNull.Value Then vonAdresse = False Else vonAdresse = CType(row("VonAdresse"), Boolean)
            ' OhneEigeneEmails also drops mails that are not from the address.
            If vonAdresse = False And row("Mail") IsNot System.DBNull.Value And OhneEigeneEmails AndAlso CType(row("Mail"), Boolean) Then Continue For
            Dim istMail As Boolean = SYRINEXConvert.ToBool(row("Mail"))
            ' And binds tighter than Or. With rows own, own, address, own (newest first, none of
            ' them mails), the first two go into rtf and the last two into rtfOhnFremdeEmails,
            ' because schonMalGeschrieben stays True.
            If vonAdresse = False And schonMalGeschrieben = False Or OhneEigeneEmails Then
                ' Only the first appended text gets neither a separator nor a header.
                If erstesMal = True And ImmerMitHeader = False Then
                    rtf.Document.AppendRtfText(RTFTextAdresse)
                    erstesMal = False
                Else
                    rtf.Document.AppendText(Environment.NewLine & Environment.NewLine)
                    ' A group name replaces the sender for texts not from the address and adds the
                    ' date; the Von sender is HTML-encoded before it is inserted as HTML.
                    If vonAdresse = False And GruppeInHeader <> "" Then
                        rtf.Document.AppendHtmlText(String.Format("<u>{0} / {1}:</u>", GruppeInHeader, SYRINEXConvert.ToDate(row("Datum")).ToString))
                        rtf.Document.AppendText(Environment.NewLine)
                    ElseIf row("Von") IsNot System.DBNull.Value Then
                        rtf.Document.AppendHtmlText("<u>" & System.Net.WebUtility.HtmlEncode(row("Von").ToString) & ":</u>")
                        rtf.Document.AppendText(Environment.NewLine)
                    End If
                    rtf.Document.AppendRtfText(RTFTextAdresse)
                End If
                ' With ProblemZuruckGeben the loop stops at the first mail in either branch.
                If istMail And ProblemZuruckGeben Then
                    Exit For
                End If
            Else
                schonMalGeschrieben = True
                rtfOhnFremdeEmails.Document.AppendRtfText(RTFTextAdresse)
                If ProblemZuruckGeben And istMail Then Exit For
                ' Without AllesZurückgeben, an own mail in this branch ends the loop, so older
                ' texts are not collected.
                If vonAdresse = False And AllesZurückgeben = False Then
                    If istMail Then
                        Exit For
                    End If
                End If
            End If
        Next
        If AllesZurückgeben = False And ProblemZuruckGeben = False Then
            Dim lst_para As New List(Of SqlParameter)
            ' The texts travel as parameters, while TicketsID is still concatenated into the
            ' WHERE.
            lst_para.Add(New SqlParameter With {.ParameterName = "Ticket", .Value = rtfOhnFremdeEmails.RtfText})
            lst_para.Add(New SqlParameter With {.ParameterName = "Tickettext", .Value = rtfOhnFremdeEmails.Text})
            lst_para.Add(New SqlParameter With {.ParameterName = "Bemerkung", .Value = rtf.RtfText})
            lst_para.Add(New SqlParameter With {.ParameterName = "Bemerkungtext", .Value = rtf.Text})
            db.Ticket.SQLausführen("Update tickets SET Ticket=@Ticket, Ticket_text=@Tickettext, Bemerkung=@Bemerkung, Bemerkung_text=@Bemerkungtext where ID=" & TicketsID, lst_para.ToArray)
        End If
        If ProblemZuruckGeben Then
            Return rtfOhnFremdeEmails.RtfText
        Else
            Return rtf.RtfText
        End If

    End Function

End Class
