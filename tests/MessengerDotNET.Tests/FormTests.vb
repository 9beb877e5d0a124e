Imports System.IO
Imports System.Windows.Forms
Imports MessengerDotNET.Msnp
Imports Xunit

''' <summary>
''' The main window, through frmMain as the program builds it, against the stand-in servers.
''' </summary>
Public Class FormTests
  Implements IDisposable

  ''' <summary>
  ''' xUnit builds a new instance for each test, so every test gets its own window, and Dispose
  ''' closes it.
  ''' </summary>
  Private ReadOnly _form As New frmMain()
  ''' <summary>
  ''' These are the extra clients from SignInElsewhere, kept so Dispose can release them even when a
  ''' test fails partway through.
  ''' </summary>
  Private ReadOnly _others As New List(Of MsnpClient)

  Public Sub New()
    ' Reading StandIn.Server starts the servers on first use, before the window tries to connect;
    ' the local exists only to force that read.
    Dim unused As MsnpServer.StandInServer = StandIn.Server
    ' Showing the window and pumping messages once lets its load and layout run before any test
    ' touches the controls.
    _form.Show()
    Application.DoEvents()
  End Sub

  ''' <summary>
  ''' The other clients go first, then the window is closed, which signs the user out (see
  ''' ClosingTheWindowSignsOut).
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    For Each client As MsnpClient In _others
      client.Dispose()
    Next
    _form.Close()
    _form.Dispose()
  End Sub

  Private ReadOnly Property Groups() As TreeNodeCollection
    Get
      ' The contact view is read as a TreeView; its top-level nodes are the groups.
      Return CType(_form.cvwContacts, TreeView).Nodes
    End Get
  End Property

  Private ReadOnly Property Client() As MsnpClient
    Get
      Return _form.cvwContacts.Client
    End Get
  End Property

  ''' <summary>
  ''' Presses Sign In and waits for the contact tree and the server's reply to the initial status.
  ''' </summary>
  Private Sub SignIn()
    _form.bSignIn.PerformClick()
    ' Two groups are not enough: the wait also needs UserContact to exist and to have left
    ' Offline, so later steps see the status the server accepted.
    StandIn.WaitFor(Function() Me.Groups.Count = 2 AndAlso Me.Client.UserContact IsNot Nothing AndAlso Me.Client.UserContact.Status <> Contact.OnlineStatus.Offline, "the contact tree")
  End Sub

  ''' <summary>
  ''' This is a window-less client. Under ContactName the server reports its presence to the form;
  ''' under UserName it takes over the form's session.
  ''' </summary>
  Private Function SignInElsewhere(ByVal name As String) As MsnpClient
    Dim other As New MsnpClient()
    _others.Add(other)
    other.SignIn(name, StandIn.Password, Contact.OnlineStatus.Online)
    Return other
  End Function

  <Fact()> _
  Public Sub StartListsEveryStatusButOfflineWithOnlineSelected()
    Dim names As New List(Of String)
    ' The expected order is the enum's declaration order with Offline left out.
    For Each status As Contact.OnlineStatus In [Enum].GetValues(GetType(Contact.OnlineStatus))
      If status <> Contact.OnlineStatus.Offline Then names.Add(Helper.GetNameFromStatus(status))
    Next

    Assert.Equal(names.ToArray(), _form.cbStatus.Items.Cast(Of String)().ToArray())
    Assert.Equal("Online", _form.cbStatus.SelectedItem)
    Assert.False(_form.tbDisplayName.Enabled)
  End Sub

  <Fact()> _
  Public Sub SignInEnablesTheDisplayNameWithTheNickname()
    _form.bSignIn.PerformClick()

    ' Enabled is set only after the sign-in completes, so the test waits instead of asserting
    ' right after the click.
    StandIn.WaitFor(Function() _form.tbDisplayName.Enabled, "the display-name box")
    Assert.Equal("User Name", _form.tbDisplayName.Text)
  End Sub

  <Fact()> _
  Public Sub ContactTreeShowsGroupsAndFollowsPresence()
    Me.SignIn()
    Dim friends As TreeNode = Me.Groups(0)
    ' Counts read online/total, and no contact is signed in yet.
    Assert.Equal("Friends (0/2)", friends.Text)
    Assert.Equal("Work (0/1)", Me.Groups(1).Text)
    Assert.Equal(New String() {"Alice", "Carol"}, friends.Nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray())
    Assert.Equal("Bob", Me.Groups(1).Nodes(0).Text)

    ' The status is drawn beside the name, so the contact's row must be repainted.
    Dim repainted As New List(Of Drawing.Rectangle)
    ' Repaints are recorded from here on, so the test can check that the contact's row was redrawn
    ' and not just the group caption.
    AddHandler _form.cvwContacts.Invalidated, Sub(s, e) repainted.Add(e.InvalidRect)
    Dim alice As MsnpClient = Me.SignInElsewhere(StandIn.ContactName)
    StandIn.WaitFor(Function() friends.Text = "Friends (1/2)", "alice online in the tree")
    Assert.Equal(Contact.OnlineStatus.Online, CType(friends.Nodes(0).Tag, Contact).Status)
    ' Any invalidated rectangle that overlaps Alice's row passes this check.
    Assert.Contains(repainted, Function(r) r.IntersectsWith(friends.Nodes(0).Bounds))
    alice.SignOut()
    StandIn.WaitFor(Function() friends.Text = "Friends (0/2)", "alice offline in the tree")
  End Sub

  <Fact()> _
  Public Sub ChoosingAStatusSendsIt()
    Me.SignIn()
    ' Setting SelectedItem raises the same selection change a user would, which sends the new
    ' status.
    _form.cbStatus.SelectedItem = "Be Right Back"

    StandIn.WaitFor(Function() Me.Client.UserStatus = Contact.OnlineStatus.BeRightBack, "the CHG reply")
    ' On the server, the session holds BRB, the code for Be Right Back.
    Assert.Equal("BRB", StandIn.Server.FindSession(StandIn.UserName).StatusCode)
  End Sub

  <Fact()> _
  Public Sub WriteContactListTracesOneLinePerContact()
    Me.SignIn()
    Dim output As New StringWriter()
    Dim listener As New TextWriterTraceListener(output)
    ' The listener is attached only around the click, so only this button's trace lines are
    ' captured; Finally detaches it because Trace.Listeners is shared by the whole process.
    Trace.Listeners.Add(listener)
    Try
      _form.bWriteContactList.PerformClick()
    Finally
      Trace.Listeners.Remove(listener)
    End Try

    ' The split accepts both line endings, so the result does not depend on the writer's newline.
    Dim lines() As String = output.ToString().Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    Assert.Contains("alice@mail.example                   1002                     AL    FL RL ", lines)
    Assert.Contains("bob@other.example                    1003                     AL    FL RL ", lines)
    ' Carol shows BL where the others show AL.
    Assert.Contains("carol@other.example                  1004                        BL FL RL ", lines)
  End Sub

  <Fact()> _
  Public Sub SignOutDisablesTheDisplayNameAndEmptiesTheTree()
    Me.SignIn()
    _form.bSignOut.PerformClick()

    ' The reset happens at once, with no wait; only the server's session ends later.
    Assert.False(_form.tbDisplayName.Enabled)
    Assert.Equal(0, Me.Groups.Count)
    StandIn.WaitFor(Function() StandIn.Server.FindSession(StandIn.UserName) Is Nothing, "the server session closed")
  End Sub

  <Fact()> _
  Public Sub ClosingTheWindowSignsOut()
    Me.SignIn()
    _form.Close()

    StandIn.WaitFor(Function() StandIn.Server.FindSession(StandIn.UserName) Is Nothing, "the server session closed")
  End Sub

  <Fact()> _
  Public Sub SignInElsewhereResetsTheWindow()
    Me.SignIn()
    ' The sign-out arrives on the client's thread, and the controls must be reset on their own.
    Control.CheckForIllegalCrossThreadCalls = True
    Try
      ' Signing in with the user's own name ends the form's session from the server side.
      Me.SignInElsewhere(StandIn.UserName)

      StandIn.WaitFor(Function() Not _form.tbDisplayName.Enabled, "the display-name box disabled")
      StandIn.WaitFor(Function() Me.Groups.Count = 0, "the tree emptied")
    Finally
      Control.CheckForIllegalCrossThreadCalls = False
    End Try
  End Sub
End Class
