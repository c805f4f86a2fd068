Public Class GameClientTests
    <Fact>
    Public Sub SendBeforeConnectingAnswersNotConnected()
        Using client As New TGGameClass()
            Assert.False(client.IsConnected())
            Assert.False(client.SendToServer(New Hashtable From {{"Move", 1}}))
            Assert.Equal(TGGameSendError.NotConnected, client.TGGameSendErr)
        End Using
    End Sub

    <Fact>
    Public Sub ReportErrorAppendsAnEntryToTheErrorLog()
        Dim log As String = Path.Combine(Windows.Forms.Application.StartupPath, "ErrorLog.txt")
        Dim before As String = If(File.Exists(log), File.ReadAllText(log), "")
        Reporter.ReportError("first problem " & Guid.NewGuid().ToString())
        Reporter.ReportError("second problem")
        Dim added As String = File.ReadAllText(log).Substring(before.Length)
        Assert.Contains("<error>", added)
        Assert.Contains("first problem", added)
        Assert.True(added.IndexOf("second problem") > added.IndexOf("first problem"))
        Assert.Contains("User = Could not Retrieve Account", added)
        Assert.Contains("GUIDc = Could not Retrieve Guid", added)
    End Sub
End Class
