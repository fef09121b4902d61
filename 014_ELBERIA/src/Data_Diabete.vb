''' <summary>
''' Holds one diabetes patient record as a tree of objects with public fields, inheriting
''' SerializableData, with nested classes grouping registry data, visit data, monitoring values,
''' family history, therapy and one section per complication or test. Every group field is created
''' with the record, so callers can write into any group without a null check. Several list-like
''' arrays start at zero length, and the Add_ methods grow theirs one slot at a time with ReDim
''' Preserve. Complication sections pair a Dati_Patologia summary with Dati_Esame rows whose order
''' the constructors fix, usually a test followed by its Note row. A second, flat class keeps
''' another record layout in single fields.
''' </summary>
Public Class Data_Diabete
    Inherits SerializableData

    ''' <summary>
    ''' Declared as String but initialised with the number 0, which Visual Basic converts, so the
    ''' field starts as the text "0" rather than Nothing.
    ''' </summary>
    Public Numero As String = 0

    Public Tipo_Referto As String = ""

    ''' <summary>
    ''' Each group is created here, before the constructor body runs, so fields such as
    ''' Assistito.Data_Nascita can be written at once, as New does.
    ''' </summary>
    Public Assistito As New Dati_Anagrafici
    Public Visita As New Dati_Visita
    Public Monitoraggio As New Dati_Monitoraggio
    Public Anamnesi_Familiare As New Dati_Anamnesi_Familiare

    Public Terapia_Esordio As New Dati_Terapia_Esordio
    Public Terapia_Attuale As New Dati_Terapia_Attuale
    ''' <summary>
    ''' Bound 12 gives 13 slots, indexes 0 to 12; the elements are not created here, so each stays
    ''' Nothing until a caller assigns a Tipo_Terapia.
    ''' </summary>
    Public Terapia_Farmacologica(12) As Tipo_Terapia

    ''' <summary>
    ''' One slot of Terapia_Farmacologica: a class label, a presence value kept as text, and a date.
    ''' </summary>
    Public Class Tipo_Terapia
        Public classe As String
        Public presente As String
        Public data As Date
    End Class

    ''' <summary>
    ''' A bound of -1 makes a zero-length array rather than Nothing, so Length reads 0 and loops
    ''' over it run zero times before any entry is added.
    ''' </summary>
    Public Anamnesi_Patologica(-1) As Problema
    Public Terapia(-1) As Farmaco

    Public Neuropatia As New Dati_Neuropatia
    Public Retinopatia As New Dati_Retinopatia
    Public Nefropatia As New Dati_Nefropatia
    Public Piede_Destro As New Dati_Piede_Destro
    Public Piede_Sinistro As New Dati_Piede_Sinistro
    Public Cardiopatia As New Dati_Cardiopatia
    Public Vasculopatia_Periferica As New Dati_Vasculopatia_Periferica
    Public Vasculopatia_Cerebrale As New Dati_Vasculopatia_Cerebrale
    Public Riflessi As New Dati_Riflessi
    Public Polsi As New Dati_Polsi
    Public Macroangiopatia As New Dati_Macroangiopatia
    Public Ipertensione As New Dati_Ipertensione
    Public Ipercolesterolomia As New Dati_Ipercolesterolomia
    Public Ipertrigliceridemia As New Dati_Ipertrigliceridemia
    Public Iperuricemia As New Dati_Iperuricemia
    Public Anticoagulante As New Dati_Anticoagulante
    Public Dislipidemia As New Dati_Dislipidemia
    Public Esami_Laboratorio As New Dati_Esami_Laboratorio
    Public Fondus_Oculi As New Dati_Fondus_Oculi
    Public ECG As New Dati_ECG
    Public Educazione As New Dati_Educazione

    Public Sub New()
        ' The string is converted to Date; with day and month both 01 it gives the same value
        ' whatever date order the culture uses, and it leaves these registry dates at a fixed
        ' far-past value instead of the Date default.
        Assistito.Data_Iscrizione = "01/01/1800"
        Assistito.Data_Nascita = "01/01/1800"
        Assistito.Data_Revoca = "01/01/1800"
        Assistito.Data_Consenso = "01/01/1800"
        Visita.Data_Inizio_Gestione = "01/01/1800"
        ' Today carries no time part, so report and visit dates start as midnight of the current
        ' day.
        Visita.Data_Referto = Today
        Visita.Data_Visita = Today
        ' Starts as an empty string instead of Nothing, unlike the other text fields of Visita.
        Visita.Codice_Referto = ""
    End Sub

    ''' <summary>
    ''' Entry type for Anamnesi_Patologica: one problem with its class, name, icd9 code and date.
    ''' </summary>
    Public Class Problema
        Public classe As String
        Public nome As String
        Public icd9 As String
        Public data As Date
    End Class

    ''' <summary>
    ''' Entry type for Terapia: one medicine with its aic and atc codes, dosage text and date.
    ''' </summary>
    Public Class Farmaco
        Public classe As String
        Public nome As String
        Public aic As String
        Public atc As String
        Public posologia As String
        Public data As Date
    End Class

    ''' <summary>
    ''' The constructor stores the array reference it is given, so later changes a caller makes to
    ''' that array show through icd9.
    ''' </summary>
    Public Class Tipo_Problema
        Public nome As String
        Public icd9() As String
        Public Sub New(ByVal myNome As String, ByVal myIcd9() As String)
            nome = myNome
            icd9 = myIcd9
        End Sub
    End Class

    ''' <summary>
    ''' Summary row for one condition; it shares its first fields with Dati_Esame but ends with a
    ''' free Note, where an exam row has Flag and Riferimento instead.
    ''' </summary>
    Public Class Dati_Patologia
        Public Item, Type, Code, Text As String
        Public system As String
        Public Result, Units As String
        Public Data As Date
        Public Mode As String
        Public Note As String
    End Class

    Public Class Dati_Esame
        Public Item, Type, Code, Text As String
        Public system As String
        Public Result, Units As String
        Public Data As Date
        Public Mode As String
        Public Flag As String
        Public Riferimento As String
    End Class

    ''' <summary>
    ''' All fields are plain strings with no dates, and there is no constructor, so each starts as
    ''' Nothing.
    ''' </summary>
    Public Class Dati_Educazione
        Public Educazione As String
        Public Questionari As String
        Public Alimentare As String
        Public Insulina As String
        Public Diabete As String
        Public Controllo As String
        Public Stili As String
        Public Altro As String
    End Class

    ''' <summary>
    ''' Only the three dates are typed Date; codes, names and tax codes of both doctors are kept as
    ''' text.
    ''' </summary>
    Public Class Dati_Visita
        Public Data_Referto As Date
        Public Codice_Referto As String
        Public Cognome_Medico_Compilatore As String
        Public Nome_Medico_Compilatore As String
        Public Codice_Fiscale_Medico_Compilatore As String
        Public Tipo_Medico As String
        Public Centro_Diabetologico As String
        Public Tipo_Assistito As String
        Public Data_Inizio_Gestione As Date
        Public Tipo_Gestione As String
        Public Cognome_Medico_Base As String
        Public Nome_Medico_Base As String
        Public Codice_Fiscale_Medico_Base As String
        Public Codice_Regionale_Medico_Base As String
        Public Tipo_Visita As String
        Public Data_Visita As Date
        Public Motivo_Visita As String
    End Class

    Public Class Dati_Anagrafici
        Public Cognome As String
        Public Nome As String
        Public Comune_Nascita As String
        Public Provincia_Nascita As String
        Public Data_Nascita As Date
        Public Sesso As String
        Public Cittadinanza As String
        Public Indirizzo_Residenza As String
        Public Comune_Residenza As String
        Public Cap_Residenza As String
        Public Provincia_Residenza As String
        Public Telefono_Residenza As String
        Public Indirizzo_Domicilio As String
        Public Comune_Domicilio As String
        Public Cap_Domicilio As String
        Public Provincia_Domicilio As String
        Public Telefono_Domicilio As String
        Public Codice_Fiscale As String
        Public Numero_Libretto As String
        Public Stato_Civile As String
        Public ASL_Appartenenza As String
        Public ASL_Assistenza As String
        Public Codice_ASL_Appartenenza As String
        Public Codice_ASL_Assistenza As String
        Public Data_Iscrizione As Date
        Public Data_Revoca As Date
        Public Motivo_Revoca As String
        Public Data_Consenso As Date
    End Class

    ''' <summary>
    ''' Most values are kept as String and paired with their own _Data field, so a reading and the
    ''' day it refers to are set separately; Anno_Esordio, Fumatore_Inizio and Fumatore_Fine have no
    ''' date companion.
    ''' </summary>
    Public Class Dati_Monitoraggio
        Public Mobilita_Assistito As String
        Public Tipo_Diabete As String
        Public Anno_Esordio As String
        Public Insulino_Trattato As String
        Public Insulino_Trattato_Data As Date
        Public Altezza As String
        Public Altezza_Data As Date
        Public Peso As String
        Public Peso_Data As Date
        Public BMI As String
        Public BMI_Data As Date
        Public Circonferenza_Addome As String
        Public Circonferenza_Addome_Data As Date
        Public Pressione_Sistolica As String
        Public Pressione_Sistolica_Data As Date
        Public Pressione_Distolica As String
        Public Pressione_Distolica_Data As Date
        Public Frequenza_Cardiaca As String
        Public Frequenza_Cardiaca_Data As Date
        Public Fumatore As String
        Public Fumatore_Data As Date
        Public Fumatore_Inizio As String
        Public Fumatore_Fine As String
        Public Numero_Sigarette As String
        Public Numero_Sigarette_data As Date
        Public Alcolici As String
        Public Alcolici_Data As Date
        Public Alcolici_Die As String
        Public Alcolici_Die_Data As Date
        Public Attivita_Fisica As String
        Public Attivita_Fisica_Data As Date
    End Class

    ''' <summary>
    ''' Every flag here is a String paired with a Date of the same name plus _Data.
    ''' </summary>
    Public Class Dati_Anamnesi_Familiare
        Public Ipertensione As String
        Public Ipertensione_Data As Date
        Public Diabete As String
        Public Diabete_Data As Date
        Public Obesita As String
        Public Obesita_Data As Date
        Public Dislipidemia As String
        Public Dislipidemia_Data As Date
        Public Malattie_CV As String
        Public Malattie_CV_Data As Date
        Public Altra As String
        Public Altra_Data As Date
    End Class

    Public Class Dati_Terapia_Esordio
        Public Dieta As String
        Public Dieta_Data As Date
        Public Ipoglicemizzanti As String
        Public Ipoglicemizzanti_Data As Date
        Public Insulina As String
        Public Insulina_Data As Date
        Public Nessuna As String
        Public Nessuna_Data As Date
        Public Altro As String
        Public Altro_Data As Date
    End Class

    ''' <summary>
    ''' Same flag and _Data pairing as Dati_Terapia_Esordio, over ten therapy kinds.
    ''' </summary>
    Public Class Dati_Terapia_Attuale
        Public Dieta As String
        Public Dieta_Data As Date
        Public Insulina As String
        Public Insulina_Data As Date
        Public Biguanidi As String
        Public Biguanidi_Data As Date
        Public Solfaniluree As String
        Public Solfaniluree_Data As Date
        Public Associazione As String
        Public Associazione_Data As Date
        Public Inibitori As String
        Public Inibitori_Data As Date
        Public Glitazonici As String
        Public Glitazonici_Data As Date
        Public Microinfusori As String
        Public Microinfusori_Data As Date
        Public Ipoorali As String
        Public Ipoorali_Data As Date
        Public Altro As String
        Public Altro_Data As Date
    End Class

    ''' <summary>
    ''' Section pattern used by the complication classes: a Patologia row with a fixed Item label
    ''' and Type "ST", and an Esami array whose constructor fills every slot, so no index is left
    ''' Nothing.
    ''' </summary>
    Public Class Dati_Neuropatia
        ''' <summary>
        ''' Field initialisers run before the constructor body, so Patologia already exists when New
        ''' fills the exams.
        ''' </summary>
        Public Patologia As New Dati_Patologia With {.Item = "Neuropatia diabetica", .Type = "ST"}
        ''' <summary>
        ''' Bound 5 gives six rows; each even index holds a test and the next odd index its Note
        ''' row, so index 2k+1 belongs to the test at 2k.
        ''' </summary>
        Public Esami(5) As Dati_Esame
        Sub New()
            Esami(0) = New Dati_Esame With {.Item = "Test sensibilità periferica", .Type = "ST"}
            Esami(1) = New Dati_Esame With {.Item = "Test sensibilità periferica - Note", .Type = "ST"}
            Esami(2) = New Dati_Esame With {.Item = "Test Cardivascolari", .Type = "ST"}
            Esami(3) = New Dati_Esame With {.Item = "Test Cardivascolari - Note", .Type = "ST"}
            Esami(4) = New Dati_Esame With {.Item = "EMG (Elettromiografia)", .Type = "ST"}
            Esami(5) = New Dati_Esame With {.Item = "EMG (Elettromiografia) - Note", .Type = "ST"}
        End Sub
    End Class

    ''' <summary>
    ''' Same six-row test and Note layout as Dati_Neuropatia, for three eye examinations.
    ''' </summary>
    Public Class Dati_Retinopatia
        Public Patologia As New Dati_Patologia With {.Item = "Retinopatia diabetica", .Type = "ST"}
        Public Esami(5) As Dati_Esame
        Sub New()
            Esami(0) = New Dati_Esame With {.Item = "Oftalmoscopia diretta", .Type = "ST"}
            Esami(1) = New Dati_Esame With {.Item = "Oftalmoscopia diretta - Note", .Type = "ST"}
            Esami(2) = New Dati_Esame With {.Item = "Retinografia", .Type = "ST"}
            Esami(3) = New Dati_Esame With {.Item = "Retinografia - Note", .Type = "ST"}
            Esami(4) = New Dati_Esame With {.Item = "Fluoroangiografia", .Type = "ST"}
            Esami(5) = New Dati_Esame With {.Item = "Fluoroangiografia - Note", .Type = "ST"}
        End Sub
    End Class

    ''' <summary>
    ''' Has only the labelled Patologia row; Esami is zero-length and the empty constructor adds
    ''' nothing, so code reading exams here sees Length 0.
    ''' </summary>
    Public Class Dati_Nefropatia
        Public Patologia As New Dati_Patologia With {.Item = "Nefropatia diabetica", .Type = "ST"}
        Public Esami(-1) As Dati_Esame
        Sub New()
        End Sub
    End Class

    Public Class Dati_Piede_Destro
        Public Patologia As New Dati_Patologia With {.Item = "Piede destro", .Type = "ST"}
        Public Esami(-1) As Dati_Esame
        Sub New()
        End Sub
    End Class

    Public Class Dati_Piede_Sinistro
        Public Patologia As New Dati_Patologia With {.Item = "Piede sinistro", .Type = "ST"}
        Public Esami(-1) As Dati_Esame
        Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Here both Patologia and Esami are arrays that the constructor sizes and the Add_ methods
    ''' extend, so this section can hold several condition rows and an open-ended exam list.
    ''' </summary>
    Public Class Dati_Cardiopatia
        Public Patologia() As Dati_Patologia
        Public Esami() As Dati_Esame
        Public Sub Add_Patologia()
            ' ReDim Preserve to the current Length adds exactly one slot: with one row, Length 1
            ' becomes upper bound 1, so Length 2, and the new row goes to index 1 while existing
            ' rows keep their objects.
            ReDim Preserve Patologia(Patologia.Length)
            Patologia(Patologia.Length - 1) = New Dati_Patologia With {.Item = "Cardiopatia", .Type = "ST"}
        End Sub
        Public Sub Add_Esame()
            ' Same one-slot growth as Add_Patologia; the new exam gets Type "ST" but no Item, so
            ' the caller must set its label.
            ReDim Preserve Esami(Esami.Length)
            Esami(Esami.Length - 1) = New Dati_Esame With {.Type = "ST"}
        End Sub
        Sub New()
            ' Starts with a single condition row at index 0, labelled the same way Add_Patologia
            ' labels new rows.
            ReDim Patologia(0)
            Patologia(0) = New Dati_Patologia With {.Item = "Cardiopatia", .Type = "ST"}
            ' Ten exam slots, indexes 0 to 9.
            ReDim Esami(9)
            Dim c As Integer
            ' The loop makes every slot non-Nothing first; the assignments below then replace each
            ' of the ten slots with a new row.
            For c = 0 To 9
                Esami(c) = New Dati_Esame With {.Type = "ST"}
            Next
            ' Indexes 0 to 7 hold four test and Note pairs in the even-odd layout of the other
            ' sections.
            Esami(0) = New Dati_Esame With {.Item = "Holter pressorio", .Type = "ST"}
            Esami(1) = New Dati_Esame With {.Item = "Holter pressorio - Note", .Type = "ST"}
            Esami(2) = New Dati_Esame With {.Item = "Ecocardiografia", .Type = "ST"}
            Esami(3) = New Dati_Esame With {.Item = "Ecocardiografia - Note", .Type = "ST"}
            Esami(4) = New Dati_Esame With {.Item = "Test da sforzo", .Type = "ST"}
            Esami(5) = New Dati_Esame With {.Item = "Test da sforzo - Note", .Type = "ST"}
            Esami(6) = New Dati_Esame With {.Item = "Coronografia", .Type = "ST"}
            Esami(7) = New Dati_Esame With {.Item = "Coronografia - Note", .Type = "ST"}
            ' Index 8 has no Note companion, and index 9 has empty Item and Type rather than "ST",
            ' so code expecting "ST" on every row must allow for it.
            Esami(8) = New Dati_Esame With {.Item = "Autocontrollo pressorio", .Type = "ST"}
            Esami(9) = New Dati_Esame With {.Item = "", .Type = ""}
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as Dati_Nefropatia: one labelled row and a zero-length Esami array, as in both
    ''' feet, both vasculopathies, Riflessi and Polsi.
    ''' </summary>
    Public Class Dati_Vasculopatia_Periferica
        Public Patologia As New Dati_Patologia With {.Item = "Vasculopatia periferica", .Type = "ST"}
        Public Esami(-1) As Dati_Esame
        Sub New()
        End Sub
    End Class

    Public Class Dati_Vasculopatia_Cerebrale
        Public Patologia As New Dati_Patologia With {.Item = "Vasculopatia cerebrale", .Type = "ST"}
        Public Esami(-1) As Dati_Esame
        Sub New()
        End Sub
    End Class

    Public Class Dati_Riflessi
        Public Patologia As New Dati_Patologia With {.Item = "Riflessi", .Type = "ST"}
        Public Esami(-1) As Dati_Esame
        Sub New()
        End Sub
    End Class

    Public Class Dati_Polsi
        Public Patologia As New Dati_Patologia With {.Item = "Polsi", .Type = "ST"}
        Public Esami(-1) As Dati_Esame
        Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Three test and Note pairs in six slots, in the same even-odd layout as Dati_Neuropatia.
    ''' </summary>
    Public Class Dati_Macroangiopatia
        Public Patologia As New Dati_Patologia With {.Item = "Macroangiopatia", .Type = "ST"}
        Public Esami(5) As Dati_Esame
        Sub New()
            Esami(0) = New Dati_Esame With {.Item = "ABI (indice pressorio caviglia/braccio)", .Type = "ST"}
            Esami(1) = New Dati_Esame With {.Item = "ABI (indice pressorio caviglia/braccio) - Note", .Type = "ST"}
            Esami(2) = New Dati_Esame With {.Item = "Ecocolordoppler arti inferiori", .Type = "ST"}
            Esami(3) = New Dati_Esame With {.Item = "Ecocolordoppler arti inferiori - Note", .Type = "ST"}
            Esami(4) = New Dati_Esame With {.Item = "Arteriografia arti inferiori", .Type = "ST"}
            Esami(5) = New Dati_Esame With {.Item = "Arteriografia arti inferiori - Note", .Type = "ST"}
        End Sub
    End Class

    ''' <summary>
    ''' These risk-factor and therapy sections carry only a labelled Patologia row and no Esami
    ''' field at all, so code that walks sections cannot assume every one has exams.
    ''' </summary>
    Public Class Dati_Ipertensione
        Public Patologia As New Dati_Patologia With {.Item = "Ipertensione arteriosa", .Type = "ST"}
    End Class

    Public Class Dati_Ipercolesterolomia
        Public Patologia As New Dati_Patologia With {.Item = "Ipercolesterolomia", .Type = "ST"}
    End Class

    Public Class Dati_Ipertrigliceridemia
        Public Patologia As New Dati_Patologia With {.Item = "Ipertrigliceridemia", .Type = "ST"}
    End Class

    Public Class Dati_Iperuricemia
        Public Patologia As New Dati_Patologia With {.Item = "Iperuricemia: terapia", .Type = "ST"}
    End Class

    Public Class Dati_Dislipidemia
        Public Patologia As New Dati_Patologia With {.Item = "Dislipidemia: terapia", .Type = "ST"}
    End Class

    Public Class Dati_Anticoagulante
        Public Patologia As New Dati_Patologia With {.Item = "Terapia antiaggregante o anticoagulante", .Type = "ST"}
    End Class

    ''' <summary>
    ''' Patologia is created without Item or Type, so both stay Nothing, unlike the labelled
    ''' sections; only the two exam rows carry labels.
    ''' </summary>
    Public Class Dati_Fondus_Oculi
        Public Patologia As New Dati_Patologia
        Public Esami(1) As Dati_Esame
        Sub New()
            Esami(0) = New Dati_Esame With {.Item = "Fondus oculi (F.O.O.)", .Type = "ST"}
            Esami(1) = New Dati_Esame With {.Item = "Fondus oculi (F.O.O.) - Note", .Type = "ST"}
        End Sub
    End Class

    ''' <summary>
    ''' Same two-row layout as Dati_Fondus_Oculi, with an unlabelled Patologia.
    ''' </summary>
    Public Class Dati_ECG
        Public Patologia As New Dati_Patologia
        Public Esami(1) As Dati_Esame
        Sub New()
            Esami(0) = New Dati_Esame With {.Item = "E.C.G.", .Type = "ST"}
            ' This label ends in " - note" with a lower-case n, so matching Note rows on the exact
            ' " - Note" suffix used elsewhere does not find it.
            Esami(1) = New Dati_Esame With {.Item = "ECG - note", .Type = "ST"}
        End Sub
    End Class

    ''' <summary>
    ''' Starts with two rows and grows through Add_Esame, so its length depends on how many results
    ''' a caller has added.
    ''' </summary>
    Public Class Dati_Esami_Laboratorio
        Public Patologia As New Dati_Patologia
        Public Esami() As Dati_Esame
        ''' <summary>
        ''' Grows by one: from Length 2 the array is redimmed to upper bound 2, giving Length 3, and
        ''' the new row sits at index 2.
        ''' </summary>
        Public Sub Add_Esame()
            ReDim Preserve Esami(Esami.Length)
            Esami(Esami.Length - 1) = New Dati_Esame With {.Type = "ST"}
        End Sub
        Sub New()
            ' myChangeme sets the starting count; ReDim to myChangeme - 1 gives that many slots,
            ' here 2 at indexes 0 and 1.
            Dim myChangeme As Integer = 2
            ReDim Esami(myChangeme - 1)
            Dim c As Integer
            For c = 0 To (myChangeme - 1)
                ' These rows get no Item or Type, so both stay Nothing, while rows added later by
                ' Add_Esame get Type "ST".
                Esami(c) = New Dati_Esame
            Next
        End Sub
    End Class

