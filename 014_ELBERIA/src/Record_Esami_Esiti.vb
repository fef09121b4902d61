' Maps one exam-result row of seltaren_esami_esiti to a serializable object and moves it to and
' from the database as SQL text built with the ValidateData helpers. Insert and InsertNet first
' write a bare row holding only rowguid and the insertion stamps, then fill every column through
' Update or UpdateNet, so creating and editing share one UPDATE statement. On a networked archive
' (DB.Archivio_Rete not empty) six text fields go through code() before writing and decode()
' afterwards, so the object stays readable while the stored row holds the coded form. Results over
' 2000 characters live in seltaren_testi under the same rowguid, and Load_Record brings them back.
' Delete clears linked attachments and that seltaren_testi row before removing the row and
' recording the deletion.
Imports System.Web.Services
Imports System.Xml.Serialization
''' <summary>
''' One row of seltaren_esami_esiti. After each operation rc holds "OK", "NF" or the error text.
''' </summary>
Public Class Record_Esami_Esiti
    Inherits SerializableData

    Implements INetRecord

    ''' <summary>
    ''' Primary key used in every WHERE clause and in the seltaren_testi link; New generates a fresh
    ''' value.
    ''' </summary>
    Public Property rowguid() As Guid Implements INetRecord.rowguid
    ''' <summary>
    ''' Grouping key: cancellaEsitiPerRicetta deletes every row whose id matches, and
    ''' ReadByIdProgressivo pairs it with progressivo. New sets it equal to rowguid, so a fresh row
    ''' starts as its own group.
    ''' </summary>
    Public Property id() As Guid
    ''' <summary>
    ''' Compared with guid_paziente in cancellaEsitiPerDataRange and copied into the seltaren_testi
    ''' row; Guid.Empty until set.
    ''' </summary>
    Public Property codice() As Guid
    Public Property progressivo() As Integer
    Public Property data() As DateTime
    Public Property pezzi() As Integer
    ''' <summary>
    ''' cancellaEsitiPerDataRange splits rows into tipo = 'LA' and every other value.
    ''' </summary>
    Public Property tipo() As String
    Public Property codice_dm96() As String
    Public Property codice_reg() As String
    Public Property nome() As String
    Public Property branca() As String
    Public Property nota_esame() As String
    Public Property esito() As String
    ''' <summary>
    ''' Holds either plain text or XML starting with "&lt;t&gt;", which Load_Record parses into
    ''' myEsito; past 2000 characters the full text moves to seltaren_testi.
    ''' </summary>
    Public Property nota_esito() As String
    Public Property codice_icd() As String
    Public Property inserimento_data() As DateTime Implements INetRecord.inserimento_data
    Public Property inserimento_medico() As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data() As DateTime Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico() As String Implements INetRecord.aggiornamento_medico
    Public Property codice_prescrizione_sole() As String
    ''' <summary>
    ''' Several rows can share this value; refertoCondivisoCon and Delete rely on that to decide
    ''' whether attachments may be removed.
    ''' </summary>
    Public Property codice_referto_sole() As String
    ''' <summary>
    ''' "S" makes Delete remove the attachments of codice_referto_sole; New sets "N".
    ''' </summary>
    Public Property pdf_sole() As String
    Public Property stato() As String
    Public Property analiti() As List(Of analita)
    ''' <summary>
    ''' Written only by UpdateNet on a networked archive, where it is set to the current time; New
    ''' gives it a placeholder.
    ''' </summary>
    Public Property ultima_sincronizzazione() As Date Implements INetRecord.ultima_sincronizzazione
    ''' <summary>
    ''' Written only by UpdateNet; the other write paths leave the column as it is.
    ''' </summary>
    Public Property PaS() As String
    ''' <summary>
    ''' Used as the table name in the log calls and in the seltaren_cancellazioni row.
    ''' </summary>
    Public Const TableName = "seltaren_esami_esiti"
    ' La variabile "mia" sarà myTableName
    Private ReadOnly Property myTableName() As String = TableName Implements INetRecord.TableName
    ''' <summary>
    ''' XmlIgnore keeps the status out of serialized copies, so a deserialized record does not carry
    ''' a stale result.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public Property rc() As String Implements INetRecord.rc
    Private _refertoCondivisoCon As List(Of Guid)
    ''' <summary>
    ''' Lazily built list of the other rows sharing codice_referto_sole. It is filled once per
    ''' object: later changes to codice_referto_sole are not seen, and an empty code gives an empty
    ''' list without querying.
    ''' </summary>
    Public ReadOnly Property refertoCondivisoCon(ByVal currentDB As SQL) As List(Of Guid)
        Get
            If _refertoCondivisoCon Is Nothing Then
                _refertoCondivisoCon = New List(Of Guid)
                If codice_referto_sole <> "" Then
                    ' The own row is excluded, so a count of zero means no other row shares the
                    ' report; quotes in the code are doubled for the SQL literal.
                    Dim strSQL As String = "SELECT rowguid FROM seltaren_esami_esiti WHERE codice_referto_sole = '" + Replace(codice_referto_sole, "'", "''") + "' AND rowguid <> '" + Me.rowguid.ToString + "'"
                    Dim conDT As New DataTable
                    ' If the query does not return "OK", the empty list stays cached and is
                    ' returned on later calls too.
                    If currentDB.GetDataTable(conDT, strSQL) = "OK" Then
                        For Each con As DataRow In conDT.Rows
                            Me._refertoCondivisoCon.Add(con("rowguid"))
                        Next
                    End If
                End If
            End If
            Return _refertoCondivisoCon
        End Get
    End Property

    ''' <summary>
    ''' Rebuilt by each Load_Record; not serialized.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> Public myEsito As esito ' Contiene nota_esito

    Private mySec As New Security
    ''' <summary>
    ''' Codes six text fields in place; tipo, branca, esito, stato and the other strings are written
    ''' as they are. Each call must be matched by one decode() or the object keeps the coded form.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        codice_dm96 = mySec.code(codice_dm96, False)
        codice_reg = mySec.code(codice_reg, False)
        nome = mySec.code(nome, False)
        nota_esame = mySec.code(nota_esame, False)
        nota_esito = mySec.code(nota_esito, False)
        codice_icd = mySec.code(codice_icd, False)
    End Sub
    Public Sub decode() Implements INetRecord.decode
        codice_dm96 = mySec.decode(codice_dm96, False)
        codice_reg = mySec.decode(codice_reg, False)
        nome = mySec.decode(nome, False)
        nota_esame = mySec.decode(nota_esame, False)
        nota_esito = mySec.decode(nota_esito, False)
        codice_icd = mySec.decode(codice_icd, False)
    End Sub
    Public Sub New()
        rowguid = System.Guid.NewGuid
        codice = System.Guid.Empty
        ' A new record's id equals its rowguid until the caller assigns a group.
        id = rowguid
        progressivo = 1
        data = Now
        pezzi = 1
        tipo = ""
        codice_dm96 = ""
        codice_reg = ""
        codice_icd = ""
        nome = ""
        branca = ""
        nota_esame = ""
        esito = ""
        nota_esito = ""
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        codice_prescrizione_sole = ""
        codice_referto_sole = ""
        pdf_sole = "N"
        stato = ""
        PaS = "N"
        ' "NF" until a read or write sets a real result.
        rc = "NF"
        ultima_sincronizzazione = "01/01/1800"
        ' Nothing means the shared-report list is queried on first access.
        _refertoCondivisoCon = Nothing
    End Sub
    ''' <summary>
    ''' Fills inserimento_medico from the current user when empty, writes the bare row, then lets
    ''' Update write all columns and stamp the update fields. If the bare INSERT fails it returns at
    ''' once, without logging.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim cmd As String = "INSERT seltaren_esami_esiti (rowguid,inserimento_data,inserimento_medico) VALUES('{" + rowguid.ToString + "}'," + _
                ValidateData.SQLDateTime(inserimento_data) + "," + _
                ValidateData.SQLString(inserimento_medico, , True) + _
                ")"

        rc = DB.ExecCommand(cmd)
        If rc <> "OK" Then Return rc
        ' Update overwrites aggiornamento_data and aggiornamento_medico with now and the current
        ' user.
        rc = Update(DB, loggable)
        ' The log gets the bare INSERT text together with the result of the following update.
        scrivi_log(inserimento_data, Me.TableName, rowguid, cmd, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Unlike Insert, it keeps inserimento_medico and the update stamps as the caller set them and
    ''' does not default the user.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim cmd As String = "INSERT seltaren_esami_esiti (rowguid,inserimento_data,inserimento_medico) VALUES('{" + rowguid.ToString + "}'," + _
            ValidateData.SQLDateTime(inserimento_data) + "," + _
            ValidateData.SQLString(inserimento_medico, , True) + _
            ")"
        rc = DB.ExecCommand(cmd)
        If rc <> "OK" Then Return rc
        ' return_script False, so UpdateNet runs the statement instead of returning it.
        rc = UpdateNet(DB, False, loggable)
        scrivi_log(inserimento_data, Me.TableName, rowguid, cmd, rc, loggable, GB.log_inserts, GB.log_inserts_file, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Builds a script and does not execute it. A long text adds the seltaren_testi insert ahead of the
    ''' main statement. No encoding is applied, and PaS and ultima_sincronizzazione are not written.
    ''' </summary>
    Public Function InsertNetImport() As String
        ' Stays empty when the text is short, so only the main INSERT is returned.
        Dim cmd As String = ""
        ' Texts over 2000 characters go into seltaren_testi, keyed by id = rowguid, and the row keeps
        ' only a marker. For example, a 2500-character text starting with "<t>A" is stored as
        ' "[ANALITI-LUNGO]".
        If Len(nota_esito) > 2000 Then
            Dim oTes As New Record_Testi
            oTes.id = rowguid
            oTes.codice = codice
            oTes.testo = nota_esito
            oTes.inserimento_data = inserimento_data
            oTes.aggiornamento_data = aggiornamento_data
            oTes.inserimento_medico = inserimento_medico
            oTes.aggiornamento_medico = aggiornamento_medico
            ' The Record_Testi script is placed ahead of the main INSERT in the returned text.
            cmd = oTes.InsertNetImport(True)
            ' The object's own nota_esito is overwritten, so after this call it holds the marker
            ' rather than the full text.
            If Mid(nota_esito, 1, 4) = "<t>A" Then nota_esito = "[ANALITI-LUNGO]" Else nota_esito = "[ESITO-LUNGO]"
        End If
        ' Ends with ";" and a line break so scripts from many records can be joined into one
        ' batch.
        cmd &= "INSERT seltaren_esami_esiti (rowguid,codice,id,progressivo,data,pezzi,tipo,codice_dm96,codice_reg,codice_icd,nome,branca,nota_esame,esito,codice_prescrizione_sole,codice_referto_sole,pdf_sole,nota_esito,stato,inserimento_data,inserimento_medico,aggiornamento_data,aggiornamento_medico) VALUES('{" + rowguid.ToString + "}'," + _
            ValidateData.SQLGuid(codice) + "," + _
            ValidateData.SQLGuid(id) + "," + _
            ValidateData.SQLInteger(progressivo) + "," + _
            ValidateData.SQLDateTime(data) + "," + _
            ValidateData.SQLInteger(pezzi) + "," + _
            ValidateData.SQLString(tipo, , True) + "," + _
            ValidateData.SQLString(codice_dm96, , True) + "," + _
            ValidateData.SQLString(codice_reg, , True) + "," + _
            ValidateData.SQLString(codice_icd, , True) + "," + _
            ValidateData.SQLString(nome, , True) + "," + _
            ValidateData.SQLString(branca, , True) + "," + _
            ValidateData.SQLString(nota_esame, , True) + "," + _
            ValidateData.SQLString(esito, , True) + "," + _
            ValidateData.SQLString(codice_prescrizione_sole, , True) + "," + _
            ValidateData.SQLString(codice_referto_sole, , True) + "," + _
            ValidateData.SQLString(pdf_sole, , True) + "," + _
            ValidateData.SQLString(nota_esito, , True) + "," + _
            ValidateData.SQLString(stato, , True) + "," + _
            ValidateData.SQLDateTime(inserimento_data) + "," + _
            ValidateData.SQLString(inserimento_medico, , True) + "," + _
            ValidateData.SQLDateTime(aggiornamento_data) + "," + _
            ValidateData.SQLString(aggiornamento_medico, , True) + _
            ");" & vbCrLf
        Return cmd
    End Function
    ''' <summary>
    ''' Stamps the update fields with now and the current user, then delegates to UpdateNet in
    ''' execute mode.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function
    ''' <summary>
    ''' This variant does not move long texts to seltaren_testi, does not write PaS or token_postazione,
    ''' and does not log.
    ''' </summary>
    Public Function UpdateNet_Save(ByRef DB As SQL) As String
        ' Coding happens before the statement is built, so the coded values go into the SQL.
        If DB.Archivio_Rete <> "" Then code()
        Dim cmd As String = "UPDATE seltaren_esami_esiti set " + _
                "codice = " + ValidateData.SQLGuid(codice) + "," + _
                "id = " + ValidateData.SQLGuid(id) + "," + _
                "progressivo = " + ValidateData.SQLInteger(progressivo) + "," + _
                "data = " + ValidateData.SQLDateTime(data) + "," + _
                "pezzi = " + ValidateData.SQLInteger(pezzi) + "," + _
                "tipo = " + ValidateData.SQLString(tipo, , True) + "," + _
                "codice_dm96 = " + ValidateData.SQLString(codice_dm96, , True) + "," + _
                "codice_reg = " + ValidateData.SQLString(codice_reg, , True) + "," + _
                "codice_icd = " + ValidateData.SQLString(codice_icd, , True) + "," + _
                "nome = " + ValidateData.SQLString(nome, , True) + "," + _
                "branca = " + ValidateData.SQLString(branca, , True) + "," + _
                "nota_esame = " + ValidateData.SQLString(nota_esame, , True) + "," + _
                "esito = " + ValidateData.SQLString(esito, , True) + "," + _
                "codice_prescrizione_sole = " + ValidateData.SQLString(codice_prescrizione_sole, , True) + "," + _
                "codice_referto_sole = " + ValidateData.SQLString(codice_referto_sole, , True) + "," + _
                "pdf_sole = " + ValidateData.SQLString(pdf_sole, , True) + "," + _
                "nota_esito = " + ValidateData.SQLString(nota_esito, , True) + "," + _
                "stato = " + ValidateData.SQLString(stato, , True) + "," + _
                "inserimento_data = " + ValidateData.SQLDateTime(inserimento_data) + "," + _
                "inserimento_medico = " + ValidateData.SQLString(inserimento_medico, , True) + "," + _
                "aggiornamento_data = " + ValidateData.SQLDateTime(aggiornamento_data) + "," + _
                "aggiornamento_medico = " + ValidateData.SQLString(aggiornamento_medico, , True) + _
                " WHERE rowguid = '{" + rowguid.ToString + "}' "
        rc = DB.ExecCommand(cmd)
        ' Decodes whatever ExecCommand returned, so the object is readable again even after a
        ' failed write.
        If DB.Archivio_Rete <> "" Then decode()
        Return rc
    End Function
    ''' <summary>
    ''' With return_script the statement is returned without running it. A long text is still
    ''' written to seltaren_testi in that mode, and on a networked archive the fields are decoded
    ''' before the statement is returned.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        ' Stays empty on a local archive, so ultima_sincronizzazione is only set on a networked
        ' one.
        Dim oldu As String = ""
        ' ReadById decides between updating and inserting the seltaren_testi row for this rowguid.
        If Len(nota_esito) > 2000 Then
            Dim oTes As New Record_Testi
            ' rc is reused: "OK" means a seltaren_testi row already exists for this rowguid.
            rc = oTes.ReadById(rowguid, DB)
            oTes.id = rowguid
            oTes.codice = codice
            oTes.testo = nota_esito
            oTes.inserimento_data = inserimento_data
            oTes.aggiornamento_data = aggiornamento_data
            oTes.inserimento_medico = inserimento_medico
            oTes.aggiornamento_medico = aggiornamento_medico
            If rc = "OK" Then
                rc = oTes.Update(DB, True)
            Else
                rc = oTes.Insert(DB, True)
            End If
            ' When the seltaren_testi write fails, the main row is not touched and nota_esito
            ' still holds the full text.
            If rc <> "OK" Then Return rc
            ' The marker is set before code() so it is coded like the other fields; the object
            ' keeps it afterwards.
            If Mid(nota_esito, 1, 4) = "<t>A" Then nota_esito = "[ANALITI-LUNGO]" Else nota_esito = "[ESITO-LUNGO]"
        End If

        If DB.Archivio_Rete <> "" Then
            code()
            oldu = ",ultima_sincronizzazione = " + ValidateData.SQLDateTime(Now)
        End If
        ' Writes every column and always clears token_postazione.
        Dim cmd As String = "UPDATE seltaren_esami_esiti set " + _
            "codice = " + ValidateData.SQLGuid(codice) + "," + _
            "id = " + ValidateData.SQLGuid(id) + "," + _
            "progressivo = " + ValidateData.SQLInteger(progressivo) + "," + _
            "data = " + ValidateData.SQLDateTime(data) + "," + _
            "pezzi = " + ValidateData.SQLInteger(pezzi) + "," + _
            "tipo = " + ValidateData.SQLString(tipo, , True) + "," + _
            "codice_dm96 = " + ValidateData.SQLString(codice_dm96, , True) + "," + _
            "codice_reg = " + ValidateData.SQLString(codice_reg, , True) + "," + _
            "codice_icd = " + ValidateData.SQLString(codice_icd, , True) + "," + _
            "nome = " + ValidateData.SQLString(nome, , True) + "," + _
            "branca = " + ValidateData.SQLString(branca, , True) + "," + _
            "nota_esame = " + ValidateData.SQLString(nota_esame, , True) + "," + _
            "esito = " + ValidateData.SQLString(esito, , True) + "," + _
            "codice_prescrizione_sole = " + ValidateData.SQLString(codice_prescrizione_sole, , True) + "," + _
            "codice_referto_sole = " + ValidateData.SQLString(codice_referto_sole, , True) + "," + _
            "pdf_sole = " + ValidateData.SQLString(pdf_sole, , True) + "," + _
            "nota_esito = " + ValidateData.SQLString(nota_esito, , True) + "," + _
            "stato = " + ValidateData.SQLString(stato, , True) + "," + _
            "inserimento_data = " + ValidateData.SQLDateTime(inserimento_data) + "," + _
            "inserimento_medico = " + ValidateData.SQLString(inserimento_medico, , True) + "," + _
            "aggiornamento_data = " + ValidateData.SQLDateTime(aggiornamento_data) + "," + _
            "aggiornamento_medico = " + ValidateData.SQLString(aggiornamento_medico, , True) + "," + _
            "PaS = " + ValidateData.SQLString(PaS, , True) + "," + _
            "token_postazione = ''" + _
            oldu + _
            " WHERE rowguid = '{" + rowguid.ToString + "}' "
        ' In script mode nothing runs and nothing is logged; rc keeps the result of the
        ' seltaren_testi step, if there was one.
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            Return cmd + ";"
        End If
        rc = DB.ExecCommand(cmd)
        If DB.Archivio_Rete <> "" Then decode()
        ' The log is stamped with aggiornamento_data and records the statement whatever rc is.
        scrivi_log(aggiornamento_data, Me.TableName, rowguid, cmd, rc, loggable, GB.log_updates, GB.log_updates_file, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Builds the same UPDATE without coding, long-text handling, PaS, token_postazione or
    ''' ultima_sincronizzazione, ending with ";" and a line break to join the InsertNetImport
    ''' output.
    ''' </summary>
    Public Function UpdateNetImport() As String
        Dim cmd As String = "UPDATE seltaren_esami_esiti set " + _
            "codice = " + ValidateData.SQLGuid(codice) + "," + _
            "id = " + ValidateData.SQLGuid(id) + "," + _
            "progressivo = " + ValidateData.SQLInteger(progressivo) + "," + _
            "data = " + ValidateData.SQLDateTime(data) + "," + _
            "pezzi = " + ValidateData.SQLInteger(pezzi) + "," + _
            "tipo = " + ValidateData.SQLString(tipo, , True) + "," + _
            "codice_dm96 = " + ValidateData.SQLString(codice_dm96, , True) + "," + _
            "codice_reg = " + ValidateData.SQLString(codice_reg, , True) + "," + _
            "codice_icd = " + ValidateData.SQLString(codice_icd, , True) + "," + _
            "nome = " + ValidateData.SQLString(nome, , True) + "," + _
            "branca = " + ValidateData.SQLString(branca, , True) + "," + _
            "nota_esame = " + ValidateData.SQLString(nota_esame, , True) + "," + _
            "esito = " + ValidateData.SQLString(esito, , True) + "," + _
            "codice_prescrizione_sole = " + ValidateData.SQLString(codice_prescrizione_sole, , True) + "," + _
            "codice_referto_sole = " + ValidateData.SQLString(codice_referto_sole, , True) + "," + _
            "pdf_sole = " + ValidateData.SQLString(pdf_sole, , True) + "," + _
            "nota_esito = " + ValidateData.SQLString(nota_esito, , True) + "," + _
            "stato = " + ValidateData.SQLString(stato, , True) + "," + _
            "inserimento_data = " + ValidateData.SQLDateTime(inserimento_data) + "," + _
            "inserimento_medico = " + ValidateData.SQLString(inserimento_medico, , True) + "," + _
            "aggiornamento_data = " + ValidateData.SQLDateTime(aggiornamento_data) + "," + _
            "aggiornamento_medico = " + ValidateData.SQLString(aggiornamento_medico, , True) + _
            " WHERE rowguid = '{" + rowguid.ToString + "}';" & vbCrLf
        Return cmd
    End Function
    ''' <summary>
    ''' INetRecord entry point; tipo_canc defaults to "AUT" and logging is on.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function
    ''' <summary>
    ''' Order: attachments, then the seltaren_testi row, then the row itself, then the
    ''' seltaren_cancellazioni entry. Any failing step returns its message and skips the later ones.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        ' VB And evaluates both sides, so the shared-report query runs even when pdf_sole is not
        ' "S". Attachments are removed only if no other row uses the same codice_referto_sole.
        If pdf_sole = "S" And Me.refertoCondivisoCon(DB).Count = 0 Then
            Dim rc_txt As String = ""
            ' A result other than "OK" skips the attachments, and the deletion carries on.
            Dim recMen As List(Of Record_Allegati) = Record_Allegati.ReadByCodiceReferto(codice_referto_sole, DB, rc_txt)
            If rc_txt = "OK" Then
                For Each r As Record_Allegati In recMen
                    Try
                        Dim nome_file As String = r.path_name
                        If nome_file <> "" Then
                            ' The file is removed before its record, so a failing r.Delete leaves
                            ' a record whose file is already gone.
                            System.IO.File.Delete(nome_file)
                        End If
                        r.Delete(DB, "MAN")
                        ' The first failure stops the loop; this row and the remaining attachments
                        ' stay.
                        If r.rc <> "OK" Then
                            rc = "Non è stato possibile eliminare l'allegato " & r.oggetto + vbCrLf + r.rc
                            Return rc
                        End If
                    Catch ex As Exception
                        rc = "Non è stato possibile eliminare l'allegato " & r.oggetto + vbCrLf + ex.Message
                        Return rc
                    End Try

                Next
            End If
        End If
        Dim oldTes As New Record_Testi
        ' A missing seltaren_testi row gives rc other than "OK" and is not an error; an existing
        ' one is deleted with the same tipo_canc.
        oldTes.ReadById(rowguid, DB)
        If oldTes.rc = "OK" Then
            oldTes.Delete(DB, tipo_canc)
            If oldTes.rc <> "OK" Then Return "Non è stato possibile cancellare il record seltaren_testi correlato a questo esito" + vbCrLf + oldTes.rc
        End If

        ' These stamps are written to the log and to seltaren_cancellazioni, not to the deleted row.
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente

        Dim cmd As String = "DELETE FROM seltaren_esami_esiti " + " WHERE rowguid = '{" + rowguid.ToString + "}'"
        rc = DB.ExecCommand(cmd)
        ' Logged before the result is checked, so failed deletes are logged too.
        scrivi_log(aggiornamento_data, Me.TableName, rowguid, cmd, rc, loggable, GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then Return rc
        ' The row recorded in seltaren_cancellazioni is written only after the DELETE returned "OK". It
        ' stores the table name, the rowguid and tipo_canc.
        cmd = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" + _
                ValidateData.SQLString(Me.TableName, , True) + "," + _
                ValidateData.SQLGuid(rowguid) + "," + _
                ValidateData.SQLDateTime(aggiornamento_data) + "," + _
                ValidateData.SQLString(aggiornamento_medico, , True) + "," + _
                ValidateData.SQLString(tipo_canc, , True) + ")"
        rc = DB.ExecCommand(cmd)
        Return rc
    End Function
    Public Function ReadByGuid(ByVal _rowguid As Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL = "SELECT * FROM seltaren_esami_esiti WHERE rowguid = '{" + _rowguid.ToString + "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    Public Function ReadByIdProgressivo(ByVal ID As Guid, ByVal progressivo As Integer, ByRef DB As SQL) As String
        ' Read keeps only the first matching row.
        Dim strSQL = "SELECT * FROM seltaren_esami_esiti WHERE id = '" + ID.ToString + "' AND progressivo = " + CStr(progressivo)
        rc = Read(strSQL, DB)
        Return rc
    End Function
    Public Function ReadByCodiceRefertoProgressivo(ByVal cr As String, ByVal progressivo As Integer, ByRef DB As SQL) As String
        ' Several rows can share a report code; Read loads only the first.
        Dim strSQL = "SELECT * FROM seltaren_esami_esiti WHERE progressivo = " + progressivo.ToString + " AND codice_referto_sole = '" + Replace(cr, "'", "''") + "'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    Public Function ReadByCodiceReferto(ByVal cr As String, ByRef DB As SQL) As String
        Dim strSQL = "SELECT * FROM seltaren_esami_esiti WHERE codice_referto_sole = '" + Replace(cr, "'", "''") + "'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    Public Function ReadByCodicePrescrizione(ByVal cp As String, ByRef DB As SQL) As String
        Dim strSQL = "SELECT * FROM seltaren_esami_esiti WHERE codice_prescrizione_sole = '" + Replace(cp, "'", "''") + "'"
        rc = Read(strSQL, DB)
        Return rc
    End Function
    ''' <summary>
    ''' Shared by all ReadBy methods: returns the getView error text as is, "NF" for zero rows,
    ''' otherwise loads row 0.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, Me.TableName)
        If rc <> "OK" Then Return rc
        If Dw.Count > 0 Then
            rc = Load_Record(Dw, DB, 0)
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' Decode runs before the marker check because UpdateNet swaps in the marker before code(), so
    ''' on a networked archive the stored marker is encoded. If the seltaren_testi read fails, nota_esito
    ''' keeps the marker text.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        ' riga picks the row within Dw; "NF" comes only from an empty view.
        If Dw.Count > 0 Then
            rowguid = Dw(riga)("rowguid")
            ' NULL codice or id leaves the current values in place.
            If Not IsDBNull(Dw(riga)("codice")) Then codice = Dw(riga)("codice")
            If Not IsDBNull(Dw(riga)("id")) Then id = Dw(riga)("id")
            progressivo = Dw.getIntegerValue(riga, "progressivo")
            pezzi = Dw.getIntegerValue(riga, "pezzi")
            nome = Dw.getStringValue(riga, "nome", True)
            branca = Dw.getStringValue(riga, "branca", True)
            nota_esame = Dw.getStringValue(riga, "nota_esame", True)
            codice_dm96 = Dw.getStringValue(riga, "codice_dm96", True)
            esito = Dw.getStringValue(riga, "esito", True)
            nota_esito = Dw.getStringValue(riga, "nota_esito", True)
            data = Dw.getDateTimeValue(riga, "data")
            codice_reg = Dw.getStringValue(riga, "codice_reg", True)
            codice_icd = Dw.getStringValue(riga, "codice_icd", True)
            codice_prescrizione_sole = Dw.getStringValue(riga, "codice_prescrizione_sole", True)
            codice_referto_sole = Dw.getStringValue(riga, "codice_referto_sole", True)
            pdf_sole = Dw.getStringValue(riga, "pdf_sole", True)
            tipo = Dw.getStringValue(riga, "tipo", True)
            stato = Dw.getStringValue(riga, "stato", True)

            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")

            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ' Loaded here even though only UpdateNet writes it.
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            PaS = Dw.getStringValue(riga, "PaS", True)

            If DB.Archivio_Rete <> "" Then decode()

            If nota_esito = "[ANALITI-LUNGO]" Or nota_esito = "[ESITO-LUNGO]" Then
                Dim oTes As New Record_Testi
                ' On a failed read nota_esito keeps the marker; rc is reset to "OK" further down
                ' anyway.
                rc = oTes.ReadById(rowguid, DB)
                If rc = "OK" Then
                    nota_esito = oTes.testo
                End If
            End If
            myEsito = New esito
            ' Text without the "<t>" prefix goes straight to oEsito; prefixed text is parsed as
            ' XML.
            If Mid(nota_esito, 1, 3) <> "<t>" Then
                myEsito.oEsito = nota_esito
            Else
                Try
                    myEsito.setXml(nota_esito)
                Catch
                    ' On a parse error myEsito is left empty while nota_esito keeps the raw text.
                    myEsito = New esito
                End Try
            End If

            ' "OK" even when the seltaren_testi lookup failed.
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Deletes a patient's results dated within whole days. With dataFrom and dataTo both on one
    ''' day, the bounds are that day at 00:00:00.000 and 23:59:59.998; .998 stays inside the day,
    ''' because SQL Server datetime rounds .999 up to the next midnight.
    ''' </summary>
    Public Shared Function cancellaEsitiPerDataRange(ByVal dataFrom As Date, ByVal dataTo As Date, ByVal guid_paziente As Guid, ByVal tipo As String, ByRef oGB As Data_Global) As String
        Dim d1 As String = ValidateData.SQLString(dataFrom.ToString("yyyy-MM-dd") + "T00:00:00.000", , True)
        Dim d2 As String = ValidateData.SQLString(dataTo.ToString("yyyy-MM-dd") + "T23:59:59.998", , True)
        Dim strSQL = String.Format("SELECT rowguid FROM seltaren_esami_esiti WHERE codice = {0} AND data BETWEEN {1} AND {2}", ValidateData.SQLString(guid_paziente.ToString, , True), d1, d2)
        ' "LA" selects only tipo 'LA' rows; any other value, including empty, selects all rows
        ' whose tipo is not 'LA'.
        If tipo = "LA" Then
            strSQL &= " AND tipo = 'LA'"
        Else
            strSQL &= " AND tipo <> 'LA'"
        End If
        Dim dt As New DataTable
        Dim rc As String = oGB.MyDB.GetDataTable(dt, strSQL)
        If rc <> "OK" Then Return rc
        ' Each row is loaded and passed through Delete so attachments and seltaren_testi rows are
        ' cleared too. Rows that fail to load are skipped, and the first failed delete stops the
        ' loop with earlier deletions kept.
        For Each r As DataRow In dt.Rows
            Dim oE As New Record_Esami_Esiti
            oE.ReadByGuid(r("rowguid"), oGB.MyDB)
            If oE.rc = "OK" Then
                oE.Delete(oGB.MyDB)
                If oE.rc <> "OK" Then Return oE.rc
            End If
        Next
        Return "OK"
    End Function

    ''' <summary>
    ''' Same flow as cancellaEsitiPerDataRange, selecting every row whose id equals guid_ricetta.
    ''' </summary>
    Public Shared Function cancellaEsitiPerRicetta(ByVal guid_ricetta As Guid, ByRef oGB As Data_Global) As String
        Dim strSQL = String.Format("SELECT rowguid FROM seltaren_esami_esiti WHERE id = {0}", ValidateData.SQLString(guid_ricetta.ToString, , True))
        Dim dt As New DataTable
        Dim rc As String = oGB.MyDB.GetDataTable(dt, strSQL)
        If rc <> "OK" Then Return rc
        For Each r As DataRow In dt.Rows
            Dim oE As New Record_Esami_Esiti
            oE.ReadByGuid(r("rowguid"), oGB.MyDB)
            If oE.rc = "OK" Then
                oE.Delete(oGB.MyDB)
                If oE.rc <> "OK" Then Return oE.rc
            End If
        Next
        Return "OK"
    End Function

    ''' <summary>
    ''' MemberwiseClone is shallow: analiti, myEsito, mySec and the cached shared-report list are
    ''' the same objects in both copies.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Dim thisObjRef As Object = MemberwiseClone()
        Return thisObjRef
    End Function


    ''' <summary>
    ''' INetRecord overload; logging is on.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    ''' <summary>
    ''' INetRecord overload; runs the statement with logging on.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function
End Class
