Option Explicit On

Imports System.IO

''' <summary>
''' A message is a Hashtable of fields with its kind stored under 'MsgType'. On the wire it is a
''' Base64 BinaryFormatter serialisation of that table, prefixed by a 12-character MAC when
''' UseSignedMessages is set. GetStringFromMsg and GetMsgFromString are the two ends of that format
''' and must stay in step.
''' </summary>
Public Class TGMsgClass
    ''' <summary>
    ''' Being a constant, this fixes the wire format at build time: peers built with different
    ''' values cannot read each other's messages, because one expects the MAC prefix and the other
    ''' does not.
    ''' </summary>
    Public Const UseSignedMessages As Boolean = True

    ''' <summary>
    ''' Exposed as-is by Hash and shared with any message built through New(TGMsgClass), so a change
    ''' made through one is seen by all.
    ''' </summary>
    Private InternalHashTable As Hashtable

    Public ReadOnly Property Type() As TGClientMsgs
        Get
            ' Reads the table directly rather than through Item. A message with no 'MsgType' entry
            ' yields Nothing, which converts to 0 (TGClientMsgs.Invalid) instead of throwing.
            Return CType(InternalHashTable("MsgType"), TGClientMsgs)
        End Get
    End Property

    ''' <summary>
    ''' Get and Set both accept only keys already present and throw TGException otherwise; new
    ''' fields go through Add.
    ''' </summary>
    Public Default Property Item(ByVal key As Object) As Object
        Get
            If Not InternalHashTable.Contains(key) Then
                Throw New TGException("TGMsgClass.vb: Item(): 7: the supplied key: '" & key.ToString() & "' is not in the msg")
            End If

            Return InternalHashTable(key)
        End Get
        Set(ByVal value As Object)
            If Not InternalHashTable.Contains(key) Then
                Throw New TGException("TGMsgClass.vb: Item(): 8: the supplied key: '" & key.ToString() & "' is not in the msg")
            End If

            InternalHashTable(key) = value
        End Set
    End Property

    Protected ReadOnly Property Count() As Integer
        Get
            Return InternalHashTable.Count
        End Get
    End Property

    Public ReadOnly Property Hash() As Hashtable
        Get
            Return InternalHashTable
        End Get
    End Property

    Public Sub New(ByVal h As Hashtable)
        If h Is Nothing Then Throw New TGException("TGMsgClass.vb: New Exception hashtable is Nothing")

        InternalHashTable = h
    End Sub

    Public Sub New(ByVal message As TGMsgClass)
        If message Is Nothing Then Throw New TGException("TGMsgClass.vb: New Exception message is Nothing")

        ' Copies the reference, not the entries, so the new message and the original wrap the same
        ' Hashtable.
        InternalHashTable = message.InternalHashTable
    End Sub

    Public Sub New(ByVal messageType As TGClientMsgs)
        InternalHashTable = New Hashtable
        InternalHashTable.Add("MsgType", messageType)
    End Sub

    Protected Sub New()
        InternalHashTable = New Hashtable
    End Sub

    ''' <summary>
    ''' Wraps h without copying it and throws TGException when h is Nothing.
    ''' </summary>
    <ReturnValue("A new TGMsgClass object.")>
    <Description(0, "Creates a new TGMsgClass object.")>
    <Remarks(" The message object will have an empty hashtable.")>
    Public Shared Function GetMsg(ByVal h As Hashtable) As TGMsgClass
        Return New TGMsgClass(h)
    End Function

    <Remarks("If we are using signed messages then a check for a signature will be performed to make sure the message is authentic.")>
    <Description(0, "Creates a new TGMsgClass object from the given string.")>
    <ReturnValue("A new TGMsgClass object if successful, Nothing if the signature was not verified. Throws an exception otherwise.")>
    Public Shared Function GetMsgFromString(ByVal data As String) As TGMsgClass
        If UseSignedMessages Then
            Dim td As TripleDES

            ' The wire string is the MAC followed by the payload, and Substring throws if data is
            ' shorter than HashLength. HashLength counts characters here, matching the Base64 form
            ' of the 8-byte MAC that GetHash returns.
            Dim signature As String = data.Substring(0, TripleDES.HashLength)
            Dim unsignedString As String = data.Substring(TripleDES.HashLength, data.Length - signature.Length)
            unsignedString = unsignedString.TrimEnd(ChrW(13)) 'need to strip off the vbCr that accumulb gets added at the end of our line

            td = New TripleDES
            ' The CR is trimmed before this check because the sender computed the MAC over the
            ' payload without it. A mismatch throws, so this path never returns Nothing.
            If Not td.CheckHash(unsignedString, signature) Then Throw New TGException("TGMsgClass.vb: GetMsgFromString Exception Failed to authenticate the message signature.")

            Return GetMsgFromUnsignedString(unsignedString)
        Else
            Return GetMsgFromUnsignedString(data)
        End If
    End Function

    ''' <summary>
    ''' Reverses GetUnsignedStringFromMsg: Base64-decodes the text, then deserialises through
    ''' TGSerializationBinder, which the formatter consults to resolve each serialised type name. A
    ''' root object that is not a Hashtable fails the CType with InvalidCastException.
    ''' </summary>
    Private Shared Function GetMsgFromUnsignedString(ByVal data As String) As TGMsgClass
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        bf.Binder = New TGSerializationBinder()
        Dim ms As New MemoryStream
        Dim buffer() As Byte = Convert.FromBase64String(data)
        Dim h As Hashtable

        ms.Write(buffer, 0, buffer.Length)
        ms.Position = 0
        h = CType(bf.Deserialize(ms), Hashtable)

        Return New TGMsgClass(h)
    End Function

    <Description(0, "Returns a string version of this TGMsgClass object.")>
    <ReturnValue("A string version of the object if successful, throws an exception otherwise.")>
    <Remarks("If we are using signed messages then a signature will be added to the returned string to indicate that the message is authentic.")>
    Public Overridable Function GetStringFromMsg() As String
        ' Produces the MAC followed by the payload, the exact layout GetMsgFromString splits at
        ' HashLength characters.
        If UseSignedMessages Then
            Dim td As TripleDES
            Dim mac As String

            Dim unsignedString As String = GetUnsignedStringFromMsg()

            td = New TripleDES()
            mac = td.GetHash(unsignedString)

            Return mac + unsignedString
        Else
            Return GetUnsignedStringFromMsg()
        End If
    End Function

    Private Function GetUnsignedStringFromMsg() As String
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New MemoryStream

        bf.Serialize(ms, Hash)
        ' GetBuffer returns the stream's whole internal array, which is usually longer than the
        ' data. Encoding only the first Position bytes keeps the unused tail out of the text.
        Return Convert.ToBase64String(ms.GetBuffer, 0, CInt(ms.Position))
    End Function

    ''' <summary>
    ''' These values travel inside the serialised table, so inserting or reordering members changes
    ''' the meaning of messages from existing peers. Members run 0 to 7, ServerPopup is pinned at
    ''' 10, and the rest continue from 11 to Heartbeat at 25, leaving 8 and 9 unused.
    ''' </summary>
    Enum TGClientMsgs
        Invalid
        ServerConnection
        ClientActivate
        ClientShutdown
        PreValidated              'were we prevalidated?
        FirstMsgFromTGGui
        GamesList
        LocalRelayToApp           'Relayed to local
        ServerPopup = 10
        GameMsg
        LobbyMsg
        RequestFriendsList
        Authentication
        Buddy
        Presence
        PersonData
        Block
        Group
        FindPerson
        QComm
        MsgRoundtripTest
        Download
        UpdateManifest
        Heartbeat
    End Enum

    ''' <summary>
    ''' Most subtype enums reserve 0 for Invalid. BlockMsgSubtype, GameMsgSubtype and
    ''' ServerConnectionMsgSubtype instead give 0 to a real subtype (Block, Game, Connect), so a
    ''' defaulted value there cannot be told apart from that subtype.
    ''' </summary>
    Enum AuthenticationMsgSubtype
        Invalid
        Demand
        Reply
        Succeeded
        Denied
        AccountFound
    End Enum

    Enum BlockMsgSubtype
        Block
        Unblock
    End Enum

    Enum BuddyMsgSubtype
        Invalid
        Invite
        NotFound
        Accept
        Decline
        EndFriendship
        Invited
        NoSelf
    End Enum

    Enum GameMsgSubtype
        Game
        AdminConnected
        AdminDisconnected
        AdminShutdown
        AdminMinimize
        AdminRestore
        StoreDataBlock
        RetrieveDataBlock
        CustomDataBlock
        GameOverResults
    End Enum

    Enum GamesListMsgSubtype
        Invalid
        RequestGamesListAndSubscriptionData
        GamesListAndSubscriptionDataResponse
    End Enum

    Enum GroupMsgSubtype
        Invalid
        Add
        Leave
        Chat
        StatusChange
        DataChange
        SetGame
        GameOn
        GameOff
        Launch
        GetGroups
        Typing
        GameOver
        PlayerAdd
    End Enum

    Enum HeartbeatMsgSubtype          'Msg subtypes for Heartbeat msgs
        Invalid
        Startup
        KeepAlive
        NodeServerShutdown
        NeedServer
        ServerDead
        SendStartup
        ChangeSettings
        NewServer
        HeartbeatServerShutdown   'server is shutting down
    End Enum

    Enum LobbyMsgSubtype
        Invalid
        TreeVersion
        GetPeopleInNode           'Get everyone in a node
        UpdatePeople              'Update of people in a node.
        DeletePeople              'Delete some persons off of the list
        Join                      'Joins a new node
        TreeUpdate                'Updates a node with the latest version (tree version in this case)
    End Enum

    Enum PersonDataMsgSubtype
        Invalid
        Request
        RequestResponse
        SetMyData
        SetMyDataResponse
    End Enum

    Enum QCommMsgSubtype
        Invalid                   'Invalid null msg
        GroupHandoff
        RegisterDaemon
        GameOver
        GroupDead
    End Enum

    Enum ServerConnectionMsgSubtype
        Connect
        Connected
        Disconnect
        ConnectFailed
        VersionMismatch
    End Enum

    ''' <summary>
    ''' Raises TGException for a duplicate before Hashtable.Add would raise its own exception.
    ''' Remove likewise refuses a missing key, where Hashtable.Remove would silently do nothing.
    ''' </summary>
    Public Sub Add(ByVal key As Object, ByVal value As Object)
        If Contains(key) Then Throw New TGException("TGMsgClass.vb: Add Exception message already contains key")

        InternalHashTable.Add(key, value)
    End Sub

    Public Sub Remove(ByVal key As Object)
        If Not Contains(key) Then Throw New TGException("TGMsgClass.vb: Remove Exception message does not contain key")

        InternalHashTable.Remove(key)
    End Sub

    Public Function Contains(ByVal key As Object) As Boolean
        Return InternalHashTable.Contains(key)
    End Function

    Public Overrides Function ToString() As String          'overrides object.ToString()
        Return Dump()
    End Function

    ''' <summary>
    ''' Lists each field as its key right-aligned to 18 characters, ' = ', then the value. Strings
    ''' are shown without quotes, unlike the shared Dump.
    ''' </summary>
    Public Function Dump() As String
        Dim s As String = ""

        For Each de As DictionaryEntry In InternalHashTable
            Dim sData As String

            If de.Value Is Nothing Then
                sData = "<nothing>"
            ElseIf de.Value.GetType.IsPrimitive Then
                sData = CStr(de.Value)
            ElseIf Type = TGClientMsgs.GameMsg AndAlso de.Key.GetType Is GetType(String) AndAlso de.Key = "Data" Then          'customdatablock
                Try
                    'deserialialize to pull out the fields in the hashtable
                    Dim ba() As Byte = CType(de.Value, Byte())
                    Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
                    bf.Binder = New TGSerializationBinder()
                    Dim ms As New MemoryStream(ba)
                    Dim h As Hashtable = CType(bf.Deserialize(ms), Hashtable)

                    sData = Dump(h, 1)
                Catch ex As Exception
                    sData = de.Value.ToString
                End Try
            Else
                sData = de.Value.ToString
            End If

            s = s & CStr(de.Key).PadLeft(18, " "c) & " = " & sData & vbCrLf
        Next

        Return s
    End Function

    Public Shared Function Dump(ByVal data As Object) As String
        Return Dump(data, 0)
    End Function

    ''' <summary>
    ''' Recurses through nested Hashtables; any other type falls back to ToString. Each entry is
    ''' indented by one space plus 23 per level. Because a 20-character padded key plus ' = ' is 23
    ''' characters, keys at level 1 start in the same column (25) as values at level 0.
    ''' </summary>
    Public Shared Function Dump(ByVal data As Object, ByVal level As Integer) As String
        If data Is Nothing Then
            Return "<nothing>"
        ElseIf data.GetType.IsPrimitive Then
            Return CStr(data)
        ElseIf data.GetType() Is GetType(String) Then
            Return """" + CStr(data) + """"
        ElseIf data.GetType() Is GetType(Hashtable) Then
            Dim h As Hashtable = CType(data, Hashtable)
            Dim s As String = "HashTable (" + CStr(h.Count) + " items)" + vbCrLf

            For Each de As DictionaryEntry In h
                s += " " + New String(" "c, 23 * level) + CStr(de.Key).PadRight(20, " "c) + " = " + Dump(de.Value, level + 1) + vbCrLf
            Next

            Return s
        Else
            Return data.ToString
        End If
    End Function
