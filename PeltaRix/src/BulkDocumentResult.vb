' Classes that Newtonsoft.Json fills from a bulk document response, typed by the CloudantObject
' subtype T. BulkDocumentResult holds a list of Result entries. Each Result pairs an "id" with a
' "docs" list of ResultDoc entries. Each ResultDoc carries either the deserialized document under
' "ok" or an Error under "error". Results has no JsonProperty attribute, so Newtonsoft's default
' case-insensitive name matching links it to a "results" member.
Imports System.Collections.Generic
Imports Newtonsoft.Json
Imports SelvoNia.Structures
Public Class BulkDocumentResult(Of T As CloudantObject)
    Private _Results As List(Of Result(Of T))
    Public Property Results() As List(Of Result(Of T))
        Get
            Return Me._Results
        End Get
        Set(value As List(Of Result(Of T)))
            Me._Results = value
        End Set
    End Property
End Class

''' <summary>
''' One entry per requested id. Docs stays Nothing when the JSON has no "docs" member.
''' </summary>
Public Class Result(Of T As CloudantObject)
    Private _Id As String
    <JsonProperty("id")>
    Public Property Id() As String
        Get
            Return Me._Id
        End Get
        Set(value As String)
            Me._Id = value
        End Set
    End Property

    Private _Docs As List(Of ResultDoc(Of T))
    <JsonProperty("docs")>
    Public Property Docs() As List(Of ResultDoc(Of T))
        Get
            Return Me._Docs
        End Get
        Set(value As List(Of ResultDoc(Of T)))
            Me._Docs = value
        End Set
    End Property
End Class


Public Class ResultDoc(Of T As CloudantObject)

    Private _InnerDoc As T
    ''' <summary>
    ''' The "ok" member holds the whole document, which is deserialized as T. InnerDoc stays Nothing
    ''' when the entry has only "error", so callers test which of the two is set.
    ''' </summary>
    <JsonProperty("ok")>
    Public Property InnerDoc() As T
        Get
            Return Me._InnerDoc
        End Get
        Set(value As T)
            Me._InnerDoc = value
        End Set
    End Property

    Private _Error As [Error]
    <JsonProperty("error")>
    Public Property [Error]() As [Error]
        Get
            Return Me._Error
        End Get
        Set(value As [Error])
            Me._Error = value
        End Set
    End Property
End Class

''' <summary>
''' Brackets let the VB keyword Error serve as the class name. The same applies to the property of
''' that name inside it.
''' </summary>
Public Class [Error]
    Private _Rev As String
    <JsonProperty("rev")>
    Public Property Rev() As String
        Get
            Return Me._Rev
        End Get
        Set(value As String)
            Me._Rev = value
        End Set
    End Property

    Private _Reason As String
    <JsonProperty("reason")>
    Public Property Reason() As String
        Get
            Return Me._Reason
        End Get
        Set(value As String)
            Me._Reason = value
        End Set
    End Property

    Private _Id As String
    <JsonProperty("id")>
    Public Property Id() As String
        Get
            Return Me._Id
        End Get
        Set(value As String)
            Me._Id = value
        End Set
    End Property

    ''' <summary>
    ''' The JSON "error" string is kept apart from Reason, which holds the "reason" text.
    ''' </summary>
    Private _Error As String
    <JsonProperty("error")>
    Public Property [Error]() As String
        Get
            Return Me._Error
        End Get
        Set(value As String)
            Me._Error = value
        End Set
    End Property
End Class
