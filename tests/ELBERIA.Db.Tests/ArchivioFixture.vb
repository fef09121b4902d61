' Avvia il sostituto di SQL Server su una porta libera con i due archivi creati dagli script di
' 014_ELBERIA/src/Schema, scrive il file di connessione con Data_Connessione e apre i due database
' come fa il programma (Data_Global.apri_connessione_pazienti / apri_connessione_tabelle).
Public Class ArchivioFixture
    Implements IDisposable

    Public ReadOnly Server As SqlServerStandIn.Server
    Public ReadOnly Cartella As String
    Public ReadOnly FileConnessione As String
    Public ReadOnly Aperto As Boolean
    Public ReadOnly UtenteIniziale As TriState

    Public Sub New()
        Cartella = Path.Combine(Path.GetTempPath(), "elberia-db-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Cartella)
        ' il registro di Mono di questi test (archivio principale) resta nella cartella temporanea
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Cartella, "registry"))
        Dim schema As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema")
        Server = New SqlServerStandIn.Server(Path.Combine(Cartella, "data"))
        Server.Load("assistiti", Path.Combine(schema, "assistiti.sql"))
        Server.Load("prontuario", Path.Combine(schema, "prontuario.sql"))
        Server.Start(0)

        [Global].GB = New Data_Global
        [Global].GB.Init()
        [Global].GB.obj_Titolare = New Data_Titolare
        Dim conn As New Data_Connessione
        conn.DataSource_Assistiti = "127.0.0.1," & Server.Port
        conn.DataSource_Tabelle = "127.0.0.1," & Server.Port
        conn.Password_Assistiti = "standin"
        conn.Password_Tabelle = "standin"
        FileConnessione = Path.Combine(Cartella, "test.connessione.xml")
        conn.Save(FileConnessione)
        Aperto = GB.apri_connessione_pazienti(FileConnessione, GB) AndAlso GB.apri_connessione_tabelle(FileConnessione, GB)
        ' archivio nuovo e senza utenti: il titolare diventa proprietario e utente principale
        If Aperto Then UtenteIniziale = GB.MyDB.createDefaultUser()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If GB.MyDB IsNot Nothing Then GB.MyDB.close()
        If GB.MyTB IsNot Nothing Then GB.MyTB.close()
        Server.Stop()
        Try
            Directory.Delete(Cartella, True)
        Catch
        End Try
    End Sub
End Class
