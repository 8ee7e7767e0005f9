Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports TelviMex.Core.Verbindungen.Model

Namespace Verbindungen
    ''' <summary>
    ''' Reads and writes the connection folders and connections of an address through db.Ticket.
    ''' Connection details are stored as encrypted XML in the Inhalt column.
    ''' </summary>
    Public Class clVerbindungManager
        ''' <summary>
        ''' Encrypts in SaveVerbindung and decrypts in GetVerbindung with the same key string, so
        ''' both calls must keep using matching keys.
        ''' </summary>
        Private AES As AES_versschlüsseln
        Public Sub New()
            AES = New AES_versschlüsseln()
        End Sub
        ''' <summary>
        ''' Returns all folders of the address first, then all its connections. If the address has
        ''' no folder yet, one is created and named after the address's Suchbegriff, or Firma1 when
        ''' that is null. The folders are then read again, so the new folder appears in the result.
        ''' </summary>
        Public Function GetList(ByVal AdressID As Integer) As mVerbindungenListe()
            Dim dtOrdner As DataTable = GetDtOrdner(AdressID)
            If dtOrdner.Rows.Count = 0 Then
                ' Rows(0) expects the address row to exist; if it does not, this throws before
                ' anything is inserted.
                Dim Bez As String = SYRINEXConvert.ToStr(db.Ticket.SQLausführen($"Select COALESCE(Suchbegriff, Firma1) as Bezeichnung from adressen where ID={AdressID}", False).Rows(0)(0))
                db.Ticket.SQLausführen($"Insert Into VerbindungenOrdner (AdresseID,Bezeichnung) VALUES ({AdressID},@Bezeichnung)", {New SqlClient.SqlParameter() With {.ParameterName = "@Bezeichnung", .Value = Bez}})
                dtOrdner = GetDtOrdner(AdressID)
            End If
            Dim Liste As New List(Of mVerbindungenListe)
            For Each rowOrdner As DataRow In dtOrdner.Rows
                Dim mo As New mVerbindungenListe
                mo.ID = SYRINEXConvert.ToInt(rowOrdner("ID"))
                mo.DBID = SYRINEXConvert.ToInt(rowOrdner("ID"))
                mo.Bezeichnung = SYRINEXConvert.ToStr(rowOrdner("Bezeichnung"))
                ' A folder with a null ParentID keeps the default Parent of 0.
                If rowOrdner("ParentID") IsNot DBNull.Value Then mo.Parent = SYRINEXConvert.ToInt(rowOrdner("ParentID"))
                mo.Ordner = True
                Liste.Add(mo)
            Next

            Dim dt As DataTable = db.Ticket.SQLausführen("Select v.ID,v.OrdnerID,v.Bezeichnung " &
                                                         "from Verbindungen v " &
                                                         "INNER JOIN VerbindungenOrdner vo on vo.ID=v.OrdnerID " &
                                                         $"Where vo.AdresseID={AdressID}", False)
            ' Connection nodes get keys -10, -11, -12 and so on in query order. DBID keeps the
            ' database ID that GetVerbindung and VerbindungLoschen need. Parent is the folder's
            ' database ID, which equals that folder node's ID.
            Dim ID As Integer = -10
            For Each row As DataRow In dt.Rows
                Dim mme As New mVerbindungenListe
                mme.ID = ID
                ID -= 1
                mme.DBID = SYRINEXConvert.ToInt(row("ID"))
                mme.Bezeichnung = SYRINEXConvert.ToStr(row("Bezeichnung"))
                mme.Parent = SYRINEXConvert.ToInt(row("OrdnerID"))
                Liste.Add(mme)
            Next

            Return Liste.ToArray
        End Function
        ''' <summary>
        ''' Counts connections across all folders of the address by joining on the folder's
        ''' AdresseID.
        ''' </summary>
        Public Function GetCountVerbindungen(ByVal AdressID As Integer) As Integer
            Dim dt As DataTable = db.Ticket.SQLausführen("Select Count(*) from Verbindungen v " &
                                                         "INNER JOIN VerbindungenOrdner vo on vo.ID=v.OrdnerID " &
                                                         $"Where vo.AdresseID={AdressID}", False)
            Return SYRINEXConvert.ToInt(dt.Rows(0)(0))
        End Function
        Private Shared Function GetDtOrdner(ByVal AdressID As Integer) As DataTable
            Return db.Ticket.SQLausführen($"Select * from VerbindungenOrdner where AdresseID={AdressID}", False)
        End Function
        ''' <summary>
        ''' Only the name is passed as a parameter. AdresseID and ParentID are written into the
        ''' statement as given.
        ''' </summary>
        Public Sub CreateFolder(ByVal AdresseID As Integer, ByVal ParentID As Integer, ByVal Bezeichnung As String)
            db.Ticket.SQLausführen($"Insert Into VerbindungenOrdner (AdresseID,Bezeichnung,ParentID) VALUES ({AdresseID},@Bezeichnung,{ParentID})",
                                   {New SqlClient.SqlParameter() With {.ParameterName = "@Bezeichnung", .Value = Bezeichnung}})
        End Sub
        ''' <summary>
        ''' Deletes the folder's connections first, then the folder. Subfolders and their
        ''' connections are not touched by these two statements.
        ''' </summary>
        Public Sub OrdnerLoeschen(ByVal OrdnerID As Integer)
            db.Ticket.SQLausführen($"Delete from Verbindungen where OrdnerID={OrdnerID}", False)
            db.Ticket.SQLausführen($"Delete from VerbindungenOrdner where ID={OrdnerID}", False)
        End Sub
        ''' <summary>
        ''' Expects the database ID (DBID), not the negative tree key. The Inhalt value is decrypted
        ''' and deserialized, then ID, OrdnerID and Bezeichnung are set from the row. An empty
        ''' Inhalt returns a new mVerbindung with ID 0. A missing row throws at Rows(0).
        ''' </summary>
        Public Function GetVerbindung(ByVal ID As Integer) As mVerbindung
            Dim dt As DataTable = db.Ticket.SQLausführen($"Select * from Verbindungen where ID={ID}", False)
            Dim sInhalt As String = SYRINEXConvert.ToStr(dt.Rows(0)("Inhalt"))
            If sInhalt <> "" Then
                sInhalt = AES.Entschlüsseln(sInhalt, "<VERBINDUNG_SCHLUESSEL>")
                Dim mo As mVerbindung = Deserialize(sInhalt)
                mo.ID = ID
                mo.OrdnerID = SYRINEXConvert.ToInt(dt.Rows(0)("OrdnerID"))
                mo.Bezeichnung = SYRINEXConvert.ToStr(dt.Rows(0)("Bezeichnung"))
                Return mo
            Else
                Return New mVerbindung
            End If
        End Function
        ''' <summary>
        ''' Encrypts the serialized object and stores it together with OrdnerID and Bezeichnung as
        ''' separate columns. An ID below 1 (for example 0 on a new object) inserts a row; any other
        ''' ID updates the row with that ID. The new row's ID is not written back to the object.
        ''' </summary>
        Public Sub SaveVerbindung(ByVal Verbindung As mVerbindung)
            Dim sVerbindung As String = Serialize(Verbindung)
            sVerbindung = AES.Verschlüsseln(sVerbindung, "<VERBINDUNG_SCHLUESSEL>")
            If Verbindung.ID < 1 Then
                'Insert
                db.Ticket.SQLausführen("Insert Into Verbindungen (OrdnerID,Bezeichnung,Inhalt) VALUES " &
                                       $"({Verbindung.OrdnerID},@Bezeichnung,@Inhalt)",
                                       {New SqlClient.SqlParameter() With {.ParameterName = "@Bezeichnung", .Value = Verbindung.Bezeichnung},
                                        New SqlClient.SqlParameter() With {.ParameterName = "@Inhalt", .Value = sVerbindung}})
            Else
                'Update
                db.Ticket.SQLausführen($"Update Verbindungen Set OrdnerID={Verbindung.OrdnerID}, Bezeichnung=@Bezeichnung," &
                            $"Inhalt=@Inhalt Where ID={Verbindung.ID}",
                            {New SqlClient.SqlParameter() With {.ParameterName = "@Bezeichnung", .Value = Verbindung.Bezeichnung},
                             New SqlClient.SqlParameter() With {.ParameterName = "@Inhalt", .Value = sVerbindung}})
            End If
        End Sub
        ''' <summary>
        ''' Takes the database ID, not the tree key.
        ''' </summary>
        Public Sub VerbindungLoschen(ByVal ID As Integer)
            db.Ticket.SQLausführen($"Delete from Verbindungen where ID={ID}", False)
        End Sub
        ''' <summary>
        ''' Turns the XML into UTF-8 bytes in memory and reads them back as a string. Deserialize
        ''' reverses this with the same encoding.
        ''' </summary>
        Private Function Serialize(ByVal Verbindung As mVerbindung) As String
            Dim stream As MemoryStream = New MemoryStream()
            Dim serializer As XmlSerializer = New XmlSerializer(Verbindung.GetType())
            serializer.Serialize(stream, Verbindung)
            Dim xml As String = Encoding.UTF8.GetString(stream.ToArray())
            stream.Close()
            Return xml
        End Function
        ''' <summary>
        ''' Throws if the decrypted text is not XML that XmlSerializer can read as mVerbindung.
        ''' </summary>
        Private Function Deserialize(ByVal xml As String) As mVerbindung
            Dim mo As New mVerbindung
            Dim serializer As XmlSerializer = New XmlSerializer(mo.GetType())
            Dim stream As New IO.MemoryStream(Encoding.UTF8.GetBytes(xml))
            Dim Verbindung As mVerbindung = CType(serializer.Deserialize(stream), mVerbindung)
            stream.Close()
            Return Verbindung
        End Function
    End Class
End Namespace
