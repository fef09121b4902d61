' Serializes the current object with XmlSerializer to files or strings, and reads such XML back
' into objects, as a base that data classes inherit. The file savers delete or overwrite the
' target and write UTF-8 or ISO-8859-1. They report through a returned string: "OK" on success, or
' the exception messages on failure. Several of the saves raise serialized once they succeed. The
' string savers and loaders go through a MemoryStream, and the optional XmlAttributeOverrides let
' callers rename or drop members in the output.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Text

<Serializable()> _
Public Class SerializableData
    Inherits ValidateData

    ''' <summary>
    ''' Raised after a successful serialization by SaveUTF8_new, SaveUTF8string and SaveOld, and by
    ''' Save when raiseSerializedEvent is True.
    ''' </summary>
    Public Event serialized()
    ''' <summary>
    ''' Raised with the caught exception by SaveUTF8_new and SaveUTF8string when their prompt_error
    ''' argument is True; being Private, handlers can only be attached from inside this class.
    ''' </summary>
    Private Event prompt_error(ByVal ex As Exception)

    ''' <summary>
    ''' Writes the object to fileName as tab-indented UTF-8 XML with defaultNameSpace as default
    ''' namespace, returning "OK" or the exception message chain. Any existing file is deleted
    ''' first, so after a failure the previous content is gone.
    ''' </summary>
    Public Shadows Function SaveUTF8_new(ByVal fileName As String, ByVal defaultNameSpace As String, Optional ByVal prompt_error As Boolean = False) As String
        Dim xmlwrite As StreamWriter
        Dim xmlw As XmlWriter
        Try
            Dim f As FileInfo = New FileInfo(fileName)
            If (f.Exists) Then
                f.Delete()
            End If

            Dim xmlserial As XmlSerializer = New XmlSerializer(Me.GetType(), defaultNameSpace)
            ' UTF8Encoding created without arguments emits no byte-order mark, so the file starts
            ' directly with the XML declaration.
            xmlwrite = New StreamWriter(fileName, False, New System.Text.UTF8Encoding)

            Dim xmlws As New XmlWriterSettings()

            xmlws.Indent = True
            xmlws.IndentChars = vbTab

            ' The XmlWriter wraps the StreamWriter, and both are closed in Finally; each Close has
            ' its own Try, so one throwing, or still being Nothing after an early error, does not
            ' skip the other.
            xmlw = XmlWriter.Create(xmlwrite, xmlws)

            xmlserial.Serialize(xmlw, Me)

            RaiseEvent serialized()

            Return "OK"
        Catch ex As Exception
            ' The reply is the outer message followed by each InnerException message on its own
            ' CRLF-separated line, walking the chain until Nothing.
            Dim errString As String = ""
            errString &= ex.Message
            Dim inEx As Exception = ex.InnerException
            While inEx IsNot Nothing
                errString &= ControlChars.CrLf & inEx.Message
                inEx = inEx.InnerException
            End While

            If (prompt_error = True) Then
                RaiseEvent prompt_error(ex)
            End If
            Return errString
        Finally
            Try
                xmlwrite.Close()
            Catch ex As Exception
            End Try
            Try
                xmlw.Close()
            Catch ex As Exception
            End Try
        End Try

    End Function
    ''' <summary>
    ''' Serializes to an in-memory StringWriter and returns the XML text itself instead of a status;
    ''' the file at fileName is only deleted, never written. Because a StringWriter is UTF-16, the
    ''' declaration written through it states utf-16.
    ''' </summary>
    Public Shadows Function SaveUTF8string(ByVal fileName As String, ByVal defaultNameSpace As String, Optional ByVal prompt_error As Boolean = False) As String

        Dim xmlwrite As New StringWriter()
        Dim xmlw As XmlWriter
        Try
            Dim f As FileInfo = New FileInfo(fileName)
            If (f.Exists) Then
                f.Delete()
            End If

            Dim xmlserial As XmlSerializer = New XmlSerializer(Me.GetType(), defaultNameSpace)
            Dim xmlws As New XmlWriterSettings()

            xmlws.Indent = True
            xmlws.IndentChars = vbTab

            xmlw = XmlWriter.Create(xmlwrite, xmlws)

            xmlserial.Serialize(xmlw, Me)

            RaiseEvent serialized()

            Return xmlwrite.ToString


        Catch ex As Exception
            Dim errString As String = ""
            errString &= ex.Message
            Dim inEx As Exception = ex.InnerException
            While inEx IsNot Nothing
                errString &= ControlChars.CrLf & inEx.Message
                inEx = inEx.InnerException
            End While

            If (prompt_error = True) Then
                RaiseEvent prompt_error(ex)
            End If
            Return errString
        Finally
            Try
                xmlwrite.Close()
            Catch ex As Exception
            End Try
            Try
                xmlw.Close()
            Catch ex As Exception
            End Try
        End Try

    End Function


    ''' <summary>
    ''' Plain file save with no namespace, no indentation settings, UTF-8 without byte-order mark
    ''' and no serialized event. With prompt_error True a failure is also shown in a critical
    ''' message box, captioned with this object's ToString, saying the class could not be
    ''' serialized.
    ''' </summary>
    Public Shadows Function SaveUTF8(ByVal fileName As String, Optional ByVal prompt_error As Boolean = False) As String
        Try
            Dim f As FileInfo = New FileInfo(fileName)
            If (f.Exists) Then
                f.Delete()
            End If

            ' Using disposes the writer even if Serialize throws; the Close inside is repeated by
            ' that dispose without error.
            Using xmlwrite As New StreamWriter(fileName, False, New System.Text.UTF8Encoding)
                Dim xmlserial As XmlSerializer = New XmlSerializer(Me.GetType())
                xmlserial.Serialize(xmlwrite, Me)
                xmlwrite.Close()
            End Using
            Return "OK"
        Catch ex As Exception
            Dim errString As String = ""
            errString &= ex.Message
            Dim inEx As Exception = ex.InnerException
            While inEx IsNot Nothing
                errString &= ControlChars.CrLf & inEx.Message
                inEx = inEx.InnerException
            End While

            If (prompt_error = True) Then
                MsgBox("Impossibile serializzare la classe: " & ControlChars.CrLf & errString, MsgBoxStyle.Critical, ToString)
            End If
            Return errString
        End Try
    End Function

    ''' <summary>
    ''' Writes ISO-8859-1 XML with no overrides and raises serialized; any exception is reduced to
    ''' its top-level message only.
    ''' </summary>
    Public Shadows Function SaveOld(ByVal fileName As String) As String
        Try
            Dim f As FileInfo = New FileInfo(fileName)
            If (f.Exists) Then
                f.Delete()
            End If
            Dim xmlserial As XmlSerializer = New XmlSerializer(Me.GetType())
            ' With an ISO-8859-1 writer the declaration Serialize writes names that encoding, and
            ' characters outside Latin-1 go through the encoder's replacement fallback.
            Using xmlwrite As New StreamWriter(fileName, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
                xmlserial.Serialize(xmlwrite, Me)
                xmlwrite.Close()
            End Using
            RaiseEvent serialized()
            Return "OK"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Saves through a verify-and-retry loop: it keeps the old bytes, rewrites the file in
    ''' ISO-8859-1 up to ten times until it parses as XML, and on final failure writes the old bytes
    ''' back, logs, and returns the message. ignoredItems lets members be renamed or skipped, and
    ''' raiseSerializedEvent can suppress the event.
    ''' </summary>
    Public Shadows Function Save(ByVal fileName As String, Optional ByVal ignoredItems As XmlAttributeOverrides = Nothing, Optional ByVal raiseSerializedEvent As Boolean = True) As String
        Dim oldcontent As Byte() = Nothing
        Try

            ' The previous content is kept for rollback; if it cannot be read, oldcontent stays
            ' Nothing and failures are then only logged, with nothing restored.
            If System.IO.File.Exists(fileName) Then
                Try
                    oldcontent = System.IO.File.ReadAllBytes(fileName)
                Catch ex As Exception
                    oldcontent = Nothing
                End Try
            End If

            ' Attempts run for i = 0 to 9, ten in all; a pass leaves the loop as soon as the
            ' written file loads into an XmlDocument, and only a failed load on the tenth pass
            ' reports an error.
            For i As Int32 = 0 To 9

                Dim xmlserial As XmlSerializer = New XmlSerializer(Me.GetType(), ignoredItems)
                ' The serializer is built according to whether overrides were given; the instance
                ' created on the line above is replaced.
                If ignoredItems Is Nothing Then
                    xmlserial = New XmlSerializer(Me.GetType())
                Else
                    xmlserial = New XmlSerializer(Me.GetType(), ignoredItems)
                End If
                Using xmlwrite As New StreamWriter(fileName, False, System.Text.Encoding.GetEncoding("iso-8859-1"))
                    xmlserial.Serialize(xmlwrite, Me)

                    xmlwrite.Close()
                End Using

                ' Reloading the file checks that what reached disk is well-formed XML, not only
                ' that Serialize returned.
                Dim doc As New XmlDocument
                Try
                    doc.Load(fileName)
                    Exit For
                Catch ex As Exception
                    ' On the last attempt the old bytes, if any, are written back, and the error
                    ' is logged with a note that the file was restored; the load error's message
                    ' is returned.
                    If i = 9 Then
                        If oldcontent IsNot Nothing Then
                            System.IO.File.WriteAllBytes(fileName, oldcontent)
                            LogApplicativo.Error("Errore durante la serializzazione del file " & fileName & " - è stato ripristinato allo stato precedente", ex)
                        Else
                            LogApplicativo.Error("Errore durante la serializzazione del file " & fileName, ex)
                        End If
                        Return ex.Message
                    End If
                End Try
            Next

            If raiseSerializedEvent = True Then
                RaiseEvent serialized()
            End If
            Return "OK"
        Catch ex As Exception
            ' Exceptions from serializing or file access, as distinct from a failed reload check,
            ' get the same restore-and-log handling here.
            If oldcontent IsNot Nothing Then
                System.IO.File.WriteAllBytes(fileName, oldcontent)
                LogApplicativo.Error("Errore durante la serializzazione del file " & fileName & " - è stato ripristinato allo stato precedente", ex)
            Else
                LogApplicativo.Error("Errore durante la serializzazione del file " & fileName, ex)
            End If
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Reads fileName as newType and sets errorMessage to "OK". When the file is missing, it writes
    ''' this object's XML there and returns a new default instance of this object's own type, not
    ''' newType, leaving errorMessage unchanged; a failure of that write is ignored. Any other error
    ''' sets errorMessage to the message, two carriage returns and the stack trace, and returns
    ''' Nothing.
    ''' </summary>
    Public Overloads Function Load(ByVal fileName As String, ByVal newType As System.Type, ByRef errorMessage As String) As Object
        Dim fs As FileStream
        Dim txtserial As XmlSerializer
        Try
            Dim f As FileInfo = New FileInfo(fileName)
            If (Not f.Exists) Then
                Dim obj_int As Object = Activator.CreateInstance(Me.GetType)
                Try
                    Using fw As New FileStream(fileName, FileMode.Create)
                        Dim xmlser As New Xml.Serialization.XmlSerializer(Me.GetType)
                        xmlser.Serialize(fw, Me)
                        fw.Close()
                    End Using
                    Return obj_int
                Catch ex As Exception
                    Return obj_int
                End Try
            Else
                ' FileShare.Read lets other readers open the file while it is being read.
                fs = New FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.Read)
                Using fs
                    txtserial = New XmlSerializer(newType)
                    Dim obj As Object = txtserial.Deserialize(fs)
                    fs.Close()
                    errorMessage = "OK"
                    Return obj
                End Using
            End If

        Catch ex As Exception
            errorMessage = ex.Message + vbCr + vbCr + ex.StackTrace
            Return Nothing
        End Try
    End Function

    'serializzazione salva in stringa che tipo di encoding?
    Public Function SaveToMemoryString(Optional ByVal ignoredItems As XmlAttributeOverrides = Nothing) As String
        ' XmlSerializer writes UTF-8 bytes to the stream, and each byte becomes one character
        ' through Chr (values above 127 via the current ANSI code page). The string therefore has
        ' one character per byte, and a non-ASCII character shows as its separate UTF-8 bytes;
        ' LoadFromMemoryString applies Asc per character to get the same bytes back.
        Dim ms As New MemoryStream
        Dim xmlserial As XmlSerializer
        If ignoredItems Is Nothing Then
            xmlserial = New XmlSerializer(Me.GetType())
        Else
            xmlserial = New XmlSerializer(Me.GetType(), ignoredItems)
        End If

        xmlserial.Serialize(ms, Me)
        Dim strOutput As String = ""
        Dim strLenght As Int32 = CType(ms.Length, Int32)
        ' bytBuffer(strLenght) declares strLenght + 1 elements, of which only the first strLenght
        ' are read and converted.
        Dim bytBuffer(strLenght) As Byte
        ms.Position = 0
        ms.Read(bytBuffer, 0, strLenght)

        Dim intCount As Int32
        Dim chrBuffer(strLenght - 1) As Char
        For intCount = 0 To strLenght - 1
            chrBuffer(intCount) = Chr(bytBuffer(intCount))
        Next intCount
        strOutput = New String(chrBuffer)
        ms = Nothing
        Return strOutput
    End Function
    ''' <summary>
    ''' Serializes through an indented XmlTextWriter in Code, then decodes the whole stream with the
    ''' same Code, so the returned text matches the encoding named in its declaration. nameSpaces,
    ''' when given, sets which namespace prefixes are declared.
    ''' </summary>
    Public Function SaveToMemoryStringEncoding(ByVal Code As System.Text.Encoding, Optional ByVal ignoredItems As XmlAttributeOverrides = Nothing, Optional ByVal nameSpaces As XmlSerializerNamespaces = Nothing) As String
        Dim xmlserial As XmlSerializer
        If ignoredItems Is Nothing Then
            xmlserial = New XmlSerializer(Me.GetType())
        Else
            xmlserial = New XmlSerializer(Me.GetType(), ignoredItems)
        End If

        Dim ms As New MemoryStream

        Dim w As New System.Xml.XmlTextWriter(ms, Code)
        w.Formatting = Xml.Formatting.Indented
        w.Indentation = 1
        w.IndentChar = vbTab
        If (nameSpaces IsNot Nothing) Then
            xmlserial.Serialize(w, Me, nameSpaces)
        Else
            xmlserial.Serialize(w, Me)
        End If

        ' Flush moves the writer's buffered output into ms before its bytes are taken with
        ' ToArray.
        w.Flush()

        ' Any preamble the writer emitted for Code stays in the bytes and can appear as a leading
        ' U+FEFF character in the string.
        Dim st As String = Code.GetString(ms.ToArray, 0, ms.Length)

        Return st
    End Function

    ''' <summary>
    ''' Instance shortcut that passes Me to the shared overload below.
    ''' </summary>
    Public Function SaveToMemoryStringEncodingNew(ByVal Code As System.Text.Encoding, Optional ByVal ignoredItems As XmlAttributeOverrides = Nothing, Optional ByVal nameSpaces As XmlSerializerNamespaces = Nothing, Optional indentingChar As String = vbTab, Optional omitXmlDeclaration As Boolean = False, Optional checkForXmlIllegalChars As Boolean = False) As String
        Return SaveToMemoryStringEncodingNew(Me, Code, ignoredItems, nameSpaces, indentingChar, omitXmlDeclaration, checkForXmlIllegalChars)
    End Function
    ''' <summary>
    ''' Works like SaveToMemoryStringEncoding but uses XmlWriterSettings, so the caller picks the
    ''' indent string, can drop the XML declaration, and chooses whether characters illegal in XML
    ''' are checked. That check defaults to False, so by default such characters are written without
    ''' an exception.
    ''' </summary>
    Public Shared Function SaveToMemoryStringEncodingNew(ObjectToSerialize As Object, ByVal Code As System.Text.Encoding, Optional ByVal ignoredItems As XmlAttributeOverrides = Nothing, Optional ByVal nameSpaces As XmlSerializerNamespaces = Nothing, Optional indentingChar As String = vbTab, Optional omitXmlDeclaration As Boolean = False, Optional checkForXmlIllegalChars As Boolean = False) As String
        Dim xmlserial As XmlSerializer
        If ignoredItems Is Nothing Then
            xmlserial = New XmlSerializer(ObjectToSerialize.GetType)
        Else
            xmlserial = New XmlSerializer(ObjectToSerialize.GetType, ignoredItems)
        End If

        Dim ms As New MemoryStream

        Dim w As XmlWriter
        Dim wSettings As New XmlWriterSettings
        With wSettings
            .Indent = True
            .IndentChars = indentingChar
            .OmitXmlDeclaration = omitXmlDeclaration
            ' The encoding set here decides both the bytes in ms and the declaration, and
            ' GetString below decodes with the same Code.
            .Encoding = Code
            .CheckCharacters = checkForXmlIllegalChars
        End With
        w = XmlWriter.Create(ms, wSettings)
        If (nameSpaces IsNot Nothing) Then
            xmlserial.Serialize(w, ObjectToSerialize, nameSpaces)
        Else
            xmlserial.Serialize(w, ObjectToSerialize)
        End If

        w.Flush()

        Dim st As String = Code.GetString(ms.ToArray, 0, ms.Length)

        Return st
    End Function


    ''' <summary>
    ''' Same byte-per-character conversion as the parameterless-style overload above, but registers
    ''' one namespace with prefix name1 and URI name2 on the output.
    ''' </summary>
    Public Function SaveToMemoryString(ByVal name1 As String, ByVal name2 As String) As String

        Dim xmlns As New XmlSerializerNamespaces()
        xmlns.Add(name1, name2)
        Dim ms As New MemoryStream
        Dim xmlserial As New XmlSerializer(Me.GetType())

        xmlserial.Serialize(ms, Me, xmlns)


        Dim strOutput As String = ""
        Dim strLenght As Int32 = CType(ms.Length, Int32)
        Dim bytBuffer(strLenght) As Byte
        ms.Position = 0
        ms.Read(bytBuffer, 0, strLenght)

        Dim intCount As Int32
        Dim chrBuffer(strLenght - 1) As Char
        For intCount = 0 To strLenght - 1
            chrBuffer(intCount) = Chr(bytBuffer(intCount))
        Next intCount
        strOutput = New String(chrBuffer)
        ms = Nothing
        Return strOutput
    End Function
    ''' <summary>
    ''' Reverses SaveToMemoryString: each character's Asc code becomes one byte, and the bytes are
    ''' deserialized as newType. The attribute points callers at the generic shared overload, which
    ''' does the same conversion.
    ''' </summary>
    <Obsolete("Usare LoadFromMemoryString(Of T)(ByVal strInp As String)")>
    Public Function LoadFromMemoryString(ByVal strInp As String, ByVal newType As System.Type) As Object
        Dim strLenght As Int32 = Len(strInp)
        Dim bytInput(strLenght) As Byte

        Dim intCount As Int32
        For intCount = 0 To strLenght - 1
            ' Mid takes the single character at 1-based position intCount + 1, and Asc gives its
            ' ANSI code-page value, the inverse of the Chr used when the string was built.
            bytInput(intCount) = Asc(Mid(strInp, intCount + 1, 1))
        Next intCount

        Dim ms As New MemoryStream
        ms.Write(bytInput, 0, strLenght)
        ms.Position = 0

        Dim txtserial As XmlSerializer
        txtserial = New XmlSerializer(newType)
        Dim obj As Object = txtserial.Deserialize(ms)
        ms = Nothing
        Return obj
    End Function

    ''' <summary>
    ''' Same conversion as the overload above, shared so no instance is needed, and returns the
    ''' result already typed as T.
    ''' </summary>
    Public Shared Function LoadFromMemoryString(Of T)(ByVal strInp As String) As T
        Dim strLenght As Int32 = Len(strInp)
        Dim bytInput(strLenght) As Byte

        Dim intCount As Int32
        For intCount = 0 To strLenght - 1
            bytInput(intCount) = Asc(Mid(strInp, intCount + 1, 1))
        Next intCount

        Dim ms As New MemoryStream
        ms.Write(bytInput, 0, strLenght)
        ms.Position = 0

        Dim txtserial As XmlSerializer
        txtserial = New XmlSerializer(GetType(T))
        Dim obj As T = txtserial.Deserialize(ms)
        ms = Nothing
        Return obj
    End Function

    ''' <summary>
    ''' Treats each character's Asc code as one byte of text in the named encoding, ISO-8859-1 by
    ''' default, re-encodes those bytes to UTF-8 and deserializes the result as newType.
    ''' </summary>
    Public Function LoadFromMemoryStringEncoding(ByVal strInp As String, ByVal newType As System.Type, Optional ByVal encoding As String = "ISO-8859-1") As Object
        Dim strLenght As Int32 = Len(strInp)
        Dim bytInput(strLenght) As Byte

        Dim intCount As Int32
        For intCount = 0 To strLenght - 1
            bytInput(intCount) = Asc(Mid(strInp, intCount + 1, 1))
        Next intCount

        ' Example: byte 0xE8 read as ISO-8859-1 is è, which becomes the two UTF-8 bytes 0xC3 0xA8,
        ' matching the UTF-8 StreamReader used below.
        Dim enc As Byte() = System.Text.Encoding.Convert(System.Text.Encoding.GetEncoding(encoding), System.Text.Encoding.UTF8, bytInput)

        Dim ms As New MemoryStream
        ms.Write(enc, 0, enc.Length())
        ms.Position = 0

        Dim txtserial As XmlSerializer
        txtserial = New XmlSerializer(newType)
        Dim obj As Object = txtserial.Deserialize(New StreamReader(ms, System.Text.Encoding.UTF8))
        ms = Nothing
        Return obj
    End Function


    ''' <summary>
    ''' Serializes as UTF-8 and returns only the root element's inner XML, dropping the declaration
    ''' and root tag; e.g. &lt;Root&gt;&lt;A&gt;1&lt;/A&gt;&lt;/Root&gt; yields
    ''' "&lt;A&gt;1&lt;/A&gt;".
    ''' </summary>
    Public Function toXML() As String
        Dim st As String = SaveToMemoryStringEncoding(New System.Text.UTF8Encoding, Nothing)
        Dim doc As New XmlDocument
        doc.LoadXml(st)
        Return doc.DocumentElement.InnerXml
    End Function

    ''' <summary>
    ''' MemberwiseClone copies each field value, so reference-typed fields in the copy point to the
    ''' same objects as in the original.
    ''' </summary>
    Public Function shallowCopy() As Object
        Return Me.MemberwiseClone()
    End Function

End Class
