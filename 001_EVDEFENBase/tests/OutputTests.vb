''' <summary>
''' Tests the output helpers. RtfClass builds one RTF document from fragments, each with its own
''' colour, font, size and indent. FileTraceListener appends to its file. NativeMethods reads and
''' rewrites keys in ini-style files.
''' </summary>
Public Class OutputTests
    <Fact>
    Public Sub RtfHoldsColouredIndentedFragmentsInOrder()
        Dim rtf As New RtfClass()
        rtf.AppendToRtf("second {braced}", RtfClass.RtfColor.DarkRed)
        rtf.Indent = 2
        ' The Indent is set after the append, and only this fragment carries it: 2 gives \li30,
        ' while the earlier append keeps \li0. Size 10 comes out as \fs20, and CrLf becomes \par.
        rtf.PrependToRtf("first\x" & vbCrLf & "more", RtfClass.RtfColor.Blue, RtfClass.RtfFont.CourierNew, 10)
        Dim s As String = rtf.RtfString
        Assert.StartsWith("{\rtf1\ansi\deff0{\fonttbl", s)
        Assert.EndsWith("\par}", s)
        Dim first As Integer = s.IndexOf("\f1\fs20 \li30\cf2 first\\x\par more\cf0")
        ' Braces are escaped as \{ and \}, and the backslash in the other fragment is escaped as
        ' \\.
        Dim second As Integer = s.IndexOf("\li0\cf6 second \{braced\}\cf0")
        Assert.True(first > 0, s)
        ' PrependToRtf places its fragment ahead of the one appended before it.
        Assert.True(second > first, s)
        Assert.Equal(Drawing.Color.FromArgb(0, 128, 0), RtfClass.GetColor(RtfClass.RtfColor.DarkGreen))
    End Sub

    <Fact>
    Public Sub FileTraceListenerAppendsToItsFile()
        Dim path As String = IO.Path.GetTempFileName()
        Dim listener As New FileTraceListener(path)
        listener.WriteLine("one")
        listener.Fail("bad", "detail")
        Dim text As String = File.ReadAllText(path)
        Assert.Contains("one", text)
        ' Fail writes both its message and its detail after the earlier line.
        Assert.True(text.IndexOf("bad") > text.IndexOf("one"))
        Assert.Contains("detail", text)
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub PrivateProfileStringsReadAndWrite()
        Dim path As String = IO.Path.GetTempFileName()
        File.WriteAllText(path, "[Section]" & vbCrLf & "NumPlayers = 2" & vbCrLf & "Name=abc" & vbCrLf)
        Dim value As String = Nothing
        ' Spaces around the equals sign are trimmed, so "NumPlayers = 2" reads as "2". A missing
        ' key returns the default that was passed in.
        NativeMethods.GetPrivateProfileString("Section", "NumPlayers", "-1", value, path)
        Assert.Equal("2", value)
        NativeMethods.GetPrivateProfileString("Section", "Missing", "-1", value, path)
        Assert.Equal("-1", value)
        ' The written value " 4 " reads back trimmed as "4". Writing a key that does not exist yet
        ' adds it to the section.
        NativeMethods.WritePrivateProfileString("Section", "NumPlayers", " 4 ", path)
        NativeMethods.GetPrivateProfileString("Section", "NumPlayers", "-1", value, path)
        Assert.Equal("4", value)
        NativeMethods.GetPrivateProfileString("Section", "Name", "", value, path)
        Assert.Equal("abc", value)
        NativeMethods.WritePrivateProfileString("Section", "NewKey", "5", path)
        NativeMethods.GetPrivateProfileString("Section", "NewKey", "-1", value, path)
        Assert.Equal("5", value)
        ' A write that fails part way leaves the file closed.
        Assert.Throws(Of NullReferenceException)(Function() NativeMethods.WritePrivateProfileString("Section", "NewKey", Nothing, path))
        ' The file is rewritten with known contents, so the read that follows does not depend on
        ' what the failed write left behind.
        File.WriteAllText(path, "[Section]" & vbCrLf & "NewKey = 5" & vbCrLf & "Name=abc" & vbCrLf)
        NativeMethods.GetPrivateProfileString("Section", "Name", "", value, path)
        Assert.Equal("abc", value)
        File.Delete(path)
    End Sub
End Class
