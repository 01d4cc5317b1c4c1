''' <summary>(M3) A failing or badly answering connector gives a SendError document, not an exception.</summary>
Public Class ErrorDocumentTests
    Implements IClassFixture(Of ConnectorFixture)

    Private ReadOnly Info As NetworkInfo

    Public Sub New(Fixture As ConnectorFixture)
        Info = Fixture.Info
    End Sub

    <Fact>
    Public Sub WrongKeyGivesAnErrorDocument()
        Dim WrongKey As New NetworkInfo With {.baseurl = Info.baseurl, .EncryptionKey = "not the connector's key"}

        AssertError(ClientFunctions.GetSIMSPupils(WrongKey), "Error making request: ")
    End Sub

    <Fact>
    Public Sub ReplyOfOnlyAQuoteGivesAnErrorDocument()
        ' The connector answers an instruction it does not know with a lone quote.
        AssertError(ClientFunctions.MakeRequest(Info, "NOSUCHINSTRUCTION"), "No data recived")
    End Sub

    Private Shared Sub AssertError(Reply As XmlDocument, MessageStart As String)
        Assert.Equal("Error", Reply.DocumentElement.Name)
        Assert.Equal("1", Reply.SelectSingleNode("/Error/Code").InnerText)
        Assert.StartsWith(MessageStart, Reply.SelectSingleNode("/Error/Message").InnerText)
    End Sub
End Class
