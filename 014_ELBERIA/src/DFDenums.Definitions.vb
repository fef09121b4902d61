' Declares the DFDenums structure inside the shared Global module, grouping the enumerations and
' string constants used across the program: access-type rules, sex applicability, access type,
' usable priorities, metadata identifiers, deletion codes, database versions, form indexes and
' compilation mode. The two database version enums feed Release_DB_Assistiti and
' Release_DB_Prontuario, which take the largest member value as the target version. Adding a
' member with a higher number therefore raises that target. enTipoAccesso is turned into
' single-letter codes and back by ToStringCode and FromStringCode.
Partial Public Module [Global]

    Public Structure DFDenums

        ''' <summary>
        ''' Members are Forza_TipoAccesso 0, Obbligatorio 1, Non_Impostabile 2 and Non_Specificato
        ''' -1. An uninitialised field of this type therefore holds Forza_TipoAccesso, not
        ''' Non_Specificato.
        ''' </summary>
        Public Enum enObbligatorietaTipoAccesso
            Forza_TipoAccesso = 0
            Obbligatorio
            Non_Impostabile
            Non_Specificato = -1
        End Enum

        ''' <summary>
        ''' Members count from 0, so Entrambi is also the default value of an unset field.
        ''' </summary>
        Public Enum enApplicabilitaSesso
            Entrambi
            Maschi
            Femmine
        End Enum

        ''' <summary>
        ''' Non_Specificato is 0 and is the default. ToStringCode gives "P" for 1 and "S" for 2, and
        ''' "" for anything else.
        ''' </summary>
        Public Enum enTipoAccesso
            Non_Specificato = 0
            Prima_visita
            Successive
        End Enum


        ''' <summary>
        ''' Each value is a distinct power of two, so several can be combined with Or. For example,
        ''' Breve Or Programmata is 5. bitComp(5, Urgente) gives 5 And 2 = 0, which is False.
        ''' </summary>
        <Flags()>
        Public Enum enListaPrioritaUtilizzabile
            Nessuna = 0
            Breve = 1
            Urgente = 2
            Programmata = 4
            Differita = 8
        End Enum

        ''' <summary>
        ''' Numbering starts at 1 and runs without gaps to InibizioneDM = 17. Inserting a member
        ''' anywhere but the end renumbers every member after it.
        ''' </summary>
        Public Enum enMetadataID
            sTipoAccesso = 1
            nApplicazSesso
            lPNGLA
            ListaPriorita
            IgnoraCasellaAltro
            UnicaInRicetta
            SoloResidenti
            Conflitti
            PACC
            IndirizzoPrescrivibilita
            Suggerita
            ObbligatorietaTipoAccesso
            NumeroMaxPrestazioni
            Inclusioni
            PDTA
            NotePDTA
            InibizioneDM
        End Enum

        Public Structure Records

            ''' <summary>
            ''' Three-letter codes identifying the kind of deletion, kept as constants inside a
            ''' structure that has no instance fields.
            ''' </summary>
            Public Structure deletion_types
                Public Const syncronization_fix = "SYN"
                Public Const manual_user_deletion = "MAN"
                Public Const program_driven = "AUT"
                Public Const duplicate_removal_tool = "RDP"
                Public Const delete_after_export = "EXP"
                Public Const bulk_deletion = "BLK"
                Public Const temporary_PAS_patient = "PAS"
            End Structure

        End Structure

        Public Class DB

            ''' <summary>
            ''' Release_DB_Prontuario is the largest value here (13), not the last member's, so the
            ''' order of declaration does not matter.
            ''' </summary>
            Public Enum versioni_prontuario
                versione_base = 4
                versione_4_4_18_2 = 11
                versione_4_5_26_1 = 12
                versione_4_9_0_1 = 13
            End Enum
            ''' <summary>
            ''' Values jump from 25 to 95, and the largest (112) becomes Release_DB_Assistiti. A new
            ''' version needs a value above every existing one to become the target.
            ''' </summary>
            Public Enum versioni_assistiti
                versione_base = 25
                versione_4_5_22_1 = 95
                versione_4_5_22_4 = 96
                versione_4_5_26_1 = 97
                versione_4_5_27_3 = 98
                versione_4_5_28_1 = 99
                versione_4_5_28_4 = 100
                versione_4_6_1_1 = 101
                versione_4_6_2_1 = 102
                versione_4_6_3_11 = 103
                versione_4_6_4_1 = 104
                versione_4_6_5_1 = 105
                versione_4_6_7_5 = 106
                versione_4_6_9_1 = 107
                versione_4_6_10_1 = 108
                versione_4_7_0_1 = 109
                versione_4_9_0_1 = 110
                versione_4_10_0_1 = 111
                versione_4_11_0_1 = 112
            End Enum
            ''' <summary>
            ''' pazienti is 0 and prontuario is 1.
            ''' </summary>
            Public Enum tipo_database
                pazienti
                prontuario
            End Enum
        End Class

        ''' <summary>
        ''' Members without a value count up from the previous one. For example, DFDnet_Utenti =
        ''' 16 gives 17 and 18 to the next two, and JALNENORSole_SoleSaia = 30 runs up to 38.
        ''' Implicit members added before an explicit one can reach its number: two more after
        ''' JALNENORCoda_CodaStampa (28) would duplicate 30, and the compiler accepts that.
        ''' </summary>
        Public Enum FormIndexes
            ''' <summary>
            ''' This first member takes 0. Values 1 and 5 are unused, and the three Agenda members
            ''' take 2 to 4.
            ''' </summary>
            JALNENORTabelle_Tabelle
            JALNENORAgenda_Agenda = 2
            JALNENORAgenda_Rubrica
            JALNENORAgenda_Pazienti
            JALNENORSetup_Parametri = 6
            JALNENORSetup_ReportDisegna = 11
            JALNENORText_frmMDIParent = 13
            DFDnet_Utenti = 16
            JALNENORAssIdentificaCittadino_AssistitiIdentificaCittadino
            JALNENORAssElencoAssistiti_Elenco
            JALNENORFarmaci_AggiornaProntuario = 20
            JALNENORExtra_PrestazioniExtra = 23
            JALNENORStat_Statistiche
            JALNENORProntuario_Prontuario
            JALNENORFatture_Fatture
            JALNENORRicerche_Esami
            JALNENORCoda_CodaStampa
            JALNENORSole_SoleSaia = 30
            JALNENORSole_SoleSain
            JALNENORSole_SoleSarir
            JALNENORSole_SoleSarr
            JALNENORSole_SoleSarpe
            JALNENORStat_Query
            JALNENORSetup_Procedure
            JALNENORAgenda_ListaAttivita
            JALNENORAss_MonitoraggioCalcola
            JALNENORSole_SoleSarDiab = 41
            JALNENORDiabete_ProtocolliLombardia
            JALNENORDiabete_ProtocolliEmilia
            JALNENORDiabete_ProtocolliGeriatrica
            JALNENORUpdate_AutoUpdate
            JALNENORNet_StoricoVersioni
            JALNENORNet_News
            JALNENORStat_QueryComplessa
            JALNENORStat_QueryPredefinita = 50
            JALNENORNet_SoleSarvvaccinazioni
            JALNENORAssImmunizzazioni_SoleSatvpendenti
            JALNENORSole_SoleSarpef
            JALNENORNet_SoleSarpas
            JALNENORSole_SoleSATP
            JALNENORSole_SoleSATASS_SARASS
        End Enum

        ''' <summary>
        ''' dll_mode in Global.vb fixes this to ELBERIA_core.
        ''' </summary>
        Friend Enum Compilation_Mode
            ELBERIA
            ELBERIA_core
        End Enum
    End Structure

End Module
