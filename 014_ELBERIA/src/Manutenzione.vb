' Applies numbered database upgrade scripts, runs data migrations and records the new schema
' version, and also holds prescription metadata as a two-level dictionary serialized to XML. For
' each upgrade, the SQL text comes from an application resource, but a file with the same number
' in the script directory takes precedence. The script is executed, version-specific migrations
' run for the patients database only, and the version is then written through the database's
' Config object. Each upgrade step returns "OK" or "KO" and shows a message box on failure, so
' callers chain the steps by testing that string. MetaDatiPrescrizione groups parameters by
' metadata type code, and each parameter holds a value and a description.
Imports System.Reflection

Public Class manutenzione
    Public Class db
        ''' <summary>
        ''' The resource name depends on the database kind: patients databases (isAssistiti) use
        ''' "update_to_version_N_sql" and others use "update_table_to_version_N_sql", so version 97
        ''' on a patients database looks up "update_to_version_97_sql". A missing resource returns
        ''' Nothing, which VB compares equal to "", so callers treat it as an empty script.
        ''' </summary>
        Private Shared Function getScriptFromResources(version As Integer, db As SQL) As String
            If db.isAssistiti Then
                Return My.Resources.ResourceManager.GetObject(String.Format("update_to_version_{0}_sql", version))
            Else
                Return My.Resources.ResourceManager.GetObject(String.Format("update_table_to_version_{0}_sql", version))
            End If
        End Function
        ''' <summary>
        ''' Upgrades a patients database to version num in a fixed order: load the script, execute
        ''' it, run the post-upgrade migrations, then store the version. Passing noscript True skips
        ''' everything except the version update. The result is "KO" on any failure, otherwise
        ''' whatever Aggiorna_Versione_Assisititi returns.
        ''' </summary>
        Public Shared Function Aggiorna_Assistiti_To_XX(num As String, ByRef db As SQL, Optional noscript As Boolean = False) As String
            'Eseguo lo script per l'aggiornamento del db
            If Not noscript Then
                Dim path_script As String = IO.Path.Combine(GB.ScriptDirectory, String.Format("update to version {0}.sql", num))
                LogApplicativo.Info("Inizio aggiornamento struttura DB """ & db.DataSource & """ (script: " & New IO.FileInfo(path_script).Name & ")")
                ' The embedded resource is the default; when a file with the same number exists on
                ' disk, its text replaces the resource text.
                Dim Script_Pazienti As String = getScriptFromResources(num, db)
                If IO.File.Exists(path_script) Then
                    Script_Pazienti = My.Computer.FileSystem.ReadAllText(path_script)
                End If
                ' This is reached when neither source produced text. The message names only the
                ' disk path, although the resource was also tried.
                If Script_Pazienti = "" Then
                    Dim message As String = path_script & " non trovato!"
                    MessageBox.Show(Form.ActiveForm, message, "Errore in aggiornamento struttura database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    LogApplicativo.Error("Aggiorna_Assistiti_To_XX" & vbCrLf & message)
                    Return "KO"
                End If
                Dim rc As String = ""

                ' The whole script goes to the server in a single ExecCommand call, whereas
                ' Aggiorna_Tabelle_To_XX splits its script on semicolons. Any result other than
                ' "OK" is treated as error text.
                rc = db.ExecCommand(Script_Pazienti)
                If rc <> "OK" Then
                    Dim msg As String = "Errore applicando lo script " & path_script & vbCrLf & vbCrLf & rc
                    MessageBox.Show(Form.ActiveForm, msg, "Errore in aggiornamento struttura database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    LogApplicativo.Error("Aggiorna_Assistiti_To_XX" & vbCrLf & msg)
                    Return "KO"
                End If

                ' Migrations run only after the schema script succeeded and before the version is
                ' stored, so a migration failure leaves the recorded version at its previous
                ' value.
                rc = operazioni_post_aggiornamento_struttura_assistiti(num, db)
                If rc <> "OK" Then
                    Return "KO"
                End If
            End If

            'Aggiornamento versione
            Dim r As String = Aggiorna_Versione_Assisititi(num, db)
            LogApplicativo.Info("Aggiornamento struttura DB """ & db.DataSource & """ completato")
            Return r
        End Function
        ''' <summary>
        ''' Sets Config.versione and persists it as the pazienti database version. When the rounded
        ''' version equals Release_DB_Assistiti, aggiornamento_forzato is cleared. For example, if
        ''' Release_DB_Assistiti is 105, a call with 105 clears the flag, while a call with 97
        ''' leaves it unchanged. The string num from Aggiorna_Assistiti_To_XX arrives here through
        ''' implicit conversion to Single.
        ''' </summary>
        Public Shared Function Aggiorna_Versione_Assisititi(versione As Single, ByRef db As SQL) As String
            db.Config.versione = versione
            If Release_DB_Assistiti = CInt(versione) Then db.Config.aggiornamento_forzato = False
            Dim ris As String = db.Config.Update_Version(db, [Global].DFDenums.DB.tipo_database.pazienti)
            If ris <> "OK" Then
                MessageBox.Show(Form.ActiveForm, "Errore in aggiornamento versione" & vbCrLf & vbCrLf & ris, "Errore in aggiornamento struttura database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return "KO"
            End If
            Return "OK"
        End Function
        ''' <summary>
        ''' Runs data migrations tied to the script version just applied, and skips all of them when
        ''' aggiornamento_forzato is set. Versions other than 97 and 105 do nothing and return "OK".
        ''' </summary>
        Private Shared Function operazioni_post_aggiornamento_struttura_assistiti(version As Integer, ByRef db As SQL) As String
            If Not db.Config.aggiornamento_forzato Then
                Select Case version
                    Case 97
                        'Setto le data degli aggiornamenti per le tag
                        Dim sql As String = "UPDATE seltaren_tags SET aggiornamento_data = GETDATE()"
                        Dim ris3 As String = db.ExecCommand(sql)

                        'Copia delle tag dalla tabella seltaren_pazienti a seltaren_categorie_statistiche
                        LogApplicativo.Info("Inizio copia delle tag dalla tabella seltaren_pazienti a seltaren_categorie_statistiche")
                        ' Only patients with at least one non-empty tag column are read. The
                        ' concatenated name is used solely in error messages, and hasc is decoded
                        ' below into the patient's Guid.
                        Dim select_sql As String = "SELECT cognome + ' ' + nome as paziente, hasc, tag_0, tag_1, tag_2, tag_3, tag_4, tag_5, tag_6, tag_7, tag_8, tag_9 " &
                                                            "FROM seltaren_pazienti " &
                                                            "WHERE tag_0 <> '' OR tag_1 <> '' OR tag_2 <> '' OR tag_3 <> '' OR tag_4 <> '' OR " &
                                                            "tag_5 <> '' OR tag_6 <> '' OR tag_7 <> '' OR tag_8 <> '' OR tag_9 <> ''"
                        Dim tab_pazienti As New DataTable()
                        Dim rc As String = db.GetDataTable(tab_pazienti, select_sql)
                        If rc = "OK" Then
                            For Each riga As DataRow In tab_pazienti.Rows
                                Try
                                    ' The decoded hasc text must form a valid Guid; otherwise the
                                    ' Guid constructor throws and the Catch below ends the
                                    ' migration with "KO". saveKey is called before the decode and
                                    ' restoreKey after it.
                                    Dim S As New Security
                                    S.saveKey()
                                    Dim GUIDpaziente As New Guid(S.decode(riga("hasc"), True))
                                    S.restoreKey()

                                    ' Each non-blank column among tag_0 to tag_9 becomes its own
                                    ' category row keyed by the patient's Guid. For example, a
                                    ' patient with tag_0 "A" and tag_3 "B" gets two rows, and the
                                    ' eight blank columns are skipped.
                                    For pos As Integer = 0 To 9
                                        Dim categoria_statistica As String = eTrim(riga("tag_" & pos), 0)
                                        If categoria_statistica <> "" Then
                                            Dim categoria As New Record_Categorie_Statistiche
                                            categoria.descrizione_categoria = categoria_statistica
                                            categoria.codice = GUIDpaziente
                                            categoria.Insert(db, True)
                                            If categoria.rc <> "OK" Then
                                                ' Placeholders {0} and {1} are filled on the next
                                                ' line with the category text and the trimmed
                                                ' patient name.
                                                Dim errore As String = "Impossibile copiare la categoria ""{0}"" del paziente {1} nella tabella seltaren_categorie_statistiche" & vbCrLfN(2) & categoria.rc
                                                errore = String.Format(errore, categoria_statistica, eTrim(riga("paziente"), 0))
                                                MessageBox.Show(Form.ActiveForm, errore, "Errore aggiornamento struttura categorie", MessageBoxButtons.OK, MessageBoxIcon.Error)
                                                ' Categories already inserted for earlier patients
                                                ' stay in seltaren_categorie_statistiche when the copy
                                                ' stops here.
                                                Return "KO"
                                            End If
                                        End If
                                    Next
                                Catch ex As Exception
                                    ' Any exception while handling one patient is logged to
                                    ' LogUpgrade and stops the whole copy. Rows already inserted
                                    ' for earlier patients are kept.
                                    LogUpgrade.Error("Errore durante la copia delle categorie del paziente " & eTrim(riga("paziente"), 0) & " nella tabella seltaren_categorie_statistiche", ex)
                                    Return "KO"
                                End Try
                            Next
                        Else
                            MessageBox.Show(Form.ActiveForm, "Errore durante la copia delle categorie dei pazienti" & vbCrLfN(2) & rc, "Errore aggiornamento struttura categorie", MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return "KO"
                        End If
                        ' This point is reached only when every row was copied, because every
                        ' failure path returns first. That way the tag columns are cleared only
                        ' after their contents exist in seltaren_categorie_statistiche.
                        LogApplicativo.Info("Copia delle tag dalla tabella seltaren_pazienti a seltaren_categorie_statistiche completato con successo")

                        'Cancello le tag dalla tabella seltaren_pazienti (solo se tutto è andato bene nella procedura di copia delle tag nelle categorie stati)
                        Dim update_sql As String = ""
                        ' Builds ten UPDATE statements, one per tag column. Each one nulls the
                        ' column and stamps aggiornamento_data and aggiornamento_medico =
                        ' 'DBUPDATE'.
                        For i As Integer = 0 To 9
                            update_sql &= String.Format("UPDATE seltaren_pazienti SET tag_{0} = NULL, aggiornamento_data = getdate(), aggiornamento_medico = 'DBUPDATE' where tag_{0} <> '' or tag_{0} IS NOT NULL", i) & vbCrLf
                        Next
                        ' The ten updates are wrapped in one explicit transaction and sent as a
                        ' single batch.
                        update_sql = "BEGIN TRANSACTION" & vbCrLf & update_sql & "COMMIT TRANSACTION"

                        LogApplicativo.Info("Svuotamento delle tag nella tabella seltaren_pazienti")
                        rc = db.ExecCommand(update_sql)
                        ' A failure here is only logged; the function still returns "OK", so the
                        ' version is recorded even if the tags were not cleared.
                        If rc <> "OK" Then
                            LogApplicativo.Error("Errore durante lo svuotamento delle tag nella tabella seltaren_pazienti" & vbCrLf & rc)
                        Else
                            LogApplicativo.Info("Svuotamento delle tag nella tabella seltaren_pazienti completato con successo")
                        End If
                    Case 105
                        ' Tags whose attributi is NULL or zero-length are marked as not applicable
                        ' in prescriptions. The next statement does the same for statistical
                        ' categories.
                        Dim sql As String = "UPDATE seltaren_tags SET applicabile_in_prescrizione = 'False', aggiornamento_data = getdate() WHERE (attributi IS NULL) OR (DATALENGTH(attributi) = 0)"
                        db.ExecCommand(sql)

                        sql = "UPDATE seltaren_categorie_statistiche SET applicabile_in_prescrizione = 'False', aggiornamento_data = getdate() WHERE (attributi IS NULL) OR (DATALENGTH(attributi) = 0)"
                        db.ExecCommand(sql)

                        ' --- Inserisco la categoria statistica standard per PAI
                        ' primo - controlla se c'era già il PAI Lombardo
                        If GB.obj_Titolare.isLombardia Then
                            ' Runs only for a titolare in Lombardia. The tag is read by name
                            ' first, then its fields are overwritten. Its attribute list is reset
                            ' to exactly four empty attributes, and the tag is flagged as locked,
                            ' from a third party and applicable in prescriptions.
                            Dim tag As New Record_Tag
                            tag.ReadByTag("PAI Lombardia", db)
                            tag.tag = "PAI Lombardia"
                            tag.codice_categoria = "PIC030"
                            tag.attributi.items.Clear()
                            tag.attributi.items.Add(New nuovaPrescrizione.attributo_categoria_statistica("Numero Protocollo", ""))
                            tag.attributi.items.Add(New nuovaPrescrizione.attributo_categoria_statistica("Identificativo PAI", ""))
                            tag.attributi.items.Add(New nuovaPrescrizione.attributo_categoria_statistica("Inizio Patto di Cura", ""))
                            tag.attributi.items.Add(New nuovaPrescrizione.attributo_categoria_statistica("Scadenza Patto di Cura", ""))
                            tag.bloccata = True
                            tag.da_terzi = True
                            tag.applicabile_in_prescrizione = True
                            tag.Update(db, True)
                            ' A failed save is only logged; the migration still returns "OK".
                            If tag.rc <> "OK" Then
                                LogApplicativo.Error("Imposssibile inserire la categoria PAI" & vbCrLf & tag.rc)
                            End If
                        End If
                End Select
            End If
            Return "OK"
        End Function
        ''' <summary>
        ''' Upgrades the non-patient database using the same resource-or-disk source choice as
        ''' Aggiorna_Assistiti_To_XX, but with no post-upgrade migrations. GB.ScriptDirectory is
        ''' concatenated directly with the file name, so the disk file is found only when that
        ''' directory string ends with a path separator.
        ''' </summary>
        Public Shared Function Aggiorna_Tabelle_To_XX(scriptNumber As Integer, ByRef db As SQL) As String
            Dim path_script As String = GB.ScriptDirectory & "update table to version " & scriptNumber & ".sql"
            LogApplicativo.Info("Inizio aggiornamento struttura DB """ & db.DataSource & """ (script: " & New IO.FileInfo(path_script).Name & ")")
            Dim Script_Prontuario As String = getScriptFromResources(scriptNumber, db)
            If IO.File.Exists(path_script) Then
                Script_Prontuario = My.Computer.FileSystem.ReadAllText(path_script)
            End If
            If Script_Prontuario = "" Then
                MessageBox.Show(Form.ActiveForm, path_script & " non trovato!", "Errore in aggiornamento struttura prontuario", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return "KO"
            End If

            Dim r As String
            Dim rc As String
            ' Every ';' separates commands, so the pieces run in order and execution stops at the
            ' first one that fails. Pieces that ran before the failure stay applied, and the
            ' script must not use ';' except between statements.
            Dim script As String() = Script_Prontuario.Split(";"c)
            For Each comm In script
                rc = db.ExecCommand(comm)
                If rc <> "OK" Then
                    MessageBox.Show(Form.ActiveForm, "Errore applicando lo script " & path_script & vbCrLf & vbCrLf & rc, "Errore in aggiornamento struttura prontuario", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return "KO"
                End If
            Next

            'Aggiornamento versione
            r = Aggiorna_Versione_Prontuario(scriptNumber, db)
            LogApplicativo.Info("Aggiornamento struttura DB """ & db.DataSource & """ completato")
            Return r
        End Function
        ''' <summary>
        ''' Same flow as Aggiorna_Versione_Assisititi, but it writes the prontuario version and
        ''' leaves aggiornamento_forzato untouched.
        ''' </summary>
        Public Shared Function Aggiorna_Versione_Prontuario(versione As Single, ByRef db As SQL) As String
            db.Config.versione = versione
            Dim ris As String = db.Config.Update_Version(db, [Global].DFDenums.DB.tipo_database.prontuario)
            If ris <> "OK" Then
                MessageBox.Show(Form.ActiveForm, "Errore in aggiornamento versione" & vbCrLf & vbCrLf & ris, "Errore in aggiornamento struttura database", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return "KO"
            End If
            Return "OK"
        End Function
    End Class
End Class

#Region "MetaDati per prescrizione"
''' <summary>
''' Gruppi maps a metadata type code to a MetaDati, which in turn maps a parameter name to a
''' MetaDatiItems holding its value and description.
''' </summary>
Public Class MetaDatiPrescrizione
    Inherits SerializableData

    'seriaizzazione delle prescrizioni autorizzate
    ' caratteristica delle regionalizazzioni
    ' conterra ad esempio Regolamento DCA 136/2012
    Public Structure tipiMetaDati

        ' Definizione dei tipi di metadati
        Public Shared normativaRAOLazio As tipoMetaDato = New tipoMetaDato("RAOLazio", "Lazio - Raggruppamenti di Attesa Omogenei (RAO)")
        Public Shared decretoAppropriatezza As tipoMetaDato = New tipoMetaDato("Appropriatezza", "Appropriatezza prescrittiva")
        Public Shared ApplicazioneTDL As tipoMetaDato = New tipoMetaDato("TDL", "Applicazione TDL")

        ''' <summary>
        ''' Scans the public shared fields of tipiMetaDati (all of type tipoMetaDato) for a code
        ''' that matches ID case-insensitively; for example, "tdl" returns ApplicazioneTDL. An
        ''' unknown ID yields a new tipoMetaDato with that code and the description "Metadato ID
        ''' sconosciuto", so the result is never Nothing. ID itself must not be Nothing, because it
        ''' is upper-cased.
        ''' </summary>
        Public Shared Function getByName(ID As String) As tipoMetaDato
            Dim t As Type = GetType(tipiMetaDati)
            Dim fields() As FieldInfo = t.GetFields()
            If Not fields Is Nothing Then
                ' For shared fields GetValue ignores its target argument, and
                ' ElementAtOrDefault(0) takes the first matching field or Nothing.
                Dim campo As FieldInfo = fields.Where(Function(x) CType(x.GetValue(GetType(tipoMetaDato)), tipoMetaDato).code.ToUpper = ID.ToUpper).ElementAtOrDefault(0)
                If campo IsNot Nothing Then
                    Return CType(campo.GetValue(GetType(tipoMetaDato)), tipoMetaDato)
                End If
            End If
            Return New tipoMetaDato(ID, String.Format("Metadato {0} sconosciuto", ID))
        End Function

    End Structure

    ''' <summary>
    ''' Keys are tipoMetaDato.code values, and the same code is used by every lookup and removal
    ''' below.
    ''' </summary>
    Private _Gruppi As New SerializableDictionary(Of String, MetaDati)
    Public Structure tipoMetaDato
        Public code As String
        Public descrizione As String
        Public Sub New(codice As String, descrizione As String)
            code = codice
            Me.descrizione = descrizione
        End Sub
    End Structure

    Public Property Gruppi As SerializableDictionary(Of String, MetaDatiPrescrizione.MetaDati)
        Get
            Return _Gruppi
        End Get
        Set(value As SerializableDictionary(Of String, MetaDatiPrescrizione.MetaDati))
            _Gruppi = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this property out of the serialized form, since it is itself the serialized
    ''' form. With no groups the getter returns "", so empty metadata is stored as an empty string;
    ''' otherwise the whole object is serialized.
    ''' </summary>
    <Xml.Serialization.XmlIgnore>
    Public Property XML As String
        Get
            If Gruppi.Count = 0 Then
                Return ""
            Else
                Return SaveToMemoryString(Nothing)
            End If
        End Get
        Set(value As String)
            ' An empty string and XML that fails to load both leave an empty dictionary rather
            ' than raising an error.
            If value <> "" Then
                Try
                    Dim f As New MetaDatiPrescrizione
                    f = f.LoadFromMemoryString(value, GetType(MetaDatiPrescrizione))
                    _Gruppi = f._Gruppi
                Catch ex As Exception
                    _Gruppi = New SerializableDictionary(Of String, MetaDatiPrescrizione.MetaDati)
                End Try
            Else
                _Gruppi = New SerializableDictionary(Of String, MetaDatiPrescrizione.MetaDati)
            End If
        End Set
    End Property

    Public Function IsEmpty() As Boolean
        Return Gruppi.Count = 0
    End Function
    Public Function ContainsKey(Tipo As tipoMetaDato, NomeParametro As String) As Boolean
        ' Both levels are checked in sequence, so a missing group never raises
        ' KeyNotFoundException.
        Return Gruppi.ContainsKey(Tipo.code) AndAlso Gruppi(Tipo.code).ContainsKey(NomeParametro)
    End Function
    ''' <summary>
    ''' Returns "" for a missing group or parameter, which looks the same as a stored empty value;
    ''' use ContainsKey to tell the two apart.
    ''' </summary>
    Public Function GetValore(Tipo As MetaDatiPrescrizione.tipoMetaDato, NomeParametro As String) As String
        If Gruppi.ContainsKey(Tipo.code) AndAlso Gruppi(Tipo.code).ContainsKey(NomeParametro) Then
            Return Gruppi(Tipo.code)(NomeParametro).Valore
        End If
        Return ""
    End Function
    Public Function GetDescrizione(Tipo As MetaDatiPrescrizione.tipoMetaDato, NomeParametro As String) As String
        If Gruppi.ContainsKey(Tipo.code) AndAlso Gruppi(Tipo.code).ContainsKey(NomeParametro) Then
            Return Gruppi(Tipo.code)(NomeParametro).Descrizione
        End If
        Return ""
    End Function

    ' Controlla se nella serializzazione è presenta una normativa applicata
    ' La caratteristica attuale è la presenza della proprietà Applicata legata alle normative
    Public Function presenteUnaNormativaApplicata() As Boolean
        ' True when any group has an "Applicata" parameter whose value CBool reads as True, such
        ' as "True". A value CBool cannot convert throws an exception.
        If Not IsEmpty() Then
            Return (From x In Gruppi Where x.Value.ContainsKey("Applicata") AndAlso
                                     CBool(x.Value("Applicata").Valore)).Count > 0
        End If
        Return False
    End Function

    ''' <summary>
    ''' Creates the group and the parameter on demand, then overwrites both the value and the
    ''' description. The group description is refreshed from tipo on every call.
    ''' </summary>
    Public Sub Aggiungi(tipo As tipoMetaDato, NomeParametro As String, ValoreParametro As String, DescrizioneParametro As String, Optional Azione As Boolean = False)
        If Not Gruppi.ContainsKey(tipo.code) Then
            Gruppi(tipo.code) = New MetaDati
        End If
        Gruppi(tipo.code).DescrizioneGruppo = tipo.descrizione

        If Not Gruppi(tipo.code).ContainsKey(NomeParametro) Then
            Gruppi(tipo.code)(NomeParametro) = New MetaDatiItems
        End If

        Gruppi(tipo.code)(NomeParametro).Valore = ValoreParametro
        Gruppi(tipo.code)(NomeParametro).Descrizione = DescrizioneParametro
    End Sub

    ''' <summary>
    ''' When the group's last parameter is removed, the group is dropped as well, so IsEmpty and the
    ''' XML getter see no empty leftover groups. For example, removing the only TDL parameter makes
    ''' XML return "" if no other group remains.
    ''' </summary>
    Public Sub Rimuovi(Tipo As MetaDatiPrescrizione.tipoMetaDato, NomeParametro As String)
        If Gruppi.ContainsKey(Tipo.code) Then
            If Gruppi(Tipo.code).ContainsKey(NomeParametro) Then
                Gruppi(Tipo.code).Remove(NomeParametro)
            End If
            If Gruppi(Tipo.code).Count = 0 Then
                Gruppi.Remove(Tipo.code)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the group is absent.
    ''' </summary>
    Public Sub RimuoviGruppo(Tipo As MetaDatiPrescrizione.tipoMetaDato)
        If Gruppi.ContainsKey(Tipo.code) Then
            Gruppi.Remove(Tipo.code)
        End If
    End Sub

    ''' <summary>
    ''' A parameter dictionary that carries its group description as an XML attribute.
    ''' </summary>
    Public Class MetaDati
        Inherits SerializableDictionary(Of String, MetaDatiItems)
        Private _DescrizioneGruppo As String = ""

        Public Property DescrizioneGruppo As String
            Get
                Return _DescrizioneGruppo
            End Get
            Set(value As String)
                _DescrizioneGruppo = value
            End Set
        End Property

        Public Overrides Sub ReadXml(reader As System.Xml.XmlReader)
            ' The attribute is read while the reader is still on the group's element, before the
            ' base class consumes its content. A missing attribute gives Nothing.
            DescrizioneGruppo = reader.GetAttribute("Descrizione")
            MyBase.ReadXml(reader)
        End Sub
        Public Overrides Sub WriteXml(writer As System.Xml.XmlWriter)
            ' The attribute is written before the base class writes child content, as XmlWriter
            ' requires. An empty description is omitted and reads back as Nothing.
            If Not String.IsNullOrEmpty(DescrizioneGruppo) Then writer.WriteAttributeString("Descrizione", DescrizioneGruppo)
            MyBase.WriteXml(writer)
        End Sub

    End Class
    ''' <summary>
    ''' Leaf value of one parameter; both of its strings default to "".
    ''' </summary>
    Public Class MetaDatiItems
        Inherits SerializableData
        Private _Valore As String = ""
        Private _Descrizione As String = ""

        Public Property Descrizione As String
            Get
                Return _Descrizione
            End Get
            Set(value As String)
                _Descrizione = value
            End Set
        End Property
        Public Property Valore As String
            Get
                Return _Valore
            End Get
            Set(value As String)
                _Valore = value
            End Set
        End Property

    End Class


End Class
#End Region
