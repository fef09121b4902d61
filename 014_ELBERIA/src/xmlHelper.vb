Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Globalization

''' <summary>
''' Helpers for reading values out of XML messages, escaping non-ASCII text as numeric character
''' references, checking well-formedness, and converting objects to and from XML text with
''' XmlSerializer.
''' </summary>
Public Class xmlHelper

    ''' <summary>
    ''' Removes each whitespace-led default namespace declaration whose value contains no quote.
    ''' Prefixed declarations such as xmlns:x="..." do not match, so they stay.
    ''' </summary>
    Public Function xmlStripDefaultNamespace(ByVal xmlstr As String) As String
        Return Regex.Replace(xmlstr, "\sxmlns=""[^""""]+""", "")
    End Function

    ''' <summary>
    ''' A missing mandatory node throws. The empty check runs only when mandatory is True and
    ''' allows_empty is False, and whitespace-only text counts as empty. Otherwise a missing node
    ''' gives "".
    ''' </summary>
    Public Function xGetValue(ByVal XPath As String, ByRef element As XmlElement, ByVal message_name As String, Optional ByVal mandatory As Boolean = True, Optional ByVal allows_empty As Boolean = True) As String
        Dim node As XmlNode = element.SelectSingleNode(XPath)
        If mandatory Then
            If node Is Nothing Then
                Throw New System.Exception("L'elemento " + XPath + " (obbligatorio) non è definito nel messaggio " + message_name + " ricevuto dal server")
            ElseIf Not (allows_empty) Then
                If node.InnerText.Trim = "" Then
                    Throw New System.Exception("L'elemento " + XPath + " (obbligatorio) non contiene nessun dato nel messaggio " + message_name + " ricevuto dal server")
                End If
            End If
        End If
        If node Is Nothing Then
            Return ""
        Else
            Return node.InnerText.Trim
        End If
    End Function
    ''' <summary>
    ''' Lenient variant for any XmlNode: no checks, and a missing node gives "".
    ''' </summary>
    Public Function xGetValue(ByVal XPath As String, ByRef element As XmlNode) As String
        Dim node As XmlNode = element.SelectSingleNode(XPath)
        If node Is Nothing Then
            Return ""
        Else
            Return node.InnerText.Trim
        End If
    End Function
    Public Function xGetValue(ByVal XPath As String, ByRef element As XmlElement) As String
        Dim node As XmlNode = element.SelectSingleNode(XPath)
        If node Is Nothing Then
            Return ""
        Else
            Return node.InnerText.Trim
        End If
    End Function
    ''' <summary>
    ''' When mandatory, an empty result list throws. Otherwise the list is returned even if empty.
    ''' </summary>
    Public Function xGetNodes(ByVal XPath As String, ByRef element As XmlElement, ByVal message_name As String, Optional ByVal mandatory As Boolean = True) As XmlNodeList
        Dim nodes As XmlNodeList = element.SelectNodes(XPath)
        If mandatory Then
            If nodes.Count = 0 Then
                Throw New System.Exception("Nessun nodo " + XPath + " (obbligatorio) trovato nel messaggio " + message_name + " ricevuto dal server")
            End If
        End If
        Return nodes
    End Function
    ''' <summary>
    ''' Returns Nothing rather than throwing when the node is missing and mandatory is False.
    ''' </summary>
    Public Function xGetSingleNode(ByVal XPath As String, ByRef element As XmlElement, ByVal message_name As String, Optional ByVal mandatory As Boolean = True) As XmlNode
        Dim singlenode As XmlNode = element.SelectSingleNode(XPath)
        If mandatory Then
            If singlenode Is Nothing Then
                Throw New System.Exception("Il nodo " + XPath + " (obbligatorio) non è definito nel messaggio " + message_name + " ricevuto dal server")
            End If
        End If
        Return singlenode
    End Function
    ''' <summary>
    ''' Unlike the other getters, mandatory defaults to False here. The result is either "" or a
    ''' Date, hence the Object return type.
    ''' </summary>
    Public Function xGetDate(ByVal XPath As String, ByRef element As XmlElement, ByVal message_name As String, Optional ByVal date_format As String = "yyyyMMdd", Optional ByVal mandatory As Boolean = False) As Object
        Dim val As String
        val = xGetValue(XPath, element, message_name, mandatory)
        If val = "" Then
            Return val
        End If
        ' Only the first date_format.Length characters are parsed, so a longer value with a time
        ' suffix is cut to 8 characters for "yyyyMMdd". A shorter value is passed whole and must
        ' still match the format, or ParseExact throws.
        Return Date.ParseExact(Mid(val, 1, date_format.Length), date_format, New CultureInfo("it-IT"))
    End Function

    ''' <summary>
    ''' Replaces every character above code 126, and each surrogate pair, with a decimal character
    ''' reference. For example, "é" becomes "&amp;#233;" and U+1F600 becomes "&amp;#128512;".
    ''' Characters up to 126, including markup characters such as &lt;, are left unchanged.
    ''' </summary>
    Public Function ManualEscaping(ByVal Testo As String) As String
        Dim tmpTesto As String
        Dim accenti As New List(Of String)
        Dim i As Integer = 0
        While i < Testo.Length
            If Char.IsSurrogatePair(Testo, i) Then
                Dim coppia As String = Testo.Substring(i, 2)
                ' Pairs go to the front of the list so each pair is replaced as a whole before any
                ' single character is processed.
                If accenti.IndexOf(coppia) < 0 Then accenti.Insert(0, coppia)
                i += 2
            Else
                Dim a As Char = Testo(i)
                If AscW(a) > 126 Then
                    If accenti.IndexOf(a.ToString()) < 0 Then accenti.Add(a.ToString())
                End If
                i += 1
            End If
        End While
        ' The scan uses the untrimmed text, but replacement works on the trimmed copy, so leading
        ' and trailing whitespace is dropped from the result.
        tmpTesto = Testo.Trim
        For Each a As String In accenti
            tmpTesto = tmpTesto.Replace(a, "&#" & If(a.Length = 2, Char.ConvertToUtf32(a, 0), AscW(a)) & ";")
        Next
        Return tmpTesto
    End Function

    ''' <summary>
    ''' Checks only well-formedness, not any schema. Any parse exception yields False.
    ''' </summary>
    Public Function IsValidXML(ByVal xml As String) As Boolean
        Try
            Dim xmlDoc As New XmlDocument
            ' With no resolver, external resources referenced by the document are not fetched
            ' while parsing.
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(xml)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function Serialize(ByVal myObject As Object, ByVal encoding As System.Text.Encoding) As String
        Dim reader As StreamReader = Nothing
        Dim ms As MemoryStream = Nothing
        Try
            ms = New MemoryStream()
            Dim settings As XmlWriterSettings = New XmlWriterSettings()
            settings.Encoding = encoding
            settings.Indent = True
            settings.IndentChars = vbTab
            settings.NewLineChars = vbCrLf
            Dim tw As XmlWriter = XmlWriter.Create(ms, settings)
            Dim serializer As XmlSerializer = New XmlSerializer(myObject.GetType)
            serializer.Serialize(tw, myObject)
            ' The writer leaves the stream position at the end, so it must be rewound before
            ' reading the XML back out.
            ms.Seek(0, SeekOrigin.Begin)
            ' The XML is read back with the same encoding the writer used, so the bytes decode to
            ' the same text.
            reader = New StreamReader(ms, encoding)
            Return reader.ReadToEnd()
        Finally
            If Not reader Is Nothing Then
                reader.Dispose()
            End If
            If Not ms Is Nothing Then
                ms.Dispose()
            End If
        End Try
    End Function

    Public Function Serialize(ByVal myObject As Object) As String
        Return Me.Serialize(myObject, System.Text.Encoding.UTF8)
    End Function

    ''' <summary>
    ''' The runtime type of the object passed in decides what is deserialized, so the caller must
    ''' pass an instance of the target type. On success that instance is replaced by a new one and
    ''' "OK" is returned.
    ''' </summary>
    Public Function deSerialize(ByVal xmlString As String, ByRef myObject As Object) As String

        Try
            Dim oSR As New StringReader(xmlString)

            Dim oXML As XmlReader = XmlReader.Create(oSR)
            Dim serializer As XmlSerializer = New XmlSerializer(myObject.GetType())

            myObject = serializer.Deserialize(oXML)

            Return "OK"
        Catch ex As Exception
            ' On failure the reference is set to Nothing, and the returned text is whatever the
            ' helper builds from the exception.
            myObject = Nothing
            Return ValidateData.exceptionDetails2string(ex)
        End Try

    End Function

End Class
