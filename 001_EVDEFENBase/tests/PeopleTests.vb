Imports System.Runtime.Serialization.Formatters.Binary

Public Class PeopleTests
    ''' <summary>
    ''' Uses a BinaryFormatter with no binder set, so each class's own serialization code is tested
    ''' apart from the binder.
    ''' </summary>
    Friend Shared Function RoundTrip(Of T)(ByVal value As T) As T
        Dim ms As New MemoryStream()
        Dim bf As New BinaryFormatter()
        bf.Serialize(ms, value)
        ms.Position = 0
        Return CType(bf.Deserialize(ms), T)
    End Function

    <Fact>
    Public Sub GroupJoinAndLeaveStates()
        Dim a As Guid = Guid.NewGuid(), b As Guid = Guid.NewGuid()
        Dim g As New GroupClass("room")
        Assert.False(g.IsPlayerJoined(a))
        ' State is kept per player: joining two players gives a PlayingCount of 2, and unjoining a
        ' leaves b still joined.
        g.SetPlayerState(a, GroupClass.PlayerState.Joined)
        g.SetPlayerState(b, GroupClass.PlayerState.Joined)
        Assert.True(g.IsPlayerJoined(a))
        Assert.True(g.IsPlayerJoined(b))
        Assert.Equal(2, g.PlayingCount)
        g.SetPlayerState(a, GroupClass.PlayerState.NotJoined)
        Assert.Equal(GroupClass.PlayerState.NotJoined, g.GetPlayerState(a))
        Assert.True(g.IsPlayerJoined(b))
        g.SetPlayerState(b, GroupClass.PlayerState.NotJoined)
        Assert.False(g.IsPlayerJoined(b))
    End Sub

    <Fact>
    Public Sub GroupPlayersRejectDuplicatesAndUnknowns()
        Dim p As New PersonClass()
        Dim g As New GroupClass("chess", p)
        ' The constructor that takes a person already adds it as a player, so adding it again
        ' throws. Removing it a second time also throws.
        Assert.Throws(Of TGException)(Sub() g.PlayerAdd(p))
        g.PlayerRemove(p.Id)
        Assert.Throws(Of TGException)(Sub() g.PlayerRemove(p.Id))
    End Sub

    <Fact>
    Public Sub GroupSerializationRoundTrip()
        Dim p As New PersonClass(Guid.NewGuid(), "ann", "acct", PersonClass.UserStatus.Buddy, PersonClass.UserPresence.Online)
        Dim g As New GroupClass("chess", p)
        g.Name = "room"
        g.State = GroupClass.GroupState.Game
        ' A setting, a state and a joined player are set before the round trip, so all of them are
        ' checked after deserializing.
        g.Settings("Speed") = 3
        g.SetPlayerState(p.Id, GroupClass.PlayerState.Joined)
        Dim back As GroupClass = RoundTrip(g)
        Assert.Equal(g.Id, back.Id)
        Assert.Equal("room", back.Name)
        Assert.Equal("chess", back.GameName)
        Assert.Equal(GroupClass.GroupState.Game, back.State)
        Assert.Equal(3, back.Settings("Speed"))
        Assert.True(back.IsPlayerJoined(p.Id))
        ' Players is keyed by the person's Id and holds PersonClass values.
        Assert.Equal("ann", CType(back.Players(p.Id), PersonClass).Nick)
    End Sub

    <Fact>
    Public Sub PersonSerializationRoundTrip()
        Dim p As New PersonClass(Guid.NewGuid(), "bob", "acct", PersonClass.UserStatus.PendingIn, PersonClass.UserPresence.Away, "here")
        p.ParentId = Guid.NewGuid()
        Dim back As PersonClass = RoundTrip(p)
        Assert.Equal(p.Id, back.Id)
        Assert.Equal(p.ParentId, back.ParentId)
        Assert.Equal("bob", back.Nick)
        Assert.Equal("acct", back.AccountName)
        Assert.Equal("here", back.Location)
        Assert.Equal(PersonClass.UserStatus.PendingIn, back.Status)
        Assert.Equal(PersonClass.UserPresence.Away, back.Presence)
        ' A default person has a Nick of Nothing, and the round trip keeps it as Nothing rather
        ' than an empty string.
        Assert.Null(RoundTrip(New PersonClass()).Nick)
    End Sub

    <Fact>
    Public Sub PersonToolTipFollowsStatus()
        Dim p As New PersonClass(Guid.NewGuid(), "cy", "a", PersonClass.UserStatus.Buddy, PersonClass.UserPresence.Playing)
        ' Blocked, PendingIn and PendingOut each have their own text. Buddy and Unused fall back
        ' to "<nick> is <presence>".
        Assert.Equal("cy is Playing", p.ToolTip())
        p.Status = PersonClass.UserStatus.Blocked
        Assert.Equal("You have blocked cy", p.ToolTip())
        ' A blocked person is not available for chat.
        Assert.False(p.IsAvailableForChat)
        p.Status = PersonClass.UserStatus.PendingIn
        Assert.Equal("cy has invited you.", p.ToolTip())
        p.Status = PersonClass.UserStatus.PendingOut
        Assert.Equal("You have invited cy.", p.ToolTip())
        p.Status = PersonClass.UserStatus.Unused
        p.Presence = PersonClass.UserPresence.Offline
        Assert.Equal("cy is Offline", p.ToolTip())
    End Sub

    <Fact>
    Public Sub LobbyItemSerializationRoundTrip()
        Dim item As New LobbyItemClass With {.Id = Guid.NewGuid(), .ParentId = Guid.NewGuid(), .Name = "Cards",
            .ImageIndex = 2, .SelectedImageIndex = 3, .Type = LobbyItemClass.ItemType.Game}
        Dim back As LobbyItemClass = RoundTrip(item)
        Assert.Equal(item.Id, back.Id)
        Assert.Equal(item.ParentId, back.ParentId)
        Assert.Equal("Cards", back.Name)
        ' The image indexes are Bytes, so the expected values are converted with CByte.
        Assert.Equal(CByte(2), back.ImageIndex)
        Assert.Equal(CByte(3), back.SelectedImageIndex)
        Assert.Equal(LobbyItemClass.ItemType.Game, back.Type)
        ' GetHashCode hashes the item passed to it. It matches after a round trip and changes once
        ' the argument's Id changes.
        Assert.Equal(item.GetHashCode(item), back.GetHashCode(back))
        back.Id = Guid.NewGuid()
        Assert.NotEqual(item.GetHashCode(item), item.GetHashCode(back))
    End Sub
End Class
