Public Class Record_Ricoveri_Icd
    Inherits SerializableData
	Implements INetRecord
	Implements IClinicalRecord

    Public Property rowguid As Guid Implements INetRecord.rowguid

    Public Property codice As Guid Implements IClinicalRecord.codice

    Public Property id As Guid

    Public Property codice_icd As String

    Public Property tipo As String

    Public Property descrizione As String

    Public Property inserimento_data As Date Implements INetRecord.inserimento_data

    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico

    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data

    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico

    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione

#Region "PROPRIETà GENERICHE"
    Dim mySec As Security
    Public Const TableName As String = "seltaren_ricoveri_icd"
    Private ReadOnly Property myTableName() As String Implements INetRecord.TableName
		Get
			Return _myTableName
		End Get
    End Property
    Private _myTableName As String = TableName
    ''' <summary>
    ''' rc holds the last operation's result and is excluded from XML serialization.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public Property rc() As String Implements INetRecord.rc

    'Caratteristica della classe:
    'codifica e decodofica il testo.
    Public Sub code() Implements INetRecord.code
        codice_icd = mySec.code(codice_icd, False)
        descrizione = mySec.code(descrizione, False)
    End Sub
    Public Sub decode() Implements INetRecord.decode
        codice_icd = mySec.decode(codice_icd, False)
        descrizione = mySec.decode(descrizione, False)
    End Sub
#End Region

#Region "Costructor"

    Public Sub New()

        mySec = New Security


        ' Each new instance gets its own rowguid. codice and id stay Guid.Empty until they are
        ' assigned or loaded.
        rowguid = Guid.NewGuid
        codice = Guid.Empty
        id = Guid.Empty
        codice_icd = ""
        descrizione = ""
        tipo = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        ' Day and month are both 01, so the string converts to the same date whichever day/month
        ' order the culture uses.
        ultima_sincronizzazione = "01/01/1800"


        ' rc starts as "NF" until an operation sets it.
        rc = "NF"


    End Sub
