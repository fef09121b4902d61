Imports System.Xml.Serialization

''' <summary>
''' Holds identity, visit date and report text for serialization; unlike the other forms,
''' data_nascita here is a Date.
''' </summary>
Public Class SchedaGovernoClinico
    Inherits SerializableData

    Public DataVisita As Date = Today

    Public tipo_rilevazione As String
    Public numero_libretto As String
    Public data_nascita As Date

    Public CodiceFiscale As String
    Public Cognome As String
    Public Nome As String
    Public Sesso As String
    Public Report As String
    Public Eta As String

End Class
