''' <summary>
''' Maps one row of the seltaren_fatture_dettaglio table to properties and saves it with SQL text
''' built from the ValidateData helpers. A new row is written in two steps: an INSERT of only the
''' key and creation fields, then an UPDATE that writes every column. When DB.Archivio_Rete is not
''' empty, UpdateNet encodes prestazione and rigo_codice before building the SQL and decodes them
''' afterwards, and Load_Record decodes them after reading, so the properties normally hold plain
''' text. Delete removes the row and logs the removal in seltaren_cancellazioni. The rc property
''' carries the status of the last operation: "OK", "NF" or the string returned by DB.ExecCommand.
''' </summary>
Public Class Record_Fattura_Dettaglio
       Inherits SerializableData
       Implements INetRecord

       ''' <summary>
       ''' Security instance used only by code and decode; each record creates its own.
       ''' </summary>
       Dim mySec As New Security

       Public Const TableName As String = "seltaren_fatture_dettaglio"
       Public Property rowguid As System.Guid Implements INetRecord.rowguid
       Public Property codice As System.Guid
       Public Property prestazione As String
       Public Property tariffa As Double
       Public Property soggetta_ritenuta As String
       Public Property soggetta_iva As String
       Public Property quota_imponibile As Double
       Public Property imponibile_ritenuta As Double
       Public Property aliquota_ritenuta As Double
       Public Property ritenuta As Double
       Public Property imponibile_iva As Double
       Public Property aliquota_iva As Double
       Public Property iva As Double
       Public Property rigo_codice As String
       Public Property inserimento_data As DateTime Implements INetRecord.inserimento_data
       Public Property inserimento_medico As String Implements INetRecord.inserimento_medico
       Public Property aggiornamento_data As DateTime Implements INetRecord.aggiornamento_data
       Public Property aggiornamento_medico As String Implements INetRecord.aggiornamento_medico
       Public Property ultima_sincronizzazione As Date Implements INetRecord.ultima_sincronizzazione
       ''' <summary>
       ''' Hands the shared TableName constant to the interface through the private field
       ''' _myTableName.
       ''' </summary>
       Private ReadOnly Property myTableName() As String Implements INetRecord.TableName
           Get
               Return _myTableName
           End Get
       End Property
       Private _myTableName As String = Record_Fattura_Dettaglio.TableName
       ''' <summary>
       ''' Left out of XML serialization because it holds the status of the last call, not row data.
       ''' </summary>
       <System.Xml.Serialization.XmlIgnore()> Public Property rc As String Implements INetRecord.rc

       ''' <summary>
       ''' Transforms only prestazione and rigo_codice, in place. It must be paired with decode: a
       ''' second call with no decode in between applies the transform again to text that is already
       ''' encoded.
       ''' </summary>
       Public Sub code() Implements INetRecord.code
           prestazione = mySec.code(prestazione, False)
           rigo_codice = mySec.code(rigo_codice, False)
       End Sub
       Public Sub decode() Implements INetRecord.decode
           prestazione = mySec.decode(prestazione, False)
           rigo_codice = mySec.decode(rigo_codice, False)
       End Sub

       ''' <summary>
       ''' Defaults for a new, unsaved row: a fresh random rowguid, an empty codice, "N" flags,
       ''' quota_imponibile at 100 and all amounts at zero. ultima_sincronizzazione is set from a
       ''' string that VB converts to a Date in 1800. rc starts as "NF" until a read or save
       ''' succeeds.
       ''' </summary>
       Sub New()
           rowguid = System.Guid.NewGuid
           codice = System.Guid.Empty
           prestazione = ""
           tariffa = 0
           soggetta_ritenuta = "N"
           soggetta_iva = "N"
           quota_imponibile = 100
           imponibile_ritenuta = 0
           aliquota_ritenuta = 0
           ritenuta = 0
           imponibile_iva = 0
           aliquota_iva = 0
           iva = 0
           rigo_codice = ""
           inserimento_medico = ""
           aggiornamento_medico = ""

           inserimento_data = Date.Now
           aggiornamento_data = Date.Now
           ultima_sincronizzazione = "01/01/1800"

           rc = "NF"
       End Sub

       ''' <summary>
       ''' Fills inserimento_medico from the current user if it is empty. It inserts the key row,
       ''' then calls Update, which writes every other column and stamps the update fields. If the
       ''' INSERT fails, its rc is returned and no UPDATE runs. If the UPDATE fails, the row stays
       ''' in the table with only its key and creation fields filled.
       ''' </summary>
       Public Function Insert(ByRef DB As ELBERIA.SQL) As String
           If inserimento_medico = "" Then inserimento_medico = DB.CodiceFiscaleUtente
           'inserisce
           Dim strSQL As String = "INSERT " & TableName _
                           & " (rowguid,inserimento_data,inserimento_medico)" _
                           & " VALUES('{" & rowguid.ToString & "}'," _
                           & ValidateData.SQLDateTime(inserimento_data) & "," _
                           & ValidateData.SQLString(inserimento_medico, 0, True) _
                           & ")"
           rc = DB.ExecCommand(strSQL)
           If rc <> "OK" Then Return rc
           'aggiorna
           rc = Me.Update(DB)
           Return rc
       End Function

       ''' <summary>
       ''' Same two steps as Insert, but it keeps inserimento_medico and the aggiornamento fields
       ''' exactly as they are. It calls UpdateNet directly, so the values already in the object are
       ''' stored unchanged.
       ''' </summary>
       Public Function InsertNet(ByRef DB As ELBERIA.SQL) As String
           'inserisce
           Dim strSQL As String = "INSERT " & TableName _
                           & " (rowguid,inserimento_data,inserimento_medico)" _
                           & " VALUES('{" & rowguid.ToString & "}'," _
                           & ValidateData.SQLDateTime(inserimento_data) & "," _
                           & ValidateData.SQLString(inserimento_medico, 0, True) _
                           & ")"
           rc = DB.ExecCommand(strSQL)
           If rc <> "OK" Then Return rc
           'aggiorna
           rc = Me.UpdateNet(DB, False)
           Return rc
       End Function

       ''' <summary>
       ''' Stamps the update time and the current user, then delegates all the SQL work to
       ''' UpdateNet.
       ''' </summary>
       Public Function Update(ByRef DB As ELBERIA.SQL) As String
           aggiornamento_data = Date.Now
           aggiornamento_medico = DB.CodiceFiscaleUtente
           rc = Me.UpdateNet(DB, False)
           Return rc
       End Function

       ''' <summary>
       ''' Builds one UPDATE that sets every column, matched on rowguid. token_postazione is always
       ''' reset to an empty string. With a network archive, the two coded strings are encoded
       ''' first, and the clause ultima_sincronizzazione = now is appended after the other columns.
       ''' </summary>
       Public Function UpdateNet(ByRef DB As ELBERIA.SQL, Optional ByVal return_script As Boolean = False) As String
           Dim ultima_sincronizzazione_sql As String = ""
           If DB.Archivio_Rete <> "" Then
               code()
               ultima_sincronizzazione_sql = ",ultima_sincronizzazione = " + ValidateData.SQLDateTime(Date.Now)
           End If

           Dim strSQL As String = "UPDATE " & TableName _
                           & " set codice = " & ValidateData.SQLGuid(codice) _
                           & ",prestazione = " & ValidateData.SQLString(prestazione, 0, True) _
                           & ",tariffa = " & ValidateData.SQLDouble(tariffa) _
                           & ",soggetta_ritenuta = " & ValidateData.SQLString(soggetta_ritenuta, 0, True) _
                           & ",soggetta_iva = " & ValidateData.SQLString(soggetta_iva, 0, True) _
                           & ",quota_imponibile = " & ValidateData.SQLDouble(quota_imponibile) _
                           & ",imponibile_ritenuta = " & ValidateData.SQLDouble(imponibile_ritenuta) _
                           & ",aliquota_ritenuta = " & ValidateData.SQLDouble(aliquota_ritenuta) _
                           & ",ritenuta = " & ValidateData.SQLDouble(ritenuta) _
                           & ",imponibile_iva = " & ValidateData.SQLDouble(imponibile_iva) _
                           & ",aliquota_iva = " & ValidateData.SQLDouble(aliquota_iva) _
                           & ",iva = " & ValidateData.SQLDouble(iva) _
                           & ",rigo_codice = " & ValidateData.SQLString(rigo_codice, 0, True) _
                           & ",inserimento_data = " & ValidateData.SQLDateTime(inserimento_data) _
                           & ",inserimento_medico = " & ValidateData.SQLString(inserimento_medico, 0, True) _
                           & ",aggiornamento_data = " & ValidateData.SQLDateTime(aggiornamento_data) _
                           & ",aggiornamento_medico = " & ValidateData.SQLString(aggiornamento_medico, 0, True) _
                           & ",token_postazione = ''" _
                           & ultima_sincronizzazione_sql _
                           & " WHERE rowguid = '{" & rowguid.ToString & "}'"


           ' In script mode the statement is returned with a trailing semicolon and is not run,
           ' and rc is left as it was. decode still runs, so the object comes back with plain
           ' strings.
           If return_script = True Then
               If DB.Archivio_Rete <> "" Then decode()
               Return strSQL & ";"
           Else
               ' rc holds the raw result of ExecCommand, which is "OK" on success.
               rc = DB.ExecCommand(strSQL)

               'riconverte le stringhe
               If DB.Archivio_Rete <> "" Then
                   decode()
               End If

               Return rc
           End If

       End Function

       ''' <summary>
       ''' Loads the first row that matches the rowguid through Read. rc becomes "NF" when no row
       ''' matches.
       ''' </summary>
       Public Function ReadByGuid(ByVal _rowguid As System.Guid, ByRef DB As ELBERIA.SQL) As String Implements INetRecord.ReadByGuid
           Dim strSQL As String = "SELECT * FROM " & TableName _
           & " WHERE rowguid = '{" & _rowguid.ToString & "}'"

           rc = Me.Read(strSQL, DB)
           Return rc
       End Function

       ''' <summary>
       ''' The update fields are stamped first because they supply the time and the user recorded in
       ''' the deletion log. tipo_canc defaults to "AUT" and is stored as given.
       ''' </summary>
       Public Function Delete(ByRef DB As ELBERIA.SQL, Optional ByVal tipo_canc As String = "AUT") As String Implements INetRecord.Delete
           aggiornamento_data = Date.Now
           aggiornamento_medico = DB.CodiceFiscaleUtente

           Dim strSQL As String = "DELETE FROM " & TableName & "  WHERE rowguid = '{" & rowguid.ToString & "}'"
           rc = DB.ExecCommand(strSQL)
           ' The log row is written only when the DELETE returns "OK". Otherwise that status is
           ' returned and nothing is logged.
           If rc <> "OK" Then Return rc

           ' The log records the table name, the deleted rowguid, the time, the user and the
           ' deletion type.
           strSQL = "INSERT seltaren_cancellazioni (tabella,rowguid_cancellato,inserimento_data,inserimento_medico,tipo_cancellazione)" _
                               & " VALUES(" & ValidateData.SQLString(TableName, 0, True) _
                               & "," & ValidateData.SQLGuid(rowguid) _
                               & "," & ValidateData.SQLDateTime(aggiornamento_data) _
                               & "," & ValidateData.SQLString(aggiornamento_medico, 0, True) _
                               & "," & ValidateData.SQLString(tipo_canc, 0, True) & ")"
           rc = DB.ExecCommand(strSQL)
           Return rc
       End Function

       ''' <summary>
       ''' Fills a view from the query and loads row 0. An error from getView is returned unchanged,
       ''' and an empty view gives "NF".
       ''' </summary>
       Private Function Read(ByVal strSQL As String, ByRef DB As ELBERIA.SQL) As String
           Dim Dw As myDataView = Nothing
           rc = DB.getView(Dw, strSQL, TableName)
           If rc <> "OK" Then Return rc

           If Dw.Count > 0 Then
               rc = Me.Load_Record(Dw, DB, 0)
           Else
               rc = "NF"
           End If
           Return rc
       End Function

       ''' <summary>
       ''' Copies column values from row riga into the properties and returns "OK", or "NF" when the
       ''' view is empty. A null codice leaves the current codice unchanged; on a new object that is
       ''' Guid.Empty. The other columns go through the view's typed getters.
       ''' </summary>
       Public Function Load_Record(ByVal Dw As myDataView, ByRef DB As ELBERIA.SQL, Optional ByVal riga As Integer = 0) As String Implements INetRecord.Load_Record

           If Dw.Count > 0 Then
               rowguid = Dw(riga)("rowguid")
               If IsDBNull(Dw(riga)("codice")) = False Then
                   codice = Dw(riga)("codice")
               End If

               prestazione = Dw.getStringValue(riga, "prestazione", True)
               tariffa = Dw.getDoubleValue(riga, "tariffa")
               soggetta_ritenuta = Dw.getStringValue(riga, "soggetta_ritenuta", True)
               soggetta_iva = Dw.getStringValue(riga, "soggetta_iva", True)
               quota_imponibile = Dw.getDoubleValue(riga, "quota_imponibile")
               imponibile_ritenuta = Dw.getDoubleValue(riga, "imponibile_ritenuta")
               aliquota_ritenuta = Dw.getDoubleValue(riga, "aliquota_ritenuta")
               ritenuta = Dw.getDoubleValue(riga, "ritenuta")
               imponibile_iva = Dw.getDoubleValue(riga, "imponibile_iva")
               aliquota_iva = Dw.getDoubleValue(riga, "aliquota_iva")
               iva = Dw.getDoubleValue(riga, "iva")
               rigo_codice = Dw.getStringValue(riga, "rigo_codice", True)

               inserimento_data = Dw.getDateTimeValue(riga, "inserimento_data")
               aggiornamento_data = Dw.getDateTimeValue(riga, "aggiornamento_data")
               inserimento_medico = Dw.getStringValue(riga, "inserimento_medico", True)
               aggiornamento_medico = Dw.getStringValue(riga, "aggiornamento_medico", True)
               ultima_sincronizzazione = Dw.getDateTimeValue(riga, "ultima_sincronizzazione")

               'riconverte le stringhe
               If DB.Archivio_Rete <> "" Then
                   decode()
               End If

               rc = "OK"
           Else
               rc = "NF"
           End If
           Return rc
       End Function

       ''' <summary>
       ''' MemberwiseClone makes a shallow copy, so reference-type fields such as mySec point to the
       ''' same objects as the original.
       ''' </summary>
       Public Function clone() As Object Implements INetRecord.clone
           Dim c As Object = Me.MemberwiseClone
           Return c
       End Function

       ''' <summary>
       ''' Interface entry point for InsertNet; it forwards to the public InsertNet, which uses the
       ''' two-step insert.
       ''' </summary>
       Public Function iInsertNet(ByRef DB As ELBERIA.SQL) As String Implements INetRecord.InsertNet
           Return InsertNet(DB)
       End Function

       ''' <summary>
       ''' Interface overload with no script flag; it always runs the UPDATE instead of returning
       ''' the SQL text.
       ''' </summary>
       Public Function UpdateNet(ByRef DB As ELBERIA.SQL) As String Implements INetRecord.UpdateNet
           Return UpdateNet(DB, False)
       End Function

   End Class
