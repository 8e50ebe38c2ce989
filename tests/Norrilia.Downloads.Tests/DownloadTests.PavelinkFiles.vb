Imports System.Threading
Imports Norrilia.TestServers
Imports Xunit
Imports Pavelink = Norrilia.Readers.Pavelink

''' <summary>The Pavelink file list of a call that got no list.</summary>
Partial Public Class DownloadTests

    ''' <summary>
    ''' The token is already cancelled when GetList is called. The call reports Canceled in
    ''' ResultCode with an empty Files collection instead of throwing.
    ''' </summary>
    <Fact>
    Public Async Function PavelinkListsNoFilesOfACancelledCall() As Task
        Using oServer As New PavelinkServerStub(mServed, "production", "fleet", "secret")
            ' BaseUriSetting is Shared, so each test points the factory at its own stub before
            ' creating a client.
            Pavelink.ClientFactory.BaseUriSetting = oServer.BaseUrl
            Using oClient As Pavelink.Client = New Pavelink.ClientFactory().CreateClient("fleet", Secure("secret"))
                Dim oList = Await New Pavelink.TdsListService(oClient).GetList("t-1", New CancellationToken(True))
                Assert.Equal(Pavelink.TdsListResultCode.Canceled, oList.ResultCode)
                Assert.Empty(oList.Files)
            End Using
        End Using
    End Function

End Class