#End Region

    ''' <summary>
    ''' inserisce nel db il record e scrive nel file di log lo statement
    ''' </summary>
    ''' <param name="DB">oggetto per la connessione al db</param>
    ''' <param name="loggable"></param>
    ''' <returns>OK se tutto è andato bene, EOF se non ci sono record, il messaggio di errore in tutti gli altri casi</returns>
    ''' <remarks></remarks>
    Public Function Insert(ByRef DB As SQL, _
                           Optional ByVal loggable As Boolean = True) As String
        ' Defaulted only when empty, so a value already set on the instance is kept.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "INSERT seltaren_ricoveri_icd " & _
                                "(rowguid,inserimento_data,inserimento_medico)" & _
                                " VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & _
                                "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        End If

        ' scrivo il record in locale
        rc = Update(DB, loggable)
        ' The logged statement is the INSERT, but rc is the result of the Update that followed it.
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' inserisce nel db il record e scrive nel file di log lo statement
    ''' </summary>
    ''' <param name="DB">oggetto per la connessione al db</param>
    ''' <param name="loggable"></param>
    ''' <returns>OK se tutto è andato bene, EOF se non ci sono record, il messaggio di errore in tutti gli altri casi</returns>
    ''' <remarks></remarks>
    Public Function InsertNet(ByRef DB As SQL, _
                              Optional ByVal loggable As Boolean = True) As String
        Dim strSQL As String = "INSERT seltaren_ricoveri_icd " & _
                                "(rowguid,inserimento_data,inserimento_medico)" & _
                                " VALUES('{" & rowguid.ToString & "}'," & ValidateData.SQLDateTime(inserimento_data) & _
                                "," & ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        End If

        ' scrivo il record in locale
        rc = UpdateNet(DB, False, loggable)
        log_line.scrivi_log(inserimento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Builds the statement without executing it. The trailing ";" and CRLF let several of these be
    ''' joined into one script. No encoding is applied here, and descrizione is cut to 100
    ''' characters.
    ''' </summary>
    Public Function InsertNetImport() As String
        Dim StrSQl As String = ""
        StrSQl = "INSERT seltaren_ricoveri_icd " & _
                 "(" & _
                 "rowguid," & _
                 "codice," & _
                 "id," & _
                 "codice_icd," & _
                 "descrizione," & _
                 "tipo," & _
                 "inserimento_data," & _
                 "inserimento_medico," & _
                 "aggiornamento_data," & _
                 "aggiornamento_medico" & _
                 " ) VALUES(" & _
                 "'{" & rowguid.ToString & "}'," & ValidateData.SQLGuid(codice) & "," & ValidateData.SQLGuid(id) & "," & _
                 ValidateData.SQLString(codice_icd, 0, True) & "," & _
                 ValidateData.SQLString(Mid(descrizione, 1, 100), 0, True) & "," & _
                 ValidateData.SQLString(tipo, 0, True) & "," & _
                 ValidateData.SQLDateTime(inserimento_data) & "," & _
                 ValidateData.SQLString(inserimento_medico, 0, True) & "," & _
                 ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                 ValidateData.SQLString(aggiornamento_medico, 0, True) & _
                 ") ;" & vbCrLf
        Return StrSQl
    End Function

    ''' <summary>
    ''' aggiorna il record nel database locale e scrive lo statement nel file di log
    ''' </summary>
    ''' <param name="DB">oggerro per la connessione al database</param>
    ''' <param name="loggable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Update(ByRef DB As SQL, _
                           Optional ByVal loggable As Boolean = True) As String

        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc

    End Function

    ''' <summary>
    ''' aggiorna il record nel database in rete e scrive lo statement nel file di log
    ''' </summary>
    ''' <param name="DB">oggetto per la connessione al database</param>
    ''' <param name="loggable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateNet(ByRef DB As SQL, _
                              Optional ByVal return_script As Boolean = False, _
                              Optional ByVal loggable As Boolean = True) As String

        Dim update_ultima_sincronizzazione As String = ""
        '  Se DB  è lo stesso della rete allora aggiorno la data di ultima sincornizzazione
        If DB.Archivio_Rete <> "" Then
            ' sono connesso al database di rete
            code() ' codifico prima per scriverlo in rete
            ' ultima_sincronizzazione is written only when connected to the network archive. Local
            ' updates leave the stored value untouched.
            update_ultima_sincronizzazione = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If

        Dim strSQL As String = "UPDATE seltaren_ricoveri_icd set " & _
                                "codice = " & ValidateData.SQLGuid(codice) & "," & _
                                "id = " & ValidateData.SQLGuid(id) & "," & _
                                "codice_icd = " & ValidateData.SQLString(codice_icd, 0, True) & "," & _
                                "descrizione = " & ValidateData.SQLString(Mid(descrizione, 1, 100), 0, True) & "," & _
                                "tipo = " & ValidateData.SQLString(tipo, 0, True) & "," & _
                                "inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & "," & _
                                "inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & "," & _
                                "aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                                "aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                                "token_postazione = ''" & _
                                update_ultima_sincronizzazione & _
                                     " WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' Returning the script here skips the ExecCommand below. With a network archive,
        ' codice_icd and descrizione are decoded first.
        If return_script Then
            ' return query di update
            If DB.Archivio_Rete <> "" Then decode()
            Return strSQL & ";"
        End If
        rc = DB.ExecCommand(strSQL)
        If DB.Archivio_Rete <> "" Then
            ' sono connesso al database di rete riscrivo in locale in chiaro il record (decodificato)
            decode()
        End If
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' cancella il record dal db e scrive lo statement nel file di log
    ''' </summary>
    ''' <param name="DB">oggetto per la connessione al db</param>
    ''' <returns>OK se è andato tutto bene, EOF se non ci sono record, il messaggio di errore in tutti gli altri casi</returns>
    ''' <remarks></remarks>
    '''
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        ' Always logs. tipo_canc defaults to "AUT".
        Return Delete(DB, tipo_canc, True)
    End Function

    ''' <summary>
    ''' cancella il record dal db e scrive lo statement nel file di log
    ''' </summary>
    ''' <param name="DB">oggetto per la connessione al db</param>
    ''' <param name="tipo_canc">aggiunge nella tabella delle cancellazioni il campo trattato come tipo_canc</param>
    ''' <returns>OK se è andato tutto bene, EOF se non ci sono record, il messaggio di errore in tutti gli altri casi</returns>
    ''' <remarks></remarks>
    ''' 
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, _
                           Optional ByVal loggable As Boolean = True) As String
        ' These stamps become the inserimento_data and inserimento_medico of the seltaren_cancellazioni
        ' row.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "DELETE FROM seltaren_ricoveri_icd " & _
                                " WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        ' The log is written before rc is checked, so failed deletes are logged too.
        log_line.scrivi_log(aggiornamento_data, TableName, rowguid, strSQL, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        End If

        ' inserisco il record nella tabella delle cancellazioni
        strSQL = "INSERT seltaren_cancellazioni" & _
                 " (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" & _
                 " VALUES(" & ValidateData.SQLString(TableName, 0, True) & "," & ValidateData.SQLGuid(rowguid) & _
                 "," & ValidateData.SQLDateTime(aggiornamento_data) & "," & ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & ValidateData.SQLString(tipo_canc, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        Return rc
    End Function

    ''' <summary>
    ''' Removes every seltaren_ricoveri_icd row whose id equals the parent's rowguid. Rows are deleted
    ''' one at a time through Delete, so each one gets its own seltaren_cancellazioni entry. The loop
    ''' stops at the first failure, and rows already deleted stay deleted. Returns "OK" when there
    ''' is nothing to delete.
    ''' </summary>
    Public Shared Function DeleteByParent(ByRef DB As SQL, ByVal parent_record As Record_Ricoveri, _
                                            Optional ByVal tipo_canc As String = "AUT", _
                                            Optional ByVal loggable As Boolean = True) As String
        Dim strSql As String
        Dim rc As String


        LogApplicativo.Info(String.Format("Inzio cancellazione dei subrecord seltaren_ricoveri_icd legati al record seltaren_ricoveri con rowguid = {0}", _
                                           parent_record.rowguid.ToString))

        ' carico tutti i record da cancellare
        Dim dw As New myDataView
        strSql = String.Format("SELECT * FROM seltaren_ricoveri_icd WHERE ID = '{0}'", _
                               parent_record.rowguid.ToString)
        rc = DB.getView(dw, strSql, TableName)
        If rc <> "OK" Then
            Return "Impossibile caricare l'elenco dei subrecord della tabella seltaren_ricoveri_icd" & vbCrLf & rc
        End If

        ' se ci sono record da cancellare cancello ogni singolo record
        ' creo le istanze in modo da poter usare la gestione della sincronizzazione con gli hook
        If dw.Count > 0 Then
            For riga As Integer = 0 To dw.Count - 1
                Dim newrecord As New Record_Ricoveri_Icd
                ' Load_Record also decodes when on the network archive, so the instance holds
                ' plain text before Delete.
                rc = newrecord.Load_Record(dw, DB, riga)
                If rc <> "OK" Then
                    LogApplicativo.Error(String.Format("Errore durante la lettura del subrecord seltaren_ricoveri_icd con rowguid = {0}", _
                                                       dw.getGuidValue(riga, "rowguid").ToString) & vbCrLf & rc)
                    Return String.Format("Errore durante la lettura del subrecord seltaren_ricoveri_icd con rowguid = {0}", _
                                         dw.getGuidValue(riga, "rowguid").ToString) & vbCrLf & rc
                End If
                rc = newrecord.Delete(DB, tipo_canc, loggable)
                If rc <> "OK" Then
                    LogApplicativo.Error(String.Format("Errore durante la cancellazione del subrecord seltaren_ricoveri_icd con rowguid = {0}", _
                                                       dw.getGuidValue(riga, "rowguid").ToString) & vbCrLf & rc)
                    Return String.Format("Errore durante la cancellazione del subrecord seltaren_ricoveri_icd con rowguid = {0}", _
                                         dw.getGuidValue(riga, "rowguid").ToString) & vbCrLf & rc
                End If
                LogApplicativo.Info(String.Format("Cancellato il subrecord seltaren_ricoveri_icd con rowguid = {0}", _
                                                  dw.getGuidValue(riga, "rowguid").ToString))
            Next
        Else
            LogApplicativo.Info("Non esistono subrecord seltaren_ricoveri_icd da cancellare")
        End If
        LogApplicativo.Info("Fine cancellazione dei subrecord seltaren_ricoveri_icd")
        Return "OK"
    End Function

    ''' <summary>
    ''' carica il record cercando per rowguid
    ''' </summary>
    ''' <param name="_rowguid">guid da cercare</param>
    ''' <param name="DB">oggetto per la connessione al db</param>
    ''' <returns>OK se è andato tutto bene, EOF se non ci sono record, il messaggio di errore in tutti gli altri casi</returns>
    ''' <remarks></remarks>
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String

        strSQL = "SELECT * FROM seltaren_ricoveri_icd WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Values used by ReadByIcd and ReadByDescrizione to pick the tipo filter.
    ''' </summary>
    Public Enum tipo_icd
        ammissione = 0
        dimissione = 1
    End Enum

    ''' <summary>
    ''' carica il record cercando per icd ammissione
    ''' </summary>
    ''' <param name="_codice">guid ricovero seltaren_ricoveri</param>
    ''' <param name="_id">guid prima_visita seltaren_ricoveri</param>
    ''' <param name="icd">codice icd9</param>
    ''' <returns>OK se è andato tutto bene, EOF se non ci sono record, il messaggio di errore in tutti gli altri casi</returns>
    ''' <remarks></remarks>
    Public Function ReadByIcd(ByVal _codice As Guid, _
                                       ByVal _id As Guid, _
                                       ByVal icd As String, _
                                       ByVal tipo As tipo_icd, _
                                       ByRef DB As SQL) As String
        Dim strSQL As String

        ' Single quotes in icd are doubled so the value stays inside its SQL literal.
        strSQL = "SELECT * FROM seltaren_ricoveri_icd WHERE codice = '{" & _codice.ToString & "}' AND id = '{" & _id.ToString & "}' AND codice_icd = '" & Replace(icd, "'", "''") & "' "
        ' ammissione matches only tipo 'A'. dimissione also accepts an empty or NULL tipo.
        If tipo = tipo_icd.ammissione Then
            strSQL += "AND tipo = 'A'"
        Else
            strSQL += "AND (tipo = 'D' or tipo = '' or tipo is NULL)"
        End If
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' carica il record cercando per icd ammissione
    ''' </summary>
    ''' <param name="_codice">guid ricovero seltaren_ricoveri</param>
    ''' <param name="_id">guid prima_visita seltaren_ricoveri</param>
    ''' <param name="descrizione">descrizione icd</param>
    ''' <returns>OK se è andato tutto bene, EOF se non ci sono record, il messaggio di errore in tutti gli altri casi</returns>
    ''' <remarks></remarks>
    Public Function ReadByDescrizione(ByVal _codice As Guid, _
                                       ByVal _id As Guid, _
                                       ByVal descrizione As String, _
                                       ByVal tipo As tipo_icd, _
                                       ByRef DB As SQL) As String
        Dim strSQL As String

        ' Single quotes in descrizione are doubled. The comparison is against the stored column,
        ' which on the network archive holds encoded text.
        strSQL = "SELECT * FROM seltaren_ricoveri_icd WHERE codice = '{" & _codice.ToString & "}' AND id = '{" & _id.ToString & "}' AND descrizione = '" & Replace(descrizione, "'", "''") & "' "
        If tipo = tipo_icd.ammissione Then
            strSQL += "AND tipo = 'A'"
        Else
            strSQL += "AND (tipo = 'D' or tipo = '' or tipo is NULL)"
        End If
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' carica il record usando la stringa passata come query
    ''' </summary>
    ''' <param name="strSQL">stringa sql</param>
    ''' <param name="DB">oggetto per la connessione al db</param>
    ''' <returns>OK se è andato tutto bene, EOF se non ci sono record, il messaggio di errore in tutti gli altri casi</returns>
    ''' <remarks></remarks>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView

        Dw = Nothing
        rc = DB.getView(Dw, strSQL, TableName)
        If rc <> "OK" Then
            Return rc
        End If

        ' Only the first row is loaded when several match. An empty result gives "NF", not "EOF".
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB, 0)
        Else
            'Nessun dato nella ricerca
            rc = "NF"

        End If
        Return rc
    End Function

    ''' <summary>
    ''' carica il record dalla riga indicata della DataView passata
    ''' </summary>
    ''' <param name="Dw">DataView di riferimento</param>
    ''' <returns>OK se è andato tutto bene, EOF se non ci sono record, il messaggio di errore in tutti gli altri casi</returns>
    ''' <remarks></remarks>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        'ATTENZIONE NON SI EFFETTUANO LE EREDITARIETà SU TABELLE CON SOVRAPPOSIZIONE
        If Dw.Count > 0 Then
            'Campi della tabella Dw("nome_campo").value
            rowguid = Dw(riga)("rowguid")

            ' A NULL codice or id leaves the field at its previous value. On a reused instance,
            ' that means a value left over from the last record.
            If Not IsDBNull(Dw(riga)("codice")) Then
                codice = Dw(riga)("codice")
            End If

            If Not IsDBNull(Dw(riga)("id")) Then
                id = Dw(riga)("id")
            End If

            codice_icd = Dw.getStringValue(riga, "codice_icd", True)

            descrizione = Dw.getStringValue(riga, "descrizione", True)

            tipo = Dw.getStringValue(riga, "tipo", True)

            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")

            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")

            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)

            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)

            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

            ' Network archive rows are stored encoded, so they are decoded after loading.
            If DB.Archivio_Rete <> "" Then
                decode()
            End If
            rc = "OK"

        Else
            rc = "NF"
        End If
        Return rc
    End Function
    
#Region "Interface"
    Public Function clone() As Object Implements IClinicalRecord.clone, INetRecord.clone
        ' MemberwiseClone is a shallow copy, so the clone shares the same mySec instance as the
        ' original.
        Return Me.MemberwiseClone
    End Function
#End Region


    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        ' The interface overload always logs.
        Return InsertNet(DB, True)
    End Function

    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        ' The interface overload always executes and logs, never returning a script.
        Return UpdateNet(DB, False, True)
    End Function
End Class
