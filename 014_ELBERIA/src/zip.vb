''' <summary>
''' Wraps Chilkat archive calls behind shared methods. Each method builds its own Chilkat.Zip,
''' unlocks it, applies a password when one is given and does one job, so no state carries between
''' calls. File-based methods report a String: "OK" on success, otherwise Chilkat's LastErrorText or
''' the exception message. The in-memory methods af, unzip and unzip2ByteArray pass compressed bytes
''' in and out.
''' </summary>
Public Class zip
    ''' <summary>
    ''' The Zip object exists only to call UnlockComponent and is not kept.
    ''' </summary>
    Public Shared Sub unlock()
        Dim myZip As New Chilkat.Zip()
        myZip.UnlockComponent("YOUR_ZIP_UNLOCK_CODE")
    End Sub
    Public Shared Sub unlockMime()
        Dim myMime As New Chilkat.Mime()
        myMime.UnlockComponent("YOUR_MIME_UNLOCK_CODE")
    End Sub

    Public Shared Function unzipFile(ByVal inpFileName As String, ByVal outDirName As String, _
    ByVal Password As String) As String
        Try

            Dim zip As New Chilkat.Zip()

            zip.UnlockComponent("YOUR_ZIP_UNLOCK_CODE")
            ' An empty password skips all encryption settings, and the archive is opened without
            ' one.
            If Password <> "" Then
                zip.Encryption = 4
                zip.EncryptKeyLength = 128
                zip.SetPassword(Password)
            End If


            zip.OpenZip(inpFileName)

            Dim success As Long = zip.Unzip(outDirName)
            ' Any result below 1, including 0, takes the error path and returns LastErrorText.
            If (success < 1) Then
                unzipFile = (zip.LastErrorText)
                zip.CloseZip()
                Exit Function
            End If

            zip.CloseZip()
            unzipFile = "OK"
        Catch ex As Exception
            unzipFile = ex.Message
        End Try

    End Function
    Public Shared Function unzipFiles(ByVal inpFileName As String, ByVal outDirName As String, _
    ByVal Password As String, ByRef unzippedFileNames As List(Of String)) As String
        Try

            Dim zip As New Chilkat.Zip()

            zip.UnlockComponent("YOUR_ZIP_UNLOCK_CODE")
            If Password <> "" Then
                zip.Encryption = 4
                zip.EncryptKeyLength = 128
                zip.SetPassword(Password)
            End If


            zip.OpenZip(inpFileName)

            Dim success As Long = zip.Unzip(outDirName)
            If (success < 1) Then
                unzipFiles = (zip.LastErrorText)
                zip.CloseZip()
                Exit Function
            End If

            ' The list is created only after a successful extraction. On failure, the caller's
            ' variable is left as it was passed in. Names come from the archive entries, and
            ' directory entries are skipped.
            unzippedFileNames = New List(Of String)
            Dim entry As Chilkat.ZipEntry
            For i As Long = 0 To zip.NumEntries - 1
                entry = zip.GetEntryByIndex(CInt(i))
                If Not entry.IsDirectory Then
                    unzippedFileNames.Add(entry.FileName)
                End If
            Next

            zip.CloseZip()
            unzipFiles = "OK"
        Catch ex As Exception
            unzipFiles = ex.Message
        End Try

    End Function
    ''' <summary>
    ''' Returns the text "SI" or "NO", or an exception message, rather than a Boolean. Callers must
    ''' compare strings.
    ''' </summary>
    Public Shared Function IsZipFilePretcted(ByVal inpFileName As String)
        Try
            Dim zip As New Chilkat.Zip()
            zip.UnlockComponent("YOUR_ZIP_UNLOCK_CODE")

            zip.OpenZip(inpFileName)

            Dim IsProtected As Boolean = zip.IsPasswordProtected(inpFileName)
            zip.CloseZip()
            If IsProtected Then
                IsZipFilePretcted = "SI"
                Exit Function
            Else
                IsZipFilePretcted = "NO"
            End If
        Catch ex As Exception
            IsZipFilePretcted = ex.Message
            Exit Function
        End Try
    End Function
    Public Shared Function ZipFile(ByVal ZipFilePath As String, ByVal OriginalFilePath As String, Optional ByVal Password As String = "") As String
        Try
            Dim zip As New Chilkat.Zip()

            zip.UnlockComponent("YOUR_ZIP_UNLOCK_CODE")
            If Password <> "" Then
                zip.Encryption = 4
                zip.EncryptKeyLength = 128
                zip.SetPassword(Password)

            End If
            ' NewZip only sets the target path; nothing reaches disk until WriteZip. The False
            ' argument to AppendFiles turns off recursion into subdirectories. OrElse means
            ' WriteZip is skipped when the append fails.
            zip.NewZip(ZipFilePath)
            If Not zip.AppendFiles(OriginalFilePath, False) OrElse Not zip.WriteZip() Then
                ZipFile = zip.LastErrorText
                zip.CloseZip()
                Exit Function
            End If
            zip.CloseZip()
            ZipFile = "OK"
        Catch ex As Exception
            ZipFile = ex.Message
        End Try
    End Function
    Public Shared Function ZipFiles(ByVal ZipFilePath As String, ByVal OriginalFilePaths As List(Of String), Optional ByVal Password As String = "") As String
        Try
            Dim zip As New Chilkat.Zip()

            zip.UnlockComponent("YOUR_ZIP_UNLOCK_CODE")
            If Password <> "" Then
                zip.Encryption = 4
                zip.EncryptKeyLength = 128
                zip.SetPassword(Password)
            End If
            zip.NewZip(ZipFilePath)
            ' The first failed append returns at once, before WriteZip, so no archive is written
            ' for a partial list.
            For Each originalFilePath As String In OriginalFilePaths
                If Not zip.AppendFiles(originalFilePath, False) Then
                    ZipFiles = zip.LastErrorText
                    zip.CloseZip()
                    Exit Function
                End If
            Next
            If Not zip.WriteZip() Then
                ZipFiles = zip.LastErrorText
                zip.CloseZip()
                Exit Function
            End If
            zip.CloseZip()
            ZipFiles = "OK"
        Catch ex As Exception
            ZipFiles = ex.Message
        End Try
    End Function
    ''' <summary>
    ''' Inflates raw compressed bytes by wrapping them in an in-memory entry. The entry name is
    ''' never used. Errors appear in a message box, and the result is then an empty string.
    ''' Successful output is decoded as UTF-8.
    ''' </summary>
    Public Shared Function unzip(compressedBytes As Byte(), Optional ByVal password As String = "") As String
        ' Unlock the zip component first.. 
        Dim zip As New Chilkat.Zip
        zip.UnlockComponent("YOUR_ZIP_UNLOCK_CODE")
        If password <> "" Then
            zip.PasswordProtect = True
            zip.DecryptPassword = password
            zip.SetPassword(password)
        End If

        Dim inflatedBytes() As Byte = Nothing
        Try
            ' The zip object is being used to do the decompression.
            Dim entry As Chilkat.ZipEntry = zip.AppendCompressed("blahblah.dat", compressedBytes)
            inflatedBytes = entry.Inflate()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Dim ret As String = ""
        If inflatedBytes Is Nothing Then Return ret

        Dim utf As New System.Text.UTF8Encoding
        Dim chars() As Char = utf.GetChars(inflatedBytes)
        Dim myStringBuilder As New System.Text.StringBuilder()
        ' Inserting the chars at position 0 of an empty builder gives the same text as building a
        ' string straight from the chars.
        ret = myStringBuilder.Insert(0, chars).ToString()

        Return ret
    End Function
    ''' <summary>
    ''' Same inflate path as unzip, but returns the raw bytes. The result is Nothing when inflation
    ''' fails.
    ''' </summary>
    Public Shared Function unzip2ByteArray(compressedBytes As Byte(), Optional ByVal password As String = "") As Byte()

        Dim zip As New Chilkat.Zip
        zip.UnlockComponent("YOUR_ZIP_UNLOCK_CODE")
        If password <> "" Then
            zip.PasswordProtect = True
            zip.DecryptPassword = password
            zip.SetPassword(password)
        End If
        Dim inflatedBytes() As Byte = Nothing
        Try
            ' The zip object is being used to do the decompression.
            Dim entry As Chilkat.ZipEntry = zip.AppendCompressed("blahblah.dat", compressedBytes)
            inflatedBytes = entry.Inflate()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return inflatedBytes
    End Function
    ''' <summary>
    ''' Compresses the UTF-8 bytes of the string. Copy returns the entry's compressed bytes, the
    ''' input form that unzip and unzip2ByteArray inflate.
    ''' </summary>
    Public Shared Function af(strFlat As String, Optional ByVal password As String = "") As Byte()
        ' Unlock the zip component first..
        Dim zip As New Chilkat.Zip
        zip.UnlockComponent("YOUR_ZIP_UNLOCK_CODE")
        If password <> "" Then
            zip.PasswordProtect = True
            zip.SetPassword(password)
        End If
        Dim myBytes() As Byte
        Dim unicode As New System.Text.UTF8Encoding()
        myBytes = unicode.GetBytes(strFlat)
        Dim entry As Chilkat.ZipEntry = zip.AppendData("inBytes.dat", myBytes)

        af = entry.Copy()

    End Function
    ''' <summary>
    ''' Byte overload of af: compresses the given bytes as they are, with no text encoding step.
    ''' </summary>
    Public Shared Function af(bytes As Byte(), Optional ByVal password As String = "") As Byte()
        ' Unlock the zip component first..
        Dim zip As New Chilkat.Zip
        zip.UnlockComponent("YOUR_ZIP_UNLOCK_CODE")
        If password <> "" Then
            zip.PasswordProtect = True
            zip.SetPassword(password)
        End If
        Dim myBytes() As Byte
        Dim unicode As New System.Text.UTF8Encoding()
        myBytes = bytes
        Dim entry As Chilkat.ZipEntry = zip.AppendData("inBytes.dat", myBytes)

        af = entry.Copy()

    End Function

    ''' <summary>
    ''' Adds the names of non-directory entries to the caller's list without clearing it first, so
    ''' repeated calls pile up. If an exception occurs, names added before it stay in the list and
    ''' its message is returned.
    ''' </summary>
    Public Shared Function list_zip_content(ByVal inpFileName As String, ByVal filelist As List(Of String), ByVal Password As String) As String
        Try
            Dim zip As New Chilkat.Zip()

            zip.UnlockComponent("YOUR_ZIP_UNLOCK_CODE")
            If Password <> "" Then
                zip.Encryption = 4
                zip.EncryptKeyLength = 128
                zip.SetPassword(Password)
            End If
            zip.OpenZip(inpFileName)
            Dim entry As Chilkat.ZipEntry
            For i As Integer = 0 To zip.NumEntries - 1
                entry = zip.GetEntryByIndex(i)
                If Not entry.IsDirectory Then filelist.Add(entry.FileName)
            Next
            zip.CloseZip()

            list_zip_content = "OK"
        Catch ex As Exception
            list_zip_content = ex.Message
        End Try
    End Function
End Class
