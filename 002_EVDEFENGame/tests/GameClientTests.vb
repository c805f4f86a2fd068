''' <summary>
''' Tests the game client before it connects, its rebuilding of game data sent by the server, and
''' its error log. msgGet is private, so it is called through reflection with a message built as the
''' server would send one. That message is a GameMsg whose Data holds a serialized Hashtable, and
''' the client raises GameEvent with the rebuilt table. ReportError finds its folder through a
''' registry value that the test sets and then removes.
''' </summary>
Public Class GameClientTests
    <Fact>
    Public Sub SendBeforeConnectingAnswersNotConnected()
        Using client As New TGGameClass()
            Assert.False(client.IsConnected())
            ' Sending before connecting returns False and sets TGGameSendErr to NotConnected.
            Assert.False(client.SendToServer(New Hashtable From {{"Move", 1}}))
            Assert.Equal(TGGameSendError.NotConnected, client.TGGameSendErr)
        End Using
    End Sub

    Private Shared Function GameMsg(ByVal data As Hashtable) As TGMsgClass
        Dim ms As New MemoryStream()
        ' Call lets the method run on a new formatter without a variable to hold it.
        Call New Runtime.Serialization.Formatters.Binary.BinaryFormatter().Serialize(ms, data)
        Dim msg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
        msg.Add("SubType", TGMsgClass.GameMsgSubtype.Game)
        msg.Add("Data", ms.ToArray())
        Return msg
    End Function

    <Fact>
    Public Sub GameDataFromTheServerIsBuiltOnlyFromPlainData()
        Using client As New TGGameClass()
            Dim got As Hashtable = Nothing
            AddHandler client.GameEvent, Sub(s, e) got = e.Value
            Dim msgGet As Reflection.MethodInfo = GetType(TGGameClass).GetMethod("msgGet", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            msgGet.Invoke(client, {GameMsg(New Hashtable From {{"Move", 3}})})
            Assert.Equal(3, got("Move"))
            got = Nothing
            ' Reflection wraps the error in a TargetInvocationException, so the inner exception is
            ' checked. GameEvent must not have been raised.
            Dim refused As Exception = Assert.Throws(Of Reflection.TargetInvocationException)(
                Sub() msgGet.Invoke(client, {GameMsg(New Hashtable From {{"Version", New Version(1, 2)}})}))
            Assert.IsType(Of Runtime.Serialization.SerializationException)(refused.InnerException)
            Assert.Null(got)
        End Using
    End Sub

    <Fact>
    Public Sub ReportErrorAppendsAnEntryToTheErrorLogInTheClientsRootPath()
        Dim root As String = Path.Combine(Path.GetTempPath(), "client" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(root)
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\PelraLin\Client")
        key.SetValue("RootPath", root)
        Try
            Reporter.ReportError("first problem")
            Reporter.ReportError("second problem")
        Finally
            ' The Finally block deletes the registry key even if ReportError throws.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\PelraLin")
        End Try
        Dim text As String = File.ReadAllText(Path.Combine(root, "ErrorLog.txt"))
        Assert.StartsWith("<error>", text)
        Assert.True(text.IndexOf("second problem") > text.IndexOf("first problem"))
        ' With no account or Guid available, the entry holds these placeholder texts instead.
        Assert.Contains("User = Could not Retrieve Account", text)
        Assert.Contains("GUIDc = Could not Retrieve Guid", text)
        Directory.Delete(root, True)
    End Sub
End Class
