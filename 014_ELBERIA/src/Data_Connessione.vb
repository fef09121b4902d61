''' <summary>
''' Keeps connection settings for two SQL Server databases (fields ending Assistiti and fields
''' ending Tabelle) plus an attachment-access flag, and persists them through SerializableData.
''' Passwords stay decoded in memory: Save encodes them in place, writes the file, then decodes them
''' again, and each Load decodes right after reading. code and decode must use the same key and IV,
''' or saved passwords will not load back correctly.
''' </summary>
Public Class Data_Connessione

    Inherits SerializableData
    Public Provider_Assistiti As String
    Public DataSource_Assistiti As String
    Public InitialCatalog_Assistiti As String
    Public UserId_Assistiti As String
    Public Password_Assistiti As String

    Public Provider_Tabelle As String
    Public DataSource_Tabelle As String
    Public InitialCatalog_Tabelle As String
    Public UserId_Tabelle As String
    Public Password_Tabelle As String

    Public Accesso_Allegati As String

    Public Sub New()
        Dim cript As New Security
        Provider_Assistiti = "Microsoft SQL Server"
        ' The instance name is appended to the name of whatever machine runs the program, so the
        ' default points at a local server.
        DataSource_Assistiti = Environment.MachineName + "\CYSALIN"
        InitialCatalog_Assistiti = "assistiti"
        UserId_Assistiti = "sa"
        Password_Assistiti = cript.code("CHANGE_ME", True)

        Provider_Tabelle = "Microsoft SQL Server"
        DataSource_Tabelle = Environment.MachineName + "\CYSALIN"
        InitialCatalog_Tabelle = "prontuario"
        UserId_Tabelle = "sa"
        Password_Tabelle = cript.code("CHANGE_ME", True)

        Accesso_Allegati = "N"
    End Sub

    Public Overloads Function Save(ByVal fileName As String) As String
        Me.code()
        Try
            Return MyBase.Save(fileName, Nothing, True)
        Finally
            ' This runs even when the base Save throws, so the caller never keeps an object with
            ' its passwords still encoded.
            Me.decode()
        End Try
    End Function

    ''' <summary>
    ''' newType is not used: the type passed to the base is always Data_Connessione, and the result
    ''' is a new instance, not Me.
    ''' </summary>
    Public Overloads Function Load(ByVal fileName As String, ByVal newType As System.Type, ByRef errorMessage As String) As Data_Connessione
        Dim data As New Data_Connessione
        data = CType(MyBase.Load(fileName, data.GetType, errorMessage), Data_Connessione)
        ' If the base returns Nothing, decoding is skipped and Nothing reaches the caller.
        If Not IsNothing(data) Then data.decode()
        Return data
    End Function

    Public Overloads Function Load(ByVal fileName As String, ByRef errorMessage As String) As Data_Connessione
        Dim data As New Data_Connessione
        data = CType(MyBase.Load(fileName, data.GetType, errorMessage), Data_Connessione)
        If Not IsNothing(data) Then data.decode()
        Return data
    End Function

    Private Sub code()
        'Password
        Dim cript As New Security
        cript.defineKey("YOUR-16-CHAR-KEY", "YOUR-IV8")
        Me.Password_Assistiti = cript.code(Me.Password_Assistiti, True)
        Me.Password_Tabelle = cript.code(Me.Password_Tabelle, True)
        cript = Nothing
    End Sub

    Private Sub decode()
        'Password
        Dim cript As New Security
        cript.defineKey("YOUR-16-CHAR-KEY", "YOUR-IV8")
        Me.Password_Assistiti = cript.decode(Me.Password_Assistiti, True)
        Me.Password_Tabelle = cript.decode(Me.Password_Tabelle, True)
        cript = Nothing
    End Sub

End Class
