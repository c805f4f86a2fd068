''' <summary>
''' Tests the message classes and the crypto helpers through their public members. A message from
''' Sample is turned into a string by GetStringFromMsg and rebuilt by GetMsgFromString. The tests
''' check that the table comes back whole, that a value outside plain data is refused during the
''' rebuild, and that one changed character makes the string fail with a TGException. The
''' private-message test uses the same key on both sides, and the receiving instance, made with type
''' Invalid, takes its type from the string. CryptoTests covers TripleDES, HashCodeClass and
''' clsKeyRing: string round trips, hash length and two-way key lookup.
''' </summary>
Public Class MessageTests
    ''' <summary>
    ''' The three entries are an enum, a Guid and a string, so one round trip covers enum, structure
    ''' and reference values.
    ''' </summary>
    Private Shared Function Sample() As TGMsgClass
        Dim msg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
        msg.Add("SubType", TGMsgClass.GameMsgSubtype.Game)
        msg.Add("GroupGUID", Guid.NewGuid())
        msg.Add("Text", "hello")
        Return msg
    End Function

    <Fact>
    Public Sub SignedRoundTripGivesTheSameTable()
        Dim msg As TGMsgClass = Sample()
        Dim back As TGMsgClass = TGMsgClass.GetMsgFromString(msg.GetStringFromMsg())
        Assert.Equal(TGMsgClass.TGClientMsgs.GameMsg, back.Type)
        ' Comparing counts shows that the round trip neither lost nor added an entry.
        Assert.Equal(msg.Hash.Count, back.Hash.Count)
        Assert.Equal(msg("GroupGUID"), back("GroupGUID"))
        Assert.Equal("hello", back("Text"))
    End Sub

    <Fact>
    Public Sub OnlyPlainDataIsBuiltFromAMessage()
        Dim msg As TGMsgClass = Sample()
        ' Version is neither primitive, enum nor one of the binder's listed types, and its
        ' framework assembly has a public key token. Sending does not filter it, so the refusal
        ' can only come from the rebuild.
        msg.Add("Version", New Version(1, 2))
        Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() TGMsgClass.GetMsgFromString(msg.GetStringFromMsg()))
    End Sub

    <Fact>
    Public Sub TamperedStringIsRefused()
        Dim s As String = Sample().GetStringFromMsg()
        ' The character at index 20 is swapped for another Base64 letter, so the length and
        ' alphabet stay valid. A TGException rather than a FormatException then shows that the
        ' content itself was checked.
        Dim tampered As String = s.Substring(0, 20) & If(s(20) = "A"c, "B", "A") & s.Substring(21)
        Assert.Throws(Of TGException)(Function() TGMsgClass.GetMsgFromString(tampered))
    End Sub

    <Fact>
    Public Sub PrivateMessageRoundTripsEncrypted()
        Dim key() As Byte = Text.Encoding.ASCII.GetBytes("0123456789abcdefghijklmn")
        Dim msg As New TGPrivateMsgClass(TGMsgClass.TGClientMsgs.Authentication, key)
        msg.Add("Name", "ann")
        Dim s As String = msg.GetStringFromMsg()
        ' Decoding the Base64 and searching the bytes for the clear name shows that the name does
        ' not appear in readable form.
        Assert.DoesNotContain("ann", Text.Encoding.UTF8.GetString(Convert.FromBase64String(s)))
        ' The key is 24 ASCII bytes and must be the same on both sides.
        Dim back As TGMsgClass = New TGPrivateMsgClass(TGMsgClass.TGClientMsgs.Invalid, key).GetMsgFromString(s)
        Assert.Equal(TGMsgClass.TGClientMsgs.Authentication, back.Type)
        Assert.Equal("ann", back("Name"))
    End Sub

    <Fact>
    Public Sub ItemAndAddGuardTheirKeys()
        Dim msg As TGMsgClass = Sample()
        ' Reading a missing key, adding an existing key and removing a missing key each throw a
        ' TGException; none returns Nothing or overwrites the entry.
        Assert.Throws(Of TGException)(Function() msg("Missing"))
        Assert.Throws(Of TGException)(Sub() msg.Add("Text", "again"))
        Assert.Throws(Of TGException)(Sub() msg.Remove("Missing"))
    End Sub

    <Fact>
    Public Sub DumpShowsTheDataOfAGameMsg()
        ' Data holds a serialized Hashtable, and Dump is expected to rebuild it and list its
        ' single entry under the HashTable heading.
        Dim data As New Hashtable From {{"Move", 7}}
        Dim ms As New MemoryStream()
        Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        bf.Serialize(ms, data)
        Dim msg As New TGMsgClass(TGMsgClass.TGClientMsgs.GameMsg)
        msg.Add("Data", ms.ToArray())
        Dim dump As String = msg.Dump()
        Assert.Contains("HashTable (1 items)", dump)
        Assert.Contains("Move", dump)

        ms = New MemoryStream()
        ' A nested table that holds a Version is left out of the dump, so Dump refuses the same
        ' types that message rebuilding refuses.
        bf.Serialize(ms, New Hashtable From {{"Version", New Version(1, 2)}})
        msg("Data") = ms.ToArray()
        Assert.DoesNotContain("Version", msg.Dump())
    End Sub
End Class

Public Class CryptoTests
    <Fact>
    Public Sub TripleDesStringRoundTripAndHash()
        Dim td As New TripleDES()
        Dim secret As String = td.Encrypt("clear text")
        Assert.NotEqual("clear text", secret)
        Assert.Equal("clear text", td.Decrypt(secret))
        Dim mac As String = td.GetHash("payload")
        ' The hash string always has the fixed length HashLength, whatever the input.
        Assert.Equal(TripleDES.HashLength, mac.Length)
        Assert.True(td.CheckHash("payload", mac))
        ' Changing only the case of one letter must make the check fail.
        Assert.False(td.CheckHash("payloaD", mac))
    End Sub

    <Fact>
    Public Sub ByteArrayStringConversionsRoundTrip()
        Dim bytes() As Byte = {1, 20, 255}
        ' Each byte is written in decimal, with single spaces between bytes: {1, 20, 255} becomes
        ' "1 20 255".
        Assert.Equal("1 20 255", TripleDES.ByteArrayToString(bytes))
        Assert.Equal(bytes, TripleDES.StringToByteArray("1 20 255"))
    End Sub

    <Fact>
    Public Sub HashCodeIsStableAndSalted()
        Dim h As String = HashCodeClass.GetHashString("password")
        Assert.Equal(h, HashCodeClass.GetHashString("password"))
        Assert.NotEqual(h, HashCodeClass.GetHashString("Password"))
        ' The result is deterministic and case sensitive, and it decodes from Base64 to 20 bytes.
        Assert.Equal(20, Convert.FromBase64String(h).Length)
    End Sub

    <Fact>
    Public Sub KeyRingMapsBothWays()
        ' Int16 data is mapped to random key strings of length 6, and the same data asked again
        ' returns the same key.
        Dim ring As New clsKeyRing(clsKeyRing.eDataMode.iInt16, clsKeyRing.eKeyMode.kRandKeyStr, 6)
        Dim key As String = ring.GetKeyFromData(CShort(42))
        Assert.Equal(6, key.Length)
        Assert.Equal(key, ring.GetKeyFromData(CShort(42)))
        Assert.Equal(CShort(42), ring.GetDataFromKey(key))
        ' An unknown key gives the data mode's default: 0 here for Int16 data, and Nothing further
        ' on for String data.
        Assert.Equal(CShort(0), ring.GetDataFromKey("NOSUCH"))

        Dim guids As New clsKeyRing(clsKeyRing.eDataMode.iString, clsKeyRing.eKeyMode.kGUID)
        Dim g As Guid = guids.GetKeyFromData("alpha")
        Assert.NotEqual(Guid.Empty, g)
        Assert.Equal(g, guids.GetKeyFromData("alpha"))
        ' With Guid keys, different data gets a different Guid.
        Assert.NotEqual(g, guids.GetKeyFromData("beta"))
        Assert.Equal("alpha", guids.GetDataFromKey(g))
        Assert.Null(guids.GetDataFromKey(Guid.NewGuid()))
    End Sub
End Class
