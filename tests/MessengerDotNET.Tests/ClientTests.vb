Imports MessengerDotNET.Msnp
Imports Xunit

''' <summary>
''' Sign-in, the contact list, presence and sign-out through MsnpClient, as frmMain uses it,
''' against the stand-in servers.
''' </summary>
Public Class ClientTests
  Implements IDisposable

  ''' <summary>
  ''' Each client a test creates is kept here so that Dispose can dispose it afterwards, including
  ''' clients the test never holds in a variable, such as the second client in
  ''' SignInElsewhereSignsThisClientOut.
  ''' </summary>
  Private ReadOnly _clients As New List(Of MsnpClient)

  Public Sub New()
    ' xUnit builds a new instance of the class for each test, so this read of StandIn.Server runs
    ' before every test; the local itself is never used.
    Dim unused As MsnpServer.StandInServer = StandIn.Server
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    For Each client As MsnpClient In _clients
      client.Dispose()
    Next
  End Sub

  Private Function NewClient() As MsnpClient
    Dim client As New MsnpClient()
    _clients.Add(client)
    Return client
  End Function

  ''' <summary>
  ''' Signs in and waits for the contact list and the server's reply to the initial status.
  ''' </summary>
  Private Function SignedInClient(ByVal name As String, Optional ByVal password As String = StandIn.Password) As MsnpClient
    Dim client As MsnpClient = Me.NewClient()
    client.SignIn(name, password, Contact.OnlineStatus.Online)
    ' Waiting for SignedIn alone is not enough: the user's own contact must exist and show Online,
    ' which the comment above calls the server's reply to the initial status.
    StandIn.WaitFor(Function() client.SignedIn AndAlso client.UserContact IsNot Nothing AndAlso client.UserContact.Status = Contact.OnlineStatus.Online, name & " signed in")
    Return client
  End Function

  <Fact()> _
  Public Sub SignInSucceedsWithTheProfileNickname()
    Dim client As MsnpClient = Me.NewClient()
    Dim succeeded As Boolean
    AddHandler client.UserSignInSucceeded, Sub(s, e) succeeded = True
    client.SignIn(StandIn.UserName, StandIn.Password, Contact.OnlineStatus.Online)

    StandIn.WaitFor(Function() succeeded, "UserSignInSucceeded")
    Assert.True(client.SignedIn)
    Assert.Equal("User Name", client.UserDisplayName)

    ' A password outside ASCII reaches the sign-in service as typed.
    Me.SignedInClient("dora@mail.example", "pässword")
  End Sub

  <Fact()> _
  Public Sub WrongPasswordIsRefusedWithTheFault()
    Dim client As MsnpClient = Me.NewClient()
    Dim fault As AuthorizationFailedEventArgs = Nothing
    AddHandler client.UserSignInFailed, Sub(s, e) fault = CType(e, AuthorizationFailedEventArgs)
    client.SignIn(StandIn.UserName, "wrong", Contact.OnlineStatus.Online)

    StandIn.WaitFor(Function() fault IsNot Nothing, "UserSignInFailed")
    ' A wrong password fails the account check before the ticket is looked at, so the client must
    ' report this code and this message exactly as SignInFault builds them.
    Assert.Equal("wsse:FailedAuthentication", fault.FaultCode)
    Assert.Equal("The name or the password is wrong.", fault.FaultMessage)
    Assert.False(client.SignedIn)
  End Sub

  <Fact()> _
  Public Sub ContactListIsReceivedAndSentToTheServer()
    Dim client As MsnpClient = Me.NewClient()
    Dim received As Boolean
    AddHandler client.UserContactListReceived, Sub(s, e) received = True
    ' Busy is used instead of Online so that the end of the test can tell that the initial CHG
    ' carried this status: the session should hold BSY.
    client.SignIn(StandIn.UserName, StandIn.Password, Contact.OnlineStatus.Busy)
    StandIn.WaitFor(Function() received, "UserContactListReceived")

    Assert.Equal(New String() {"Friends", "Work"}, client.GroupList.ConvertAll(Function(g) g.Name).ToArray())
    Dim roles As New Dictionary(Of String, Contact.MemberRole)
    For Each c As Contact In client.ContactList
      roles(c.PassportName) = c.MemberRoles
    Next
    ' Forward and Reverse are expected on all three contacts. Reverse comes from the accounts
    ' whose contacts include this user, so each of the three accounts must also hold the user.
    Dim seen As Contact.MemberRole = Contact.MemberRole.Forward Or Contact.MemberRole.Reverse
    Assert.Equal(3, roles.Count)
    Assert.Equal(seen Or Contact.MemberRole.Allow, roles("alice@mail.example"))
    Assert.Equal(seen Or Contact.MemberRole.Allow, roles("bob@other.example"))
    Assert.Equal(seen Or Contact.MemberRole.Block, roles("carol@other.example"))
    Dim bob As Contact = client.ContactList.Find(Function(c) c.PassportName = "bob@other.example")
    Assert.Equal("Work", bob.Groups(0).Name)
    Assert.Equal(StandIn.UserName, client.UserContact.PassportName)
    Assert.Equal("User Name", client.UserContact.DisplayName)

    ' The privacy setting, the list, the display name and the initial status reach the server.
    StandIn.WaitFor(Function() StandIn.Server.FindSession(StandIn.UserName).StatusCode IsNot Nothing, "CHG")
    Dim session As MsnpServer.NotificationSession = StandIn.Server.FindSession(StandIn.UserName)
    ' ADL flags add up: Allow 1 plus Forward 2 gives 3, and Block 4 plus Forward 2 gives 6.
    ' Reverse is not among the flags the session records.
    Assert.Equal(3, session.List("alice@mail.example"))
    Assert.Equal(3, session.List("bob@other.example"))
    Assert.Equal(6, session.List("carol@other.example"))
    ' The session keeps the PRP MFN value without decoding it, so the space in the display name
    ' arrives as a plus sign.
    Assert.Equal("User+Name", session.Nickname)
    Assert.Equal("BSY", session.StatusCode)
  End Sub

  <Fact()> _
  Public Sub ContactPresenceFollowsTheServer()
    Dim user As MsnpClient = Me.SignedInClient(StandIn.UserName)
    Dim changes As New List(Of Contact.OnlineStatus)
    ' This handler is added before the failing one, so it records each change before that one
    ' throws.
    AddHandler user.ContactStatusChanged, Sub(s, e)
                                            If e.Contact.PassportName = StandIn.ContactName Then SyncLock changes : changes.Add(e.Contact.Status) : End SyncLock
                                          End Sub
    ' A handler that fails stops none of the later commands.
    AddHandler user.ContactStatusChanged, Sub(s, e) Throw New InvalidOperationException("A failing handler.")

    ' When alice's first CHG arrives, NotifyWatchers sends NLN to the user, because the user holds
    ' alice on the forward list and alice does not block the user.
    Dim alice As MsnpClient = Me.SignedInClient(StandIn.ContactName)
    StandIn.WaitFor(Function() changes.Contains(Contact.OnlineStatus.Online), "alice online")
    alice.UserStatus = Contact.OnlineStatus.Busy
    StandIn.WaitFor(Function() changes.Contains(Contact.OnlineStatus.Busy), "alice busy")
    ' Sign-out ends alice's session. Run then clears her status, and NotifyWatchers sends FLN
    ' because she is no longer visible.
    alice.SignOut()
    StandIn.WaitFor(Function() changes.Contains(Contact.OnlineStatus.Offline), "alice offline")

    ' The comparison is exact and in order, so a repeated or missing change also fails.
    Assert.Equal(New Contact.OnlineStatus() {Contact.OnlineStatus.Online, Contact.OnlineStatus.Busy, Contact.OnlineStatus.Offline}, changes.ToArray())
  End Sub

  <Fact()> _
  Public Sub OwnStatusFollowsTheServersReply()
    Dim client As MsnpClient = Me.SignedInClient(StandIn.UserName)
    client.UserStatus = Contact.OnlineStatus.Away

    StandIn.WaitFor(Function() client.UserStatus = Contact.OnlineStatus.Away, "CHG reply")
    Assert.Equal(Contact.OnlineStatus.Away, client.UserContact.Status)
    Assert.Equal("AWY", StandIn.Server.FindSession(StandIn.UserName).StatusCode)
  End Sub

  <Fact()> _
  Public Sub SignOutIsRequestedAndEmptiesTheLists()
    Dim client As MsnpClient = Me.SignedInClient(StandIn.UserName)
    Dim signOut As UserSignedOutEventArgs = Nothing
    AddHandler client.UserSignOut, Sub(s, e) signOut = e
    client.SignOut()

    ' The test checks these right after SignOut without waiting, so the event and the emptied
    ' lists must already be in place when SignOut returns.
    Assert.Equal(UserSignedOutEventArgs.SignOutCause.Requested, signOut.Cause)
    Assert.False(client.SignedIn)
    Assert.Empty(client.ContactList)
    Assert.Empty(client.GroupList)
    ' FindSession only finds signed-in sessions, and Run removes the session once the connection
    ' has closed.
    StandIn.WaitFor(Function() StandIn.Server.FindSession(StandIn.UserName) Is Nothing, "server session closed")
  End Sub

  <Fact()> _
  Public Sub SignInElsewhereSignsThisClientOut()
    Dim first As MsnpClient = Me.SignedInClient(StandIn.UserName)
    Dim signOut As UserSignedOutEventArgs = Nothing
    AddHandler first.UserSignOut, Sub(s, e) signOut = e
    Me.SignedInClient(StandIn.UserName)

    StandIn.WaitFor(Function() signOut IsNot Nothing, "UserSignOut")
    Assert.Equal(UserSignedOutEventArgs.SignOutCause.OtherClientSignedIn, signOut.Cause)
    Assert.False(first.SignedIn)
    Assert.Empty(first.ContactList)
    Assert.Empty(first.GroupList)
  End Sub

  <Fact()> _
  Public Sub ServerChallengeIsAnsweredAndAccepted()
    Dim client As MsnpClient = Me.SignedInClient(StandIn.UserName)

    StandIn.WaitFor(Function() StandIn.Server.FindSession(StandIn.UserName).ChallengeAccepted, "QRY")
    client.UserStatus = Contact.OnlineStatus.Idle
    StandIn.WaitFor(Function() client.UserStatus = Contact.OnlineStatus.Idle, "the session going on")
  End Sub
End Class
