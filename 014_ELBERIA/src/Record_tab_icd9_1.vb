Imports System.Data.SqlClient
''' <summary>
''' Classe di gestione della tabella tab_icd9_1
''' </summary>
Public Class Record_tab_icd9_1
       Inherits SerializableData
       '*** Attributi
       Public rowguid As System.Guid = System.Guid.NewGuid
       Public descrizione As String = ""
       Public icd_1 As String = ""
       Public nota As String = ""
       Public aggiornamento_data As DateTime = Now
       Public aggiornamento_medico As String = ""
       Public inserimento_data As DateTime = Now
       Public inserimento_medico As String = ""
       ''' <summary>
       ''' Holds the result of the last operation: "OK", "NF" or an error text. It is not
       ''' serialized.
       ''' </summary>
       <System.Xml.Serialization.XmlIgnore()> Public rc As String = "NF"

       ''' <summary>
       ''' Inserisce l'icd nella tabella tab_icd9_1
       ''' </summary>
       ''' <param name="DB">Connessione</param>
       ''' <returns>"OK" in caso di inserimento andato a buon fine, altrimenti il messaggio di errore</returns>
       Public Function Insert(ByRef DB As SQL) As String
           ' Before writing, a blank icd_1 and an icd_1 already in the table are refused with a
           ' message in rc.
           If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
           '**********************************************
           '*** Lettura per verifica stato
           Dim strSQL As String
           Dim dwDef As myDataView = Nothing
           ' Blank means empty after Trim. The duplicate lookup compares icd_1 as given.
           If Len(icd_1.Trim) > 0 Then
               strSQL = "SELECT * FROM tab_icd9_1 WHERE icd_1 = " & ValidateData.SQLString(icd_1)
               rc = DB.getViewLocal(strSQL, "tab_icd9_1", dwDef)
               If rc <> "OK" Then Return rc
               If dwDef.Count > 0 Then
                   dwDef.Dispose()
                   rc = "Chiave duplicata: il codice icd é già esistente."
                   Return rc
               End If
           Else
               rc = "Il codice icd non può essere nullo."
               Return rc
           End If
           dwDef.Dispose()
           ' The row is created with only the key and the insertion stamps, and Update then
           ' writes the other columns and the update stamps. If Update fails, the row stays with
           ' only these columns.
           strSQL = "INSERT tab_icd9_1 (rowguid,inserimento_data,inserimento_medico)" & _
                    " VALUES('{" & rowguid.ToString & "}'," & _
                        ValidateData.SQLDateTime(inserimento_data) & "," & _
                        ValidateData.SQLString(inserimento_medico) & ")"
           rc = DB.execCommand_SQL(strSQL)
           If rc <> "OK" Then Return rc
           rc = Update(DB)
           Return rc
       End Function

       ''' <summary>
       ''' There is no blank or duplicate check and no stamping. The instance values, stamps
       ''' included, are written as they stand.
       ''' </summary>
       Public Function InsertNet(ByRef DB As SQL) As String
           '**********************************************
           Dim strSQL As String = "INSERT tab_icd9_1 (rowguid,inserimento_data,inserimento_medico)" & _
                    " VALUES('{" & rowguid.ToString & "}'," & _
                        ValidateData.SQLDateTime(inserimento_data) & "," & _
                        ValidateData.SQLString(inserimento_medico) & ")"
           rc = DB.execCommand_SQL(strSQL)
           If rc <> "OK" Then Return rc
           rc = UpdateNet(DB)
           Return rc
       End Function

       ''' <summary>
       ''' Aggiorna l'icd della tabella tab_icd9_1
       ''' </summary>
       ''' <param name="DB">Connessione</param>
       ''' <returns>"OK" se in caso di aggiornamento andato a buon fine</returns>
       Public Function Update(ByRef DB As SQL) As String
           ' The stamps are set before UpdateNet builds its statement.
           aggiornamento_data = Now
           aggiornamento_medico = DB.CodiceFiscaleUtente
           rc = UpdateNet(DB)
           Return rc
       End Function
       Public Function UpdateNet(ByRef DB As SQL) As String
           ' An update never changes the insertion stamps. A rowguid missing from the table gets
           ' no row here.
           Dim strSQL = "UPDATE tab_icd9_1 set " & _
                   "descrizione = " & ValidateData.SQLString(descrizione) & "," & _
                   "icd_1 = " & ValidateData.SQLString(icd_1) & "," & _
                   "nota = " & ValidateData.SQLString(nota) & "," & _
                   "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                   "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico) & _
                   " WHERE rowguid = '{" & rowguid.ToString & "}'"
           rc = DB.execCommand_SQL(strSQL)
           Return rc
       End Function

       ''' <summary>
       ''' Elimina l'icd dalla tabella tab_icd9_1 e crea una riga nella tabella delle cancellazioni
       ''' </summary>
       ''' <param name="DB">Connessione</param>
       ''' <returns>"OK" in caso di cancellazione andata a buon fine</returns>
       Public Function Delete(ByRef DB As SQL) As String
           ' These stamps are not saved on the deleted row. They become the date and author of
           ' the seltaren_cancellazioni entry.
           aggiornamento_data = Now
           aggiornamento_medico = DB.CodiceFiscaleUtente
           Dim strSQL As String = "DELETE FROM tab_icd9_1 " & _
               " WHERE rowguid = '{" & rowguid.ToString & "}'"
           rc = DB.execCommand_SQL(strSQL)
           ' The deletion is logged only after it succeeds. If the log insert fails, the row is
           ' already gone and the log error is returned.
           If rc <> "OK" Then Return rc
           '*** Inserisco la riga nella tabella seltaren_cancellazioni
           strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico) VALUES(" & _
               ValidateData.SQLString("tab_icd9_1") & "," & _
               ValidateData.SQLGuid(rowguid) & "," & _
               ValidateData.SQLDateTime(aggiornamento_data) & "," & _
               ValidateData.SQLString(aggiornamento_medico) & ")"
           rc = DB.execCommand_SQL(strSQL)
           Return rc
       End Function

       ''' <summary>
       ''' Legge l'icd cercandolo per rowguid
       ''' </summary>
       ''' <param name="DB">Connessione</param>
       ''' <returns>"OK" in caso di lettura andata a buon fine</returns>
       ''' <remarks>Carica la stringa SQL e richiama la funzione di lettura Read</remarks>
       Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String
           Dim strSQL As String = "SELECT * FROM tab_icd9_1 WHERE rowguid = '{" & _rowguid.ToString & "}'"
           rc = Read(strSQL, DB)
           Return rc
       End Function

       ''' <summary>
       ''' Carica la query di lettura dell'icd
       ''' </summary>
       ''' <param name="DB">Connessione</param>
       ''' <returns>"OK" in caso di lettura andata a buon fine</returns>
       Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
           Dim dw As myDataView = Nothing

           rc = DB.getViewLocal(strSQL, "tab_icd9_1", dw)
           If rc <> "OK" Then Return rc
           If dw.Count > 0 Then
               rc = Load_Record(dw)
               Return rc
           Else
               rc = "NF"
               Return rc
           End If
       End Function

       ''' <summary>
       ''' Only row 0 is loaded. An empty view returns "NF" and leaves the fields unchanged.
       ''' </summary>
       Public Function Load_Record(ByVal Dw As myDataView) As String
           If Dw.Count > 0 Then
               rowguid = Dw(0)("rowguid")
               descrizione = Dw.getStringValue(0, "descrizione")
               icd_1 = Dw.getStringValue(0, "icd_1")
               nota = Dw.getStringValue(0, "nota")
               aggiornamento_data = Dw.getDateTimeValue(0, "aggiornamento_data")
               aggiornamento_medico = Dw.getStringValue(0, "aggiornamento_medico")
               inserimento_data = Dw.getDateTimeValue(0, "inserimento_data")
               inserimento_medico = Dw.getStringValue(0, "inserimento_medico")
               rc = "OK"
           Else
               rc = "NF"
           End If
           Return rc
       End Function

   End Class
