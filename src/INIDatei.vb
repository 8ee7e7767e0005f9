Imports System.IO

''' <summary>
''' Liest Werte aus einer INI-Datei im Windows-Format: [Sektion]-Köpfe und Zeilen Schlüssel=Wert.
''' </summary>
Public Class INIDatei
    Private ReadOnly _pfad As String

    Public Sub New(Pfad As String)
        _pfad = Pfad
    End Sub

    ''' <summary>
    ''' Der Wert ist alles nach dem ersten "="; Sektion und Schlüssel ohne Rücksicht auf Groß- und
    ''' Kleinschreibung. Fehlt Datei, Sektion oder Schlüssel, kommt Standard zurück. Wie beim
    ''' Windows-Aufruf ist Groesse der Puffer: der Wert wird auf Groesse - 1 Zeichen gekürzt.
    ''' </summary>
    Public Function WertLesen(Sektion As String, Schluessel As String, Standard As String, Groesse As Integer) As String
        Dim Wert As String = Standard
        If File.Exists(_pfad) Then
            Dim aktuelleSektion As String = ""
            For Each zeile As String In File.ReadAllLines(_pfad)
                zeile = zeile.Trim
                If zeile.StartsWith("[") AndAlso zeile.EndsWith("]") Then
                    aktuelleSektion = zeile.Substring(1, zeile.Length - 2).Trim
                ElseIf String.Equals(aktuelleSektion, Sektion, StringComparison.OrdinalIgnoreCase) AndAlso zeile.Contains("="c) Then
                    Dim pos As Integer = zeile.IndexOf("="c)
                    If String.Equals(zeile.Substring(0, pos).Trim, Schluessel, StringComparison.OrdinalIgnoreCase) Then
                        Wert = zeile.Substring(pos + 1).Trim
                        Exit For
                    End If
                End If
            Next
        End If
        If Wert IsNot Nothing AndAlso Wert.Length > Groesse - 1 Then Wert = Wert.Substring(0, Math.Max(Groesse - 1, 0))
        Return Wert
    End Function
End Class
