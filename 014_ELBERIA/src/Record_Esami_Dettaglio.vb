' Maps one exam detail row to and from the seltaren_esami_dettaglio table through hand-built SQL
' run by the SQL helper. Insert and InsertNet first write a stub row holding only the key and
' creation fields, then rely on Update or UpdateNet to write every other column. The Import
' methods only return script text and never execute it. When DB.Archivio_Rete is set, code()
' encodes four text fields just before the UPDATE text is built, and decode() restores them
' afterwards; Load_Record decodes after reading, so outside these calls the object holds plain
' text. The rc property carries the result code of the last operation.
Option Strict Off
Imports System.Xml.Serialization
Imports ELBERIA.Global

''' <summary>
''' One detail line of a diagnostic test on a prescription. It is stored in seltaren_esami_dettaglio and
''' identified by rowguid. id holds the prescription's rowguid and codice the patient's, which is
''' how the two shared lookups below filter.
''' </summary>
Public Class Record_Esami_Dettaglio
    Inherits SerializableData
    Implements INetRecord

    ''' <summary>
    ''' Primary key used in every WHERE clause; the constructor gives each new object a fresh value,
    ''' and Load_Record overwrites it with the stored one.
    ''' </summary>
    Public Property rowguid As System.Guid Implements INetRecord.rowguid
    Public Property id As System.Guid
    Public Property progressivo As Integer
    Public Property codice As System.Guid
    Public Property pezzi As Integer
    Public Property codice_dm96 As String
    Public Property codice_reg As String
    Public Property codice_banca_dati As String
    Public Property nome As String
    Public Property branca As String
    Public Property tipo As String
    Public Property prezzo As Double
    Public Property nota_esame As String
    Public Property inserimento_data As Date Implements INetRecord.inserimento_data
    Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
    Public Property aggiornamento_data As Date Implements INetRecord.aggiornamento_data
    Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
    Public Property numero_prestazioni As String
    Public Property cicli As String
    ''' <summary>
    ''' Read from the table but never written from this property; UpdateNet stamps the column with
    ''' the current time instead, and only when Archivio_Rete is set.
    ''' </summary>
    Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
    Public Property PaS As String
    ''' <summary>
    ''' decreto_appropriatezza and criteri_erogabilita are persisted as serialized strings in
    ''' same-named columns, and meta_dati as its XML text; UpdateNet writes them and Load_Record
    ''' rebuilds them.
    ''' </summary>
    Public Property decreto_appropriatezza As nuovaPrescrizione.Appropriatezza
    Public Property criteri_erogabilita As nuovaPrescrizione.criteri_erogabilita
    Public Property meta_dati As MetaDatiPrescrizione
    Public Property tipo_accesso As DFDenums.enTipoAccesso
    Public Property da_eseguire_entro As Integer

    Public Const tableName As String = "seltaren_esami_dettaglio"
    ''' <summary>
    ''' Backs INetRecord.TableName through the private copy _myTableName, which is initialized from
    ''' the constant and not reassigned in this class.
    ''' </summary>
    Private ReadOnly Property myTableName() As String Implements INetRecord.TableName
        Get
            Return _myTableName
        End Get
    End Property
    ''' <summary>
    ''' rc holds the result code of the last operation: "OK" on success, "NF" when nothing was found
    ''' (also the constructor's value), otherwise the text returned by DB.ExecCommand or DB.getView.
    ''' XmlIgnore keeps it out of XML serialization.
    ''' </summary>
    <XmlIgnore()> _
    Public Property rc() As String Implements INetRecord.rc


    Private _myTableName As String = tableName

    ''' <summary>
    ''' Encodes the four fields in place through mySec. UpdateNet calls it only when
    ''' DB.Archivio_Rete is non-empty and always follows it with decode, so calling it elsewhere
    ''' without a matching decode leaves the object holding encoded text.
    ''' </summary>
    Public Sub code() Implements INetRecord.code
        ' tipo is not encoded, and decode does not touch it.
        codice_dm96 = mySec.code(codice_dm96, False)
        codice_reg = mySec.code(codice_reg, False)
        nome = mySec.code(nome, False)
        nota_esame = mySec.code(nota_esame, False)
    End Sub
    ''' <summary>
    ''' Reverses code on the same four fields; Load_Record calls it whenever Archivio_Rete is set,
    ''' expecting the stored values to have been written encoded.
    ''' </summary>
    Public Sub decode() Implements INetRecord.decode
        codice_dm96 = mySec.decode(codice_dm96, False)
        codice_reg = mySec.decode(codice_reg, False)
        nome = mySec.decode(nome, False)
        nota_esame = mySec.decode(nota_esame, False)
    End Sub
    ''' <summary>
    ''' One Security instance per record, used by code and decode; clone shares it with the copy.
    ''' </summary>
    Private mySec As New Security

    ''' <summary>
    ''' Gives every field a non-null default so the SQL builders can format each value without null
    ''' checks; the nested objects are created fresh so UpdateNet can read nota_decreto, codice and
    ''' XML on them.
    ''' </summary>
    Public Sub New()
        rowguid = System.Guid.NewGuid
        id = System.Guid.Empty
        progressivo = 0
        codice = System.Guid.Empty
        pezzi = 1
        tipo = ""
        codice_dm96 = ""
        codice_reg = ""
        codice_banca_dati = ""
        nome = ""
        branca = ""
        prezzo = 0
        nota_esame = ""
        PaS = "N"
        inserimento_medico = ""
        aggiornamento_medico = ""
        inserimento_data = Now
        aggiornamento_data = Now
        numero_prestazioni = ""
        cicli = ""
        ' Converted from the string under Option Strict Off; day and month are both 01, so the
        ' result is the first of January 1800 whichever order the culture reads them in.
        ultima_sincronizzazione = "01/01/1800"
        meta_dati = New MetaDatiPrescrizione
        decreto_appropriatezza = New nuovaPrescrizione.Appropriatezza
        criteri_erogabilita = New nuovaPrescrizione.criteri_erogabilita
        ' Stays NF until a read or write sets a real result code.
        rc = "NF"
        tipo_accesso = DFDenums.enTipoAccesso.Non_Specificato
    End Sub

    ''' <summary>
    ''' Two-step insert: a minimal INSERT creates the row with only key and creation columns, then
    ''' Update stamps the modifier and writes all remaining columns. If the first statement fails,
    ''' its code is returned and nothing is logged; otherwise the log entry records the INSERT text
    ''' with Update's code, so a failed update is logged against the insert.
    ''' </summary>
    Public Function Insert(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        ' Fills the creator only when empty, so a creator already set on the object is kept.
        If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "INSERT " & tableName & " (rowguid,inserimento_data,inserimento_medico) VALUES(" & _
                                "'{" & rowguid.ToString & "}'," & _
                                ValidateData.SQLDateTime(inserimento_data) & "," & _
                                ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = Update(DB, loggable)
            log_line.scrivi_log(inserimento_data, tableName, rowguid, strSQL, rc, loggable,
                       GB.log_inserts, GB.log_inserts_file, DB)
            Return (rc)
        End If
    End Function
    ''' <summary>
    ''' Same two-step insert as Insert, but it does not fill inserimento_medico and goes straight to
    ''' UpdateNet, so the creator and modifier fields are written exactly as the object holds them;
    ''' an empty creator is not replaced.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        Dim strSQL As String = "INSERT " & tableName & " (rowguid,inserimento_data,inserimento_medico) VALUES(" & _
                                "'{" & rowguid.ToString & "}'," & _
                                ValidateData.SQLDateTime(inserimento_data) & "," & _
                                ValidateData.SQLString(inserimento_medico, 0, True) & ")"
        rc = DB.ExecCommand(strSQL)
        If rc <> "OK" Then
            Return rc
        Else
            rc = UpdateNet(DB, False, loggable)
            log_line.scrivi_log(inserimento_data, tableName, rowguid, strSQL, rc, loggable,
                       GB.log_inserts, GB.log_inserts_file, DB)
            Return (rc)
        End If
    End Function

    ''' <summary>
    ''' Builds, without executing, one complete INSERT statement ending in a semicolon and CRLF, so
    ''' several can be joined into one batch. Fields are written as held, with no encoding. The
    ''' column list leaves out codice_banca_dati, PaS, the serialized objects, tipo_accesso and
    ''' da_eseguire_entro.
    ''' </summary>
    Public Function InsertNetImport() As String
        Dim strSQL As String = ""
        strSQL = "INSERT " & tableName & " (rowguid,codice,id,pezzi,progressivo,tipo,codice_dm96,codice_reg,nome,branca, cicli, prezzo, nota_esame,numero_prestazioni,inserimento_data,inserimento_medico,aggiornamento_data,aggiornamento_medico) VALUES(" & _
                 "'{" & rowguid.ToString & "}' ," & _
                 ValidateData.SQLGuid(codice) & "," & _
                 ValidateData.SQLGuid(id) & "," & _
                 ValidateData.SQLInteger(pezzi) & "," & _
                 ValidateData.SQLInteger(progressivo) & "," & _
                 ValidateData.SQLString(tipo, 0, True) & "," & _
                 ValidateData.SQLString(codice_dm96, 0, True) & "," & _
                 ValidateData.SQLString(codice_reg, 0, True) & "," & _
                 ValidateData.SQLString(nome, 0, True) & "," & _
                 ValidateData.SQLString(branca, 0, True) & "," & _
                 ValidateData.SQLString(cicli, 0, True) & "," & _
                 ValidateData.SQLDouble(prezzo) & "," & _
                 ValidateData.SQLString(nota_esame, 0, True) & "," & _
                 ValidateData.SQLString(numero_prestazioni, 0, True) & "," & _
                 ValidateData.SQLDateTime(inserimento_data) & "," & _
                 ValidateData.SQLString(inserimento_medico, 0, True) & "," & _
                 ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                 ValidateData.SQLString(aggiornamento_medico, 0, True) & ");" & vbCrLf
        Return strSQL
    End Function

    ''' <summary>
    ''' Stamps the current time and user as last modifier before delegating to UpdateNet, which
    ''' executes immediately and logs.
    ''' </summary>
    Public Function Update(ByRef DB As SQL, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        rc = UpdateNet(DB, False, loggable)
        Return rc
    End Function

    ''' <summary>
    ''' Writes every column of the row in one UPDATE keyed on rowguid. With return_script set, it
    ''' returns that statement plus a semicolon without executing or logging it. The aggiornamento
    ''' fields are written as held, which is why Update sets them first.
    ''' </summary>
    Public Function UpdateNet(ByRef DB As SQL, Optional ByVal return_script As Boolean = False, Optional ByVal loggable As Boolean = True) As String
        Dim strSync As String = ""
        ' With Archivio_Rete set, the four fields are encoded in the object before the SQL text
        ' reads them, and the sync column is stamped with the current time; the object's
        ' ultima_sincronizzazione property is left unchanged.
        If DB.Archivio_Rete <> "" Then
            code()
            strSync = ",ultima_sincronizzazione = " & ValidateData.SQLDateTime(Now)
        End If
        Dim strDecreto As String = ""
        ' An Appropriatezza without nota_decreto is stored as an empty string rather than
        ' serialized, and Load_Record turns an empty string back into a fresh object;
        ' criteri_erogabilita follows the same rule, keyed on its codice.
        If decreto_appropriatezza.nota_decreto <> "" Then strDecreto = decreto_appropriatezza.SaveToMemoryStringEncoding(False)
        Dim strCriteri As String = ""
        If criteri_erogabilita.codice <> "" Then strCriteri = criteri_erogabilita.SaveToMemoryStringEncoding(True)
        ' token_postazione is reset to an empty string on every write made through this method.
        Dim strSQL As String = "UPDATE " & tableName & " set " & _
                               "codice = " & ValidateData.SQLGuid(codice) & _
                               ",id = " & ValidateData.SQLGuid(id) & _
                               ",pezzi = " & ValidateData.SQLInteger(pezzi) & _
                               ",progressivo = " & ValidateData.SQLInteger(progressivo) & _
                               ",tipo = " & ValidateData.SQLString(tipo, 0, True) & _
                               ",codice_dm96 = " & ValidateData.SQLString(codice_dm96, 0, True) & _
                               ",codice_reg = " & ValidateData.SQLString(codice_reg, 0, True) & _
                               ",codice_banca_dati = " & ValidateData.SQLString(codice_banca_dati, 0, True) & _
                               ",nome = " & ValidateData.SQLString(nome, 0, True) & _
                               ",branca = " & ValidateData.SQLString(branca, 0, True) & _
                               ",cicli = " & ValidateData.SQLString(cicli, 0, True) & _
                               ",prezzo = " & ValidateData.SQLDouble(prezzo) & _
                               ",nota_esame = " & ValidateData.SQLString(nota_esame, 0, True) & _
                               ",numero_prestazioni = " & ValidateData.SQLString(numero_prestazioni, 0, True) & _
                               ",decreto_appropriatezza = " & ValidateData.SQLString(strDecreto, 0, True) & _
                               ",criteri_erogabilita = " & ValidateData.SQLString(strCriteri, 0, True) & _
                               ",meta_dati = " & ValidateData.SQLString(meta_dati.XML, 0, True) & _
                               ",tipo_accesso = " & ValidateData.SQLString(ToStringCode(tipo_accesso), 0, True) & _
                               ",da_eseguire_entro = " & ValidateData.SQLInteger(da_eseguire_entro) & _
                               ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & _
                               ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & _
                               ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & _
                               ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & _
                               ",PaS = " & ValidateData.SQLString(PaS, 0, True) & _
                               ",token_postazione = ''" & _
                               strSync & _
                               " WHERE rowguid = '{" & rowguid.ToString & "}'"
        ' Both branches decode after the text is built, so the caller gets plain values back in
        ' the object; the script branch leaves rc unchanged.
        If return_script Then
            If DB.Archivio_Rete <> "" Then decode()
            Return strSQL & ";"
        Else
            rc = DB.ExecCommand(strSQL)
            If DB.Archivio_Rete <> "" Then decode()
            log_line.scrivi_log(aggiornamento_data, tableName, rowguid, strSQL, rc, loggable,
                       GB.log_updates, GB.log_updates_file, DB)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Script counterpart of InsertNetImport: returns, without executing, an UPDATE over the same
    ''' column set, with no encoding, no sync stamp and no token reset, ending in a semicolon and
    ''' CRLF.
    ''' </summary>
    Public Function UpdateNetImport() As String
        Dim strSQL As String = "UPDATE " & tableName & " set " & _
                               "codice = " & ValidateData.SQLGuid(codice) & _
                               ",id = " & ValidateData.SQLGuid(id) & _
                               ",pezzi = " & ValidateData.SQLInteger(pezzi) & _
                               ",progressivo = " & ValidateData.SQLInteger(progressivo) & _
                               ",tipo = " & ValidateData.SQLString(tipo, 0, True) & _
                               ",codice_dm96 = " & ValidateData.SQLString(codice_dm96, 0, True) & _
                               ",codice_reg = " & ValidateData.SQLString(codice_reg, 0, True) & _
                               ",nome = " & ValidateData.SQLString(nome, 0, True) & _
                               ",branca = " & ValidateData.SQLString(branca, 0, True) & _
                               ",cicli = " & ValidateData.SQLString(cicli, 0, True) & _
                               ",prezzo = " & ValidateData.SQLDouble(prezzo) & _
                               ",nota_esame = " & ValidateData.SQLString(nota_esame, 0, True) & _
                               ",numero_prestazioni = " & ValidateData.SQLString(numero_prestazioni, 0, True) & _
                               ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) & _
                               ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) & _
                               ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) & _
                               ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) & _
                               " WHERE rowguid = '{" & rowguid.ToString & "}';" & vbCrLf
        Return strSQL
    End Function

    ''' <summary>
    ''' INetRecord entry point; delegates with logging on. tipo_canc defaults to AUT and is stored
    ''' as the deletion type in seltaren_cancellazioni.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
        Return Delete(DB, tipo_canc, True)
    End Function

    ''' <summary>
    ''' Stamps the current user and time as deleter in the aggiornamento fields, deletes by rowguid
    ''' and logs the DELETE whatever its result, since the log call comes before the rc check. The
    ''' object itself is left intact in memory.
    ''' </summary>
    Public Function Delete(ByRef DB As SQL, ByVal tipo_canc As String, Optional ByVal loggable As Boolean = True) As String
        aggiornamento_data = Now
        aggiornamento_medico = DB.CodiceFiscaleUtente
        Dim strSQL As String = "DELETE FROM " & tableName & "  WHERE rowguid = '{" & rowguid.ToString & "}'"
        rc = DB.ExecCommand(strSQL)
        log_line.scrivi_log(aggiornamento_data, tableName, rowguid, strSQL, rc, loggable,
                   GB.log_deletes, GB.log_deletes_file, DB)
        If rc <> "OK" Then
            Return rc
        Else
            ' The seltaren_cancellazioni row is written only after a successful delete. It records the
            ' current user and the time stamped above. When the delete succeeds, the returned code
            ' is this insert's.
            strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione) VALUES(" & _
                     ValidateData.SQLString(tableName, 0, True) & "," & _
                     ValidateData.SQLGuid(rowguid) & "," & _
                     ValidateData.SQLDateTime(aggiornamento_data) & "," & _
                     ValidateData.SQLString(aggiornamento_medico, 0, True) & "," & _
                     ValidateData.SQLString(tipo_canc, 0, True) & ")"
            rc = DB.ExecCommand(strSQL)
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Loads the first row whose codice matches. With several matches only one is kept, and which
    ''' one depends on the row order the query returns, since no ORDER BY is given.
    ''' </summary>
    Public Function ReadByCodice(ByVal _codice As System.Guid, ByRef DB As SQL) As String
        Dim strSQL As String = "SELECT * FROM " & tableName & " WHERE codice = '{" & _codice.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As SQL) As String Implements INetRecord.ReadByGuid
        Dim strSQL As String = "SELECT * FROM " & tableName & " WHERE rowguid = '{" & _rowguid.ToString & "}'"
        rc = Read(strSQL, DB)
        Return rc
    End Function

    ''' <summary>
    ''' Shared by both lookups: returns the getView error code unchanged, NF when the query returns
    ''' no rows, or Load_Record's result for row 0.
    ''' </summary>
    Private Function Read(ByVal strSQL As String, ByRef DB As SQL) As String
        Dim Dw As myDataView = Nothing
        rc = DB.getView(Dw, strSQL, tableName)
        If rc <> "OK" Then
            Return rc
        Else
            If Dw.Count > 0 Then
                rc = Load_Record(Dw, DB, 0)
            Else
                rc = "NF"
            End If
            Return rc
        End If
    End Function

    ''' <summary>
    ''' Copies row riga of the view into this object. A null codice or id keeps the current value,
    ''' so a reused object can carry guids over from an earlier load.
    ''' </summary>
    Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record
        If Dw.Count > 0 Then
            Dim strDecreto, strCriteri, strMeta As String
            ' rowguid is cast without a null check, so the column must be non-null here or the
            ' cast throws.
            rowguid = CType(Dw(riga)("rowguid"), System.Guid)
            If Not IsDBNull(Dw(riga)("codice")) Then
                codice = CType(Dw(riga)("codice"), System.Guid)
            End If
            If Not IsDBNull(Dw(riga)("id")) Then
                id = CType(Dw(riga)("id"), System.Guid)
            End If
            pezzi = CInt(Dw.getIntegerValue(riga, "pezzi"))
            nome = Dw.getStringValue(riga, "nome", True)
            branca = Dw.getStringValue(riga, "branca", True)
            progressivo = CInt(Dw.getIntegerValue(riga, "progressivo"))
            nota_esame = Dw.getStringValue(riga, "nota_esame", True)
            codice_dm96 = Dw.getStringValue(riga, "codice_dm96", True)
            prezzo = Dw.getDoubleValue(riga, "prezzo")
            codice_reg = Dw.getStringValue(riga, "codice_reg", True)
            codice_banca_dati = Dw.getStringValue(riga, "codice_banca_dati", True)
            tipo = Dw.getStringValue(riga, "tipo", True)
            cicli = Dw.getStringValue(riga, "cicli", True)
            numero_prestazioni = Dw.getStringValue(riga, "numero_prestazioni", True)
            inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
            aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
            inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
            aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
            ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")
            PaS = Dw.getStringValue(riga, "PaS", True)
            strDecreto = Dw.getStringValue(riga, "decreto_appropriatezza", True)
            ' A decreto string that fails to parse is swallowed, leaving the empty object created
            ' just before parsing.
            If strDecreto <> "" Then
                Try
                    decreto_appropriatezza = New nuovaPrescrizione.Appropriatezza
                    decreto_appropriatezza = CType(decreto_appropriatezza.LoadFromMemoryString(Dw.getStringValue(riga, "decreto_appropriatezza", True), decreto_appropriatezza.GetType()), nuovaPrescrizione.Appropriatezza)
                Catch ex As Exception
                End Try
            Else
                decreto_appropriatezza = New nuovaPrescrizione.Appropriatezza
            End If
            strCriteri = Dw.getStringValue(riga, "criteri_erogabilita", True)
            If strCriteri <> "" Then
                ' The object is created before parsing, so a parse failure leaves an empty one.
                Try
                    criteri_erogabilita = New nuovaPrescrizione.criteri_erogabilita
                    criteri_erogabilita = CType(criteri_erogabilita.LoadFromMemoryString(Dw.getStringValue(riga, "criteri_erogabilita", True), criteri_erogabilita.GetType()), nuovaPrescrizione.criteri_erogabilita)
                Catch ex As Exception
                End Try
            Else
                criteri_erogabilita = New nuovaPrescrizione.criteri_erogabilita
            End If
            strMeta = Dw.getStringValue(riga, "meta_dati", True)
            ' Only text starting with "<" is treated as XML; anything else, or XML the setter
            ' rejects, yields a fresh MetaDatiPrescrizione.
            If strMeta <> "" AndAlso strMeta.StartsWith("<") Then
                Try
                    meta_dati.XML = strMeta
                Catch ex As Exception
                    meta_dati = New MetaDatiPrescrizione
                End Try
            Else
                meta_dati = New MetaDatiPrescrizione
            End If
            ' tipo_accesso is stored as a string code; FromStringCode parses it into the enum, the
            ' reverse of ToStringCode in UpdateNet.
            FromStringCode(tipo_accesso, Dw.getStringValue(riga, "tipo_accesso", True))
            da_eseguire_entro = CInt(Dw.getIntegerValue(riga, "da_eseguire_entro"))
            ' Decoding comes last, after all four encoded fields have been loaded.
            If DB.Archivio_Rete <> "" Then decode()
            rc = "OK"
        Else
            rc = "NF"
        End If
        Return rc
    End Function

    ''' <summary>
    ''' MemberwiseClone makes a shallow copy: the Guid, number and string fields are independent,
    ''' but the copy shares meta_dati, decreto_appropriatezza, criteri_erogabilita and mySec with
    ''' the original, so changing those nested objects through either one affects both.
    ''' </summary>
    Public Function clone() As Object Implements INetRecord.clone
        Return MemberwiseClone()
    End Function

    ''' <summary>
    ''' Interface overloads that forward to the full versions with logging on and, for UpdateNet,
    ''' execution rather than a returned script.
    ''' </summary>
    Public Function InsertNet(ByRef DB As SQL) As String Implements INetRecord.InsertNet
        Return InsertNet(DB, True)
    End Function

    Public Function UpdateNet(ByRef DB As SQL) As String Implements INetRecord.UpdateNet
        Return UpdateNet(DB, False, True)
    End Function

    ''' <summary>
    ''' Loads every detail line of one prescription, keyed by rowguid. On a query failure it logs
    ''' and returns Nothing, so callers must tell Nothing (error) apart from an empty dictionary (no
    ''' lines). Load_Record's result code is ignored for each row.
    ''' </summary>
    Public Shared Function getEsamiRicetta(ByVal rowguid_ricetta As System.Guid, ByRef DB As SQL) As Dictionary(Of System.Guid, Record_Esami_Dettaglio)
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE id = {1}", tableName, ValidateData.SQLGuid(rowguid_ricetta))
        Dim Dw As New myDataView
        Dim esito As String = DB.getView(Dw, strSQL, tableName)
        If esito <> "OK" Then
            LogApplicativo.Error(String.Format("Impossibile caricare gli esami della ricetta con rowguid {0}", rowguid_ricetta.ToString()) & vbCrLf & esito)
            Return Nothing
        Else
            Dim esami As New Dictionary(Of System.Guid, Record_Esami_Dettaglio)
            For i As Integer = 0 To Dw.Table.Rows.Count - 1
                Dim esame As New Record_Esami_Dettaglio
                esame.Load_Record(Dw, DB, i)
                ' Dictionary.Add throws on a repeated key, so two rows with the same rowguid would
                ' abort the load.
                esami.Add(esame.rowguid, esame)
            Next
            Return esami
        End If
    End Function

    ''' <summary>
    ''' Loads a patient's detail lines as a list, optionally narrowed by tipo and by a data range;
    ''' like getEsamiRicetta, it logs and returns Nothing on a query failure.
    ''' </summary>
    Public Shared Function getEsamiPaziente(ByRef rowguid_paziente As System.Guid, ByRef DB As SQL, Optional ByVal tipo_esame As String = Nothing, Optional ByRef from_date As Date? = Nothing, Optional ByRef to_date As Date? = Nothing) As List(Of Record_Esami_Dettaglio)
        Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE codice = {1}", tableName, ValidateData.SQLGuid(rowguid_paziente))
        ' In VB a Nothing string compares equal to an empty one, so the default Nothing adds no
        ' filter; single quotes are doubled before the value goes into the literal.
        If tipo_esame <> "" Then strSQL &= String.Format(" AND tipo = '{0}'", tipo_esame.Replace("'", "''"))
        If from_date.HasValue Then strSQL &= String.Format(" AND data >= {0}", ValidateData.SQLDate(from_date.Value))
        ' The upper bound is exclusive on the day after to_date's date part, so the whole end day
        ' is included: a to_date of day D at 15:30 becomes data before midnight starting D+1,
        ' which keeps a row from D at 23:00.
        If to_date.HasValue Then strSQL &= String.Format(" AND data < {0}", ValidateData.SQLDate(to_date.Value.Date.AddDays(1)))
        Dim Dw As New myDataView
        Dim esito As String = DB.getView(Dw, strSQL, tableName)
        If esito <> "OK" Then
            LogApplicativo.Error(String.Format("Impossibile caricare gli esami del paziente {0}", rowguid_paziente.ToString()) & vbCrLf & esito)
            Return Nothing
        Else
            Dim esami As New List(Of Record_Esami_Dettaglio)
            For i As Integer = 0 To Dw.Count - 1
                Dim esame As New Record_Esami_Dettaglio
                esame.Load_Record(Dw, DB, i)
                esami.Add(esame)
            Next
            Return esami
        End If
    End Function

End Class
