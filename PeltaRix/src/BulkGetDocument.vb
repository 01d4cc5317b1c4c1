Imports Newtonsoft.Json
Imports SelvoNia.Structures
''' <summary>
''' Serialises as {"docs":[{"id":"..."}]} to request documents by id.
''' </summary>
Public Class BulkGetDocument
    ''' <summary>
    ''' Starts as Nothing, so with default Newtonsoft settings an unassigned list serialises as
    ''' "docs":null rather than an empty array.
    ''' </summary>
    Private _Docs As List(Of Doc)
    <JsonProperty("docs")>
    Public Property Docs() As List(Of Doc)
        Get
            Return Me._Docs
        End Get
        Set(value As List(Of Doc))
            Me._Docs = value
        End Set
    End Property
End Class

''' <summary>
''' Each instance becomes one object in the docs array.
''' </summary>
Public Class Doc
    ''' <summary>
    ''' An unset Id likewise serialises as "id":null.
    ''' </summary>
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
End Class
