''' <summary>
''' Relays application-wide notifications between otherwise unrelated parts of the program through
''' Shared events, each paired with a Shared raise method that forwards its arguments unchanged.
''' Code that changes data calls a raise method, and every handler registered on the matching event
''' runs synchronously on the raiser's thread, in the order the handlers were added, before the
''' raise method returns. The Refresh event carries a record guid and a category from the enum, so
''' one subscription can filter many kinds of change. Raising an event with no registered handlers
''' does nothing.
''' </summary>
Public Class GlobalEvents

    ''' <summary>
    ''' Holds the single instance, created on the first read of Instance; the events are Shared, so
    ''' handlers attach with AddHandler on the class without going through this object.
    ''' </summary>
    Private Shared _Instance As GlobalEvents

    ''' <summary>
    ''' Private, so Instance is the only way to obtain an object of this class.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared ReadOnly Property Instance As GlobalEvents
        Get
            If _Instance Is Nothing Then
                _Instance = New GlobalEvents
            End If
            Return _Instance
        End Get
    End Property

#Region "Enums"
    Public Enum EnumTipoMessaggioRefresh
        Anagrafica
        Medico
        Esenzioni
        PianoTerapeutico
        CodaDiStampa
        Farmaci
        Parafarmaci
        Omeopatici
        ElementoMultimediale
        CambioStatoIntegrazione
        Appuntamento
        Ricovero
    End Enum

#End Region

#Region "Refresh"
    Public Shared Event Refresh(rowguidRecord As Guid, type As EnumTipoMessaggioRefresh, rowguidPaziente As Guid?, descrizioneEvento As String)

    ''' <summary>
    ''' An omitted patient guid reaches handlers as a Nullable with no value, and an omitted
    ''' description as Nothing, so handlers must check before reading them.
    ''' </summary>
    Public Shared Sub raiseRefresh(rowguidRecord As Guid, type As EnumTipoMessaggioRefresh, Optional rowguidPaziente As Guid? = Nothing, Optional descrizioneEvento As String = Nothing)
        RaiseEvent Refresh(rowguidRecord, type, rowguidPaziente, descrizioneEvento)
    End Sub

#End Region

#Region "esenzioniPazienteAggiornate"
    Public Shared Event esenzioniPazienteAggiornateEvn(rowguidPaziente As Guid)

    Public Shared Sub raiseEsenzioniPazienteAggiornate(rowguidPaziente As Guid)
        RaiseEvent esenzioniPazienteAggiornateEvn(rowguidPaziente)
    End Sub

#End Region

#Region "parametriModificati"
    Public Shared Event parametriModificati()

    Public Shared Sub raiseParametriModificati()
        RaiseEvent parametriModificati()
    End Sub

#End Region

#Region "titolare_DatiAggiornati"
    Public Shared Event titolare_DatiAggiornati(dati_titolare As Data_Titolare, connesso As Boolean)

    Public Shared Sub raise_titolare_DatiAggiornati(dati_titolare As Data_Titolare, connesso As Boolean)
        RaiseEvent titolare_DatiAggiornati(dati_titolare, connesso)
    End Sub

#End Region

#Region "allegatoRiferimentoRimosso"
    Public Shared Event allegatoRiferimentoRimosso()

    Public Shared Sub raise_allegatoRiferimentoRimosso()
        RaiseEvent allegatoRiferimentoRimosso()
    End Sub

#End Region

#Region "Status"

    Public Shared Event globalStatusWait()
    Public Shared Sub raiseGlobalStatusWait()
        RaiseEvent globalStatusWait()
    End Sub

    Public Shared Event globalStatusOn()
    Public Shared Sub raiseGlobalStatusOn()
        RaiseEvent globalStatusOn()
    End Sub
#End Region

#Region "tagUpdated"

    Public Shared Event tagUpdated(guid_paziente As Guid)
    Public Shared Sub raiseTagUpdated(guid_paziente As Guid)
        RaiseEvent tagUpdated(guid_paziente)
    End Sub

    Public Shared Event tagDefinitionUpdated(visibile_in_prescrizione As Boolean)
    Public Shared Sub raiseTagDefinitionUpdated(visibile_in_prescrizione As Boolean)
        RaiseEvent tagDefinitionUpdated(visibile_in_prescrizione)
    End Sub
#End Region

#Region "Operatori"
    Public Shared Event UserLoggedIn(ByRef utente As Record_Utenti)
    ''' <summary>
    ''' Both the raise method and the event take the user record ByRef, so a handler that assigns a
    ''' new record to the parameter replaces the variable the caller passed in.
    ''' </summary>
    Public Shared Sub raiseUserLoggedIn(ByRef utente As Record_Utenti)
        RaiseEvent UserLoggedIn(utente)
    End Sub

    Public Shared Event UserLoggedOut()
    Public Shared Sub raiseUserLoggedOut()
        RaiseEvent UserLoggedOut()
    End Sub

#End Region

#Region "skipSettings"

    Public Shared Event skipSettingsUpdate(messageID As SkippableMessages.skipMsgID, guid_paziente As Guid)
    Public Shared Sub raise_skipSettingsUpdate(messageID As SkippableMessages.skipMsgID, guid_paziente As Guid)
        RaiseEvent skipSettingsUpdate(messageID, guid_paziente)
    End Sub
#End Region

End Class
