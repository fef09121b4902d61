''' <summary>
''' Stores attachment files in a year and month folder tree and maps stored paths onto the
''' configured attachments folder. CopiaFile first calls CreaDirectory to create the year and month
''' subfolders of the target root. It then copies the source to the relative name built by NomeFile,
''' which is the row guid plus the source extension. Both read the clock separately, so folder names
''' follow the time of the copy. Failures show a message box and return "KO"; success returns "OK"
''' or the destination path.
''' </summary>
Public Class Allegati

    ''' <summary>
    ''' Builds a relative name: the year, then the zero-padded month (Right of "00" &amp; "3" gives
    ''' "03"), then the guid and the extension, with no leading separator.
    ''' </summary>
    Public Shared Function NomeFile(ByVal inpFile As String, ByVal rowguid As Guid) As String
        Dim anno As String = Now.Year.ToString
        Dim mese As String = Right("00" & Now.Month.ToString, 2)
        Dim nome As String = rowguid.ToString
        Dim posizione As Integer = inpFile.LastIndexOf(".")
        Dim estensione As String = ""
        ' Mid is 1-based, so starting at posizione + 1 keeps the dot: for C:\doc\a.pdf posizione
        ' is 8 and the extension is .pdf. A dot inside a folder name, or at index 0, gives no
        ' extension.
        If posizione > 0 AndAlso posizione > inpFile.LastIndexOfAny(New Char() {"\"c, "/"c}) Then estensione = Mid(inpFile, posizione + 1)
        Return anno & "\" & mese & "\" & nome & estensione
    End Function

    Public Shared Function CreaDirectory(ByVal path As String) As String
        Try
            Dim anno As String = Now.Year.ToString
            Dim mese As String = Right("00" & Now.Month.ToString, 2)
            Dim pathAnno As String = path & "\" & anno
            Dim dirAnno As New System.IO.DirectoryInfo(pathAnno)
            If Not dirAnno.Exists Then dirAnno.Create()
            Dim pathMese As String = path & "\" & anno & "\" & mese
            Dim dirMese As New System.IO.DirectoryInfo(pathMese)
            If Not dirMese.Exists Then dirMese.Create()
            Return "OK"
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Errore in creazione directory")
            Return "KO"
        End Try
    End Function

    ''' <summary>
    ''' Overwrites any existing file. outPath is joined to NomeFile with no separator, so it must
    ''' end with a backslash for the copy to land in the folders CreaDirectory made.
    ''' </summary>
    Public Shared Function CopiaFile(ByVal inpFileName As String, ByVal outPath As String, ByVal rowguid As Guid) As String
        Dim esito As String = CreaDirectory(outPath)
        If esito <> "OK" Then
            Return esito
        Else
            Try
                Dim outFileName As String = outPath & NomeFile(inpFileName, rowguid)
                System.IO.File.Copy(inpFileName, outFileName, True)
                Return outFileName
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Critical, "Errore nella copia del file")
                Return "KO"
            End Try
        End If
    End Function

    Public Shared Function localizeFileName(ByVal fullFileName As String) As String
        If obj_Parametri.Cartella_Allegati Is Nothing Then
            Return fullFileName
        ElseIf Not (fullFileName <> "" AndAlso Not fullFileName.ToUpper.StartsWith(obj_Parametri.Cartella_Allegati.ToUpper)) OrElse System.IO.File.Exists(fullFileName) Then
            Return fullFileName
        Else
            Dim fi As New System.IO.FileInfo(fullFileName)
            ' Numeric parent and grandparent folders mark the year/month layout: D:\old\1\2\x.pdf
            ' with folder E:\att\ becomes E:\att\1\2\x.pdf.
            If IsNumeric(fi.Directory.Name) AndAlso IsNumeric(fi.Directory.Parent.Name) Then
                Dim localizzato As String = fi.FullName.Replace(fi.Directory.Parent.Parent.FullName, obj_Parametri.Cartella_Allegati.TrimEnd("\"c))
                Return localizzato
            ElseIf fi.Directory.Name = "INPS" Then
                Dim localizzatoInps As String = fi.FullName.Replace(fi.Directory.Parent.FullName, obj_Parametri.Cartella_Allegati.TrimEnd("\"c))
                Return localizzatoInps
            Else
                Dim localizzatoCartella As String = fi.FullName.Replace(fi.Directory.FullName, obj_Parametri.Cartella_Allegati.TrimEnd("\"c))
                Return localizzatoCartella
            End If
        End If
    End Function

End Class