End Class

''' <summary>
''' Flat record with one public field per value, no nested groups and no constructor, so every
''' String starts as Nothing, every Integer as 0 and every DateTime as DateTime.MinValue until a
''' caller sets it.
''' </summary>
Public Class Data_Diabete_SISS
    Inherits SerializableData

    Public codice_medico As String
    ''' <summary>
    ''' One of only three DateTime fields, with data_nascita and data_calcolo_rischio; every other
    ''' date-like value is not typed as a date.
    ''' </summary>
    Public data_rilevazione As DateTime
    Public tipo_rilevazione As String
    Public cod_ass As String
    Public cod_reg As String
    ''' <summary>
    ''' sesso, etnia, fumo and numero_elenco are the only Integer fields; all other values apart
    ''' from the three DateTime fields are kept as text, so any numeric parsing is left to the code
    ''' that reads them.
    ''' </summary>
    Public sesso As Integer
    Public etnia As Integer
    Public diabete_12mesi As String
    Public ipertensione_12mesi As String
    Public data_nascita As DateTime
    Public fumo As Integer
    Public eta_inizio As String
    Public quanti_fumo As String
    Public peso As String
    Public peso_ultimo_anno As String
    Public altezza As String
    Public altezza_ultimo_anno As String
    Public BMI As String
    Public BMI_ultimo_anno As String
    Public HB_glicata_numero As String
    Public HB_glicata As String
    Public PAS As String
    Public PAS_4mesi As String
    Public PAS_6mesi As String
    Public PAD As String
    Public PAD_4mesi As String
    Public PAD_6mesi As String
    Public n_accessi_mmg As String
    Public n_ricov_5anni As String
    Public n_ricov_1anno As String
    Public eventi_CV_anno As String
    Public RCCV_5anni As String
    Public data_calcolo_rischio As DateTime
    Public punteggio_calcolo_6mesi As String
    Public punteggio_calcolo_12mesi As String
    Public punteggio_calcolo_5anni As String
    Public punteggio_carta As String
    Public diabete_dieta As String
    Public diabete_farmaci As String
    Public diabete_ID As String
    Public angina_pectoris As String
    Public infarto_miocardico As String
    Public bypass As String
    Public angioplastica As String
    Public TIA As String
    Public ictus As String
    Public diabete As String
    Public dislipidemia As String
    Public eventi_CV As String
    Public ECG_3anni As String
    Public colesterolo_3anni As String
    Public HDL_3anni As String
    Public trigliceridi_3anni As String
    Public creatinina_3anni As String
    Public glicemia_3anni As String
    Public urine_3anni As String
    Public potassio_3anni As String
    Public diuretico As String
    Public betabloccante As String
    Public alfabloccante As String
    Public calcioantagonista As String
    Public ACE As String
    Public sartano As String
    Public clonidina As String
    Public statine As String
    Public betabloccante_diuretico As String
    Public ACE_diuretico As String
    Public sartano_diuretico As String
    Public glicemia As String
    Public glicemia_4mesi As String
    Public trigliceridi As String
    Public trigliceridi_4mesi As String
    Public colesteroloTOT As String
    Public colesteroloTOT_4mesi As String
    Public HDL As String
    Public HDL_4mesi As String
    Public LDL As String
    Public LDL_4mesi As String
    Public Colesterolo As String
    Public Creatinemia As String
    Public microalbuminuria As String
    Public fundus As String
    Public ECG As String
    Public Biguanide As String
    Public altri_ipoglicemizzanti As String
    Public insulina As String
    Public circonferenza_vita As String
    Public pressione_alterata As String
    Public omega3 As String
    Public antiaggregante As String
    Public eventi_CCV As String
    Public causeling As String
    Public aderente_terapia As String
    Public cognome As String
    Public nome As String
    Public libretto As String
    Public stato As String
    Public numero_elenco As Integer
End Class
