Imports System.Text.RegularExpressions
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Represents a result (type, outcome, analyte array, note) that is serialized with one- and
''' two-letter element names, and converts it to and from a bare XML fragment. getXml serializes the
''' object and returns only the children of its root. setXml works the other way: it serializes the
''' current object to get a root element, puts the fragment inside it, and deserializes that
''' document. When the fragment is malformed, escapetext re-escapes the text of e and ne before a
''' second try.
''' </summary>
Public Class esito
    Inherits [SerializableData]

#Region "esito"
    <XmlElement(ElementName:="t")> _
    Public oTipo As String
    ''' <summary>
    ''' escapetext searches for the literal tag names e and ne, so renaming these elements must also
    ''' be done there.
    ''' </summary>
    <XmlElement(ElementName:="e")> _
    Public oEsito As String
    <XmlElement(ElementName:="a")> _
    Public oAnalita() As analita

    <XmlElement(ElementName:="ne")> _
    Public oNota As String
#End Region

#Region "Metodi custom"
    Public Function getXml() As String
        Dim document As New System.Xml.XmlDocument
        Dim source As String = Me.SaveToMemoryString
        document.LoadXml(source)
        Dim result As String = document.DocumentElement.InnerXml
        document = Nothing
        Return result
    End Function


    Public Sub setXml(ByVal xml As String)
        Dim document As New System.Xml.XmlDocument
        document.LoadXml(Me.SaveToMemoryString)
        Try
            ' Setting InnerXml parses the fragment and throws on malformed markup, such as a bare
            ' < or & inside a text value.
            document.DocumentElement.InnerXml = xml
        Catch ex As Exception
            document.DocumentElement.InnerXml = escapetext(xml)
        End Try

        Dim esitoLoaded As esito = Nothing
        Try
            esitoLoaded = CType(Me.LoadFromMemoryString(document.InnerXml, Me.GetType), esito)
        Catch ex As Exception
            ' This second attempt reads the same text as ISO-8859-1. If it also fails, the
            ' exception reaches the caller.
            esitoLoaded = CType(Me.LoadFromMemoryStringEncoding(document.InnerXml, Me.GetType, "ISO-8859-1"), esito)
        End Try
        ' The fields are copied onto Me rather than replacing the instance, so references held
        ' elsewhere see the new values.
        Me.oTipo = esitoLoaded.oTipo
        Me.oEsito = esitoLoaded.oEsito
        Me.oAnalita = esitoLoaded.oAnalita
        Me.oNota = esitoLoaded.oNota
        If Not IsNothing(oAnalita) Then
            For n As Integer = 0 To oAnalita.Length - 1
                If Not IsNothing(oAnalita(n).oNome) Then
                    oAnalita(n).oNome = oAnalita(n).oNome.Replace("?", "-")
                End If
            Next
        End If

        document = Nothing
        esitoLoaded = Nothing
    End Sub

#End Region

#Region "Metodi Private"

    Private Function escapetext(ByVal value As String) As String
        Dim tag() As String = {"e", "ne"}
        Dim stringa As String = value
        For Each t As String In tag
            ' The greedy .* spans from the first opening tag to the last closing tag on the same
            ' line, and only the first match for each tag is rewritten. For example, <e>a<b</e>
            ' gives the value a<b, and the rebuilt node produces <e>a&lt;b</e>.
            Dim pattern As String = "<" & t & ">.*</" & t & ">"
            Dim matchNumber As Match = Regex.Match(value, pattern)
            If matchNumber.Success Then
                Dim valore As String = matchNumber.Value.Replace("<" & t & ">", "").Replace("</" & t & ">", "")
                Dim doc As New XmlDataDocument
                Dim nodo As XmlNode = doc.CreateNode(XmlNodeType.Element, "", t, "")
                nodo.InnerText = valore
                Dim nuovo As String = nodo.OuterXml
                stringa = stringa.Replace(matchNumber.Value, nuovo)
            End If
        Next
        Return stringa
    End Function

#End Region

End Class

Public Class analita

#Region "analita"
    <XmlElement(ElementName:="c")> _
    Public oCodice As String
    <XmlElement(ElementName:="n")> _
    Public oNome As String
    <XmlElement(ElementName:="e")> _
    Public oEsito As String
    <XmlElement(ElementName:="f")> _
    Public oFlag As String
    <XmlElement(ElementName:="m")> _
    Public oMisura As String
    <XmlElement(ElementName:="r")> _
    Public oRiferimento As String
    <XmlElement(ElementName:="na")> _
    Public oNota As String
#End Region

#Region "Metodi custom"
    ''' <summary>
    ''' Every field is a string, so this field-by-field copy is independent of the source.
    ''' </summary>
    Public Function clone() As analita
        Dim result As New analita
        With result
            .oCodice = oCodice
            .oEsito = oEsito
            .oFlag = oFlag
            .oMisura = oMisura
            .oNome = oNome
            .oRiferimento = oRiferimento
            .oNota = oNota
        End With
        Return result
    End Function
#End Region

End Class