End Class

''' <summary>
''' Carries the same Hashtable message but encrypts its Base64 serialisation with crypt instead of
''' MAC-signing it. Both sides must therefore use the same key and IV.
''' </summary>
Public NotInheritable Class TGPrivateMsgClass
    Inherits TGMsgClass

    ''' <summary>
    ''' Every constructor sets this, using the default key unless privateKey is given; Initialize
    ''' replaces it.
    ''' </summary>
    Private crypt As TripleDES

    Public Sub New(ByVal h As Hashtable)
        MyBase.New(h)
        crypt = New TripleDES
    End Sub

    Public Sub New(ByVal message As TGMsgClass)
        MyBase.New(message)
        crypt = New TripleDES
    End Sub

    Public Sub New(ByVal messageType As TGClientMsgs)
        MyBase.New(messageType)
        crypt = New TripleDES
    End Sub

    Public Sub New(ByVal h As Hashtable, ByVal privateKey() As Byte)
        MyBase.New(h)
        crypt = New TripleDES(privateKey)
    End Sub

    Public Sub New(ByVal message As TGMsgClass, ByVal privateKey() As Byte)
        MyBase.New(message)
        crypt = New TripleDES(privateKey)
    End Sub

    Public Sub New(ByVal messageType As TGClientMsgs, ByVal privateKey() As Byte)
        MyBase.New(messageType)
        crypt = New TripleDES(privateKey)
    End Sub

    ''' <summary>
    ''' Implicitly runs the base parameterless constructor, so the message starts with an empty
    ''' table and no 'MsgType'.
    ''' </summary>
    Protected Sub New()
        crypt = New TripleDES
    End Sub

    ''' <summary>
    ''' Uses the same IV as TripleDES(key), so this matches the privateKey constructors. It must run
    ''' before GetStringFromMsg or GetMsgFromString for the new key to apply.
    ''' </summary>
    Public Sub Initialize(ByVal key() As Byte)
        Dim iv() As Byte
        iv = New Byte() {8, 7, 6, 5, 4, 3, 2, 1}
        crypt = New TripleDES(key, iv)
    End Sub

    ''' <summary>
    ''' Reverses GetStringFromMsg: decrypts to the Base64 text, then decodes and deserialises it.
    ''' Returns a plain TGMsgClass rather than a TGPrivateMsgClass. A wrong key or IV usually makes
    ''' Decrypt throw on invalid padding.
    ''' </summary>
    <Description(0, "Creates a new TGMsgClass object from the given string.")>
    <ReturnValue("A new TGMsgClass object if successful, throws an exception otherwise.")>
    <Remarks("The string will be decrypted using our TripleDes encryption library.")>
    Public Function GetMsgFromString(ByVal data As String) As TGMsgClass
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        bf.Binder = New TGSerializationBinder()
        Dim ms As New MemoryStream

        Dim buffer() As Byte = Convert.FromBase64String(crypt.Decrypt(data))
        Dim h As Hashtable

        ms.Write(buffer, 0, buffer.Length)
        ms.Position = 0
        h = CType(bf.Deserialize(ms), Hashtable)

        Return New TGMsgClass(h)
    End Function

    <Description(0, "Returns a string from the given TGMsgClass object.")>
    <ReturnValue("A new TGMsgClass object if successful, throws an exception otherwise.")>
    <Remarks("This function will encrypt the returned string using our TripleDES encryption library.")>
    Public Overrides Function GetStringFromMsg() As String
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
        Dim ms As New MemoryStream
        Dim returnString As String

        bf.Serialize(ms, Hash)
        ' Bounded by Position for the same reason as GetUnsignedStringFromMsg. Encrypt then
        ' Base64-encodes the ciphertext, so the result is plain ASCII text.
        returnString = Convert.ToBase64String(ms.GetBuffer, 0, CInt(ms.Position))

        Return crypt.Encrypt(returnString)
    End Function

End Class
