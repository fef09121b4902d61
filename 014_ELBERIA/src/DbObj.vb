''' <summary>
''' Gives 35 named areas, from Dati_Anagrafici to Monitoraggio_Diabete, the fixed integer codes 0
''' through 34 with no gaps. Each value is written out, so reordering the members does not change
''' any code that has already been stored or compared.
''' </summary>
Public Enum DbObj As Integer
    Dati_Anagrafici = 0
    Dati_Amministrativi = 1
    Famiglia = 2
    Ricoveri = 3
    Anamnesi = 4
    Problemi = 5
    Vaccinazioni = 6
    Schede_Geriatriche = 7
    Diario_Visite = 8
    Monitoraggio = 9
    Bacheca_Annotazioni = 10
    Terapia = 11
    Ricette_Precedenti = 12
    Protocolli_Farmaci = 13
    Esami_Laboratorio = 14
    Altri_Esami = 15
    Esiti_Esami_Laboratorio = 16
    Esiti_Altri_Esami = 17
    Protocolli_Esami = 18
    Certificati_INPS = 19
    Altri_Certificati = 20
    Fatture = 21
    Esenzioni = 22
    Promemoria = 23
    Contatti = 24
    Agenda = 25
    Prestazioni_Extra = 26
    Menu_Strumenti = 27
    Eventi = 28
    Quadro_Sintetico = 29
    Menu_Configura = 30
    Menu_Attivita = 31
    Elenco_Assistiti = 32
    Documenti_Allegati = 33
    Monitoraggio_Diabete = 34
End Enum
