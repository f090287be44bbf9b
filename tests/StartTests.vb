Imports Xunit

Public Class StartTests

    <Fact>
    Public Sub FailedConnectionShowsServerUrlAndError()
        ' Nothing listens on port 9, so the connection fails.
        Using h As New Harness("ServerURL=http://127.0.0.1:9")
            Assert.Equal("Checking Access Rights", h.Status)
            h.Run()
            ' The failure status begins with the server URL followed by the error.
            Assert.StartsWith("http://127.0.0.1:9 Error: ", h.Status)
        End Using
    End Sub

End Class
