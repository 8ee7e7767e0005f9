Imports System.IO
Public Class SYRINEXLog

    ''' <summary>
    ''' Logs the message together with the stack trace.
    ''' </summary>
    Public Shared Sub Write(ex As Exception, Herkunft As Object)
        Write(ex.Message & Environment.NewLine & ex.StackTrace, Herkunft)
    End Sub
    Public Delegate Sub FehlerAufgetretenEventHandler(ByVal FehlerText As String, ByVal Fehlerort As String)
    Public Shared Event FehlerAufgetreten As FehlerAufgetretenEventHandler

    ''' <summary>
    ''' Appends to one file per Windows user and day in a Log folder beside the application,
    ''' then raises FehlerAufgetreten. Every failure, including one thrown by an event handler,
    ''' is swallowed, so logging never throws to the caller.
    ''' </summary>
    Public Shared Sub Write(ByVal txt As String, ByVal Herkunft As Object)
        Try

            Dim Dateiname As String = "{0}_{1}_Ticket.log"

            ' Dots and slashes in the short date are replaced so the date can sit inside the file name.
            Dateiname = String.Format(Dateiname,
                System.Environment.UserName,
                        DateTime.Now.ToShortDateString.Replace(".", "_").Replace("/", "_"))

            Dim logpath As String = Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "Log")
            If Not Directory.Exists(logpath) Then
                Directory.CreateDirectory(logpath)
            End If
            logpath = Path.Combine(logpath, Dateiname)

            Dim fs As FileStream
            If File.Exists(logpath) Then
                fs = New FileStream(logpath, FileMode.Append)
            Else
                fs = New FileStream(logpath, FileMode.Create)
            End If

            Dim w As StreamWriter = New StreamWriter(fs)
            ' Herkunft must not be Nothing. GetType would fail here, so nothing is written and
            ' the event is not raised; the file is closed all the same.
            Try
                w.Write(String.Format("{0}{1}{2}{3}{4}{5}", DateTime.Now, Environment.NewLine, Herkunft.GetType.Name, Environment.NewLine, txt, Environment.NewLine))
            Finally
                w.Close()
                fs.Close()
            End Try

            RaiseEvent FehlerAufgetreten(txt, Herkunft.GetType.Name)
        Catch ex As Exception

        End Try

    End Sub
End Class
