Imports System.Reflection

''' <summary>
''' "Do not show again" choices are stored in two places: as seltaren_settings rows whose oggetto is
''' skipMsgPrefix plus the message ID, or in the session dictionary.
''' </summary>
Public Class SkippableMessages
    ''' <summary>
    ''' Example: the ID "SkipBox_Warning" is stored as oggetto "skpMsg_SkipBox_Warning". UpdateNet
    ''' and Delete strip this prefix to find the ID again.
    ''' </summary>
    Public Const skipMsgPrefix As String = "skpMsg_"

    ''' <summary>
    ''' Determina se un messaggio è skippabile oppure no e, se lo è, restituisce il valore precedentemente assegnato
    ''' </summary>
    ''' <returns>Il valore assegnato se il messaggio è skippabile, Nothing altrimenti</returns>
    ''' <remarks>Il messaggio è considerato skippabile se c'è nei settings globali (scelta fatta per tutti i pazienti) oppure se c'è una configurazione specifica per il paziente passato come input</remarks>
    Public Shared Function isMessageSkippable(ByRef messageID As skipMsgID, ByRef oGB As Data_Global, Optional paziente As Record_Assistito_Anagrafica = Nothing) As String
        'precedenza diversa da quella al momento definita nelle impostazioni in quanto il paziente ha maggiore priorità della configurazione generale
        'però devo entrare per forza nel setting globale in quanto per il paziente non c'è la possibilità di disattivazione del messaggio da parte dell'utente
        Dim value_globale As String = Record_Settings.readValueByTipo(skipMsgPrefix & messageID.ID, Guid.Empty, oGB.MyDB, Nothing)
        ' The lookup order is: patient database row, then global database row, then session
        ' dictionary. The first non-Nothing value wins.
        If value_globale IsNot Nothing AndAlso paziente Is Nothing Then
            Return value_globale
        End If

        If Not paziente Is Nothing Then
            Dim value_paziente As String = Record_Settings.readValueByTipo(skipMsgPrefix & messageID.ID, paziente.rowguid, oGB.MyDB, Nothing)
            If value_paziente IsNot Nothing Then
                Return value_paziente
            End If

        End If
        If value_globale IsNot Nothing Then
            Return value_globale
        Else
            ' When a patient is passed, only the patient-specific session key is checked.
            If [Global].MessaggiDaNonMostrareInSessione IsNot Nothing Then
                Dim key As String = skipMsgPrefix & messageID.ID
                If paziente IsNot Nothing Then
                    key = key & "_" & paziente.rowguid.ToString
                End If
                If [Global].MessaggiDaNonMostrareInSessione.ContainsKey(key) Then
                    ' Session values are stored as Integer and returned as their string form.
                    Return CStr(CInt([Global].MessaggiDaNonMostrareInSessione(key)))
                End If
            End If

            ' Nothing means no choice was recorded, so the message should be shown.
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Imposta un messaggio come skippabile
    ''' </summary>
    ''' <param name="paziente">Il paziente relativo al messaggio, nothing se la configurazione è a livello globale</param>
    ''' <returns>Una stringa vuota se non ci sono errori, altrimenti il messaggio di errore</returns>
    ''' <remarks>Null è già occupato dal messaggio e -1 da Abort</remarks>
    Public Shared Function setMessageAsSkipped(value As String, ByRef messageID As skipMsgID, ByRef oGB As Data_Global, Optional paziente As Record_Assistito_Anagrafica = Nothing) As String
        ' With no patient the choice is saved as the global row and applies to every patient.
        If paziente Is Nothing Then
            Return Record_Settings.setValueByTipo(value, skipMsgPrefix & messageID.ID, Guid.Empty, GB.MyDB)
        Else
            Return Record_Settings.setValueByTipo(value, skipMsgPrefix & messageID.ID, paziente.rowguid, GB.MyDB)
        End If
    End Function

    ''' <summary>
    ''' The key must be built the same way as in isMessageSkippable, or the choice is never found.
    ''' An existing entry for the same key is overwritten.
    ''' </summary>
    Public Shared Function setMessageAsSkippedForSession(value As String, ByRef messageID As skipMsgID, Optional paziente As Record_Assistito_Anagrafica = Nothing) As Boolean
        Try
            Dim key As String = skipMsgPrefix & messageID.ID
            If paziente IsNot Nothing Then
                key = key & "_" & paziente.rowguid.ToString
            End If
            ' CInt throws on non-numeric text. That case is logged and returns False.
            MessaggiDaNonMostrareInSessione(key) = CInt(value)

            Return True
        Catch ex As Exception
            [Global].LogApplicativo.Error("Impossibile settare il messaggio " & messageID.ID & " come skippabile in questa sessione", ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rimuove le impostazioni della possibilità di skippare un messaggio
    ''' </summary>
    ''' <param name="messageID">Id del messaggio da riabilitare</param>
    ''' <param name="oGB">Dati globali della sessione</param>
    ''' <param name="paziente">Il paziente per il quale riabilitare il messaggio, nothing se il messaggio non è collegato ad un paziente</param>
    ''' <returns>Codice di ritorno delle operazioni sul db</returns>
    Public Shared Function removeMessageSkipSettings(ByRef messageID As skipMsgID, ByRef oGB As Data_Global, Optional paziente As Record_Assistito_Anagrafica = Nothing) As String
        Dim settaggio As Record_Settings = New Record_Settings()
        ' With no patient only the global row is removed. Patient rows and session entries stay.
        If paziente Is Nothing Then
            settaggio.ReadByTipo(skipMsgPrefix & messageID.ID, GB.MyDB)
        Else
            settaggio.ReadByTipo(skipMsgPrefix & messageID.ID, paziente.rowguid, GB.MyDB)
        End If
        If settaggio.rc = "OK" Then
            settaggio.Delete(oGB.MyDB)
        End If

        ' The rc is "NF" if nothing was found, otherwise the rc from Delete.
        Return settaggio.rc
    End Function

    ''' <summary>
    ''' Tabella contenente i codici identificativi dei messaggi
    ''' </summary>
    Public Structure skipMsgIDs
        ''' <summary>
        ''' getByName finds these by reflection, so every public field of this structure must be a
        ''' skipMsgID, or the CType in getByName throws.
        ''' </summary>
        Public Shared SkipBox_Warning As New skipMsgID("SkipBox_Warning", "Mostra le istruzioni per riabilitare i messaggi disabilitati")
        Public Shared Appropriatezza_Prescrittiva As New skipMsgID("Appropriatezza_Prescrittiva", "Decreto Lorenzin per l'appopriatezza prescrittiva")
        Public Shared ReadOnly Property esz_xxx(codice_esenzione As String) As skipMsgID
            Get
                ' A new instance is built on each call, with its ID in the form "esz_" plus the
                ' code.
                Return New skipMsgID("esz_" & codice_esenzione, String.Format("Associazione automatica dell'esenzione {0} per fascia d'età", codice_esenzione))
            End Get
        End Property

        Public Shared Function getByName(ID As String) As skipMsgID
            ' The match is case-insensitive and the code is upper-cased. Example: "esz_abc" gives
            ' ID "esz_ABC".
            If ID.ToUpper.StartsWith("ESZ_") Then
                Return esz_xxx(ID.ToUpper.Replace("ESZ_", ""))
            End If

            ' GetFields returns only fields, so esz_xxx is never matched here.
            Dim fieldInfos() As FieldInfo = GetType(skipMsgIDs).GetFields
            Dim campo As FieldInfo = Nothing
            If fieldInfos IsNot Nothing Then
                campo = fieldInfos.Where(Function(x) CType(x.GetValue(New skipMsgIDs), skipMsgID).ID.ToUpper = ID.ToUpper).ElementAtOrDefault(0)
            End If
            If campo IsNot Nothing Then
                Return CType(campo.GetValue(New skipMsgIDs), skipMsgID)
            Else
                ' Unknown IDs never return Nothing. They get a placeholder description instead.
                Return New skipMsgID(ID, String.Format("Impostazione {0} sconosciuta", ID))
            End If
        End Function

    End Structure

    Public Structure skipMsgID
        Public ID As String ' = "SkipBox_Warning" identificativo univoco da accodare a "skpMsg_" per poter fare la ricerca nelle impostazioni
        Public MessaggioConfigurazione As String ' = "Mostra le istruzioni per riabilitare i messaggi disabilitati" utilizzata nella sezione delle impostazioni generali
        Public Sub New(codice As String, descrizione As String)
            Me.ID = codice
            Me.MessaggioConfigurazione = descrizione
        End Sub
    End Structure
End Class
