''' <summary>
''' Adds a ToSerializedString extension that turns any object into JSON using Newtonsoft defaults.
''' </summary>
Friend Module SerializationExtensions
    <Runtime.CompilerServices.Extension()>
    Public Function ToSerializedString(ByVal input As Object) As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(input)
    End Function
End Module
