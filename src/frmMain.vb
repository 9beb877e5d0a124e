' Main window that creates the messenger client, fills the status box, and drives sign-in,
' sign-out and status changes. Status strings pass through Helper in both directions, so the box
' holds display names rather than enum values. Client events may arrive on other threads and are
' marshalled back to the UI thread before controls are touched. The client is created on Load and
' disposed on close.
Imports MessengerDotNET.Msnp

Public Class frmMain
  Protected WithEvents _msnpClient As Msnp.MsnpClient

  Private Sub frmMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
    _msnpClient.Dispose()
  End Sub

  Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    _msnpClient = New Msnp.MsnpClient()
    ' Enumerates every OnlineStatus value so the box follows the enum.
    Dim statuses() As Msnp.Contact.OnlineStatus = CType([Enum].GetValues(GetType(Msnp.Contact.OnlineStatus)), Msnp.Contact.OnlineStatus())

    For Each s As Msnp.Contact.OnlineStatus In statuses
      ' Offline is not offered as a choice here.
      If s = Msnp.Contact.OnlineStatus.Offline Then Continue For
      Dim status As String = Helper.GetNameFromStatus(s)
      cbStatus.Items.Add(status)
    Next

    ' This string must match the name GetNameFromStatus returns for Online. Selecting it raises
    ' SelectedIndexChanged, which acts only when SignedIn is true.
    cbStatus.SelectedItem = "Online"
    cvwContacts.Client = _msnpClient
  End Sub

  Private Sub bSignIn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSignIn.Click
    ' The chosen display name is mapped back to a status; an unmatched name yields Offline.
    _msnpClient.SignIn("user@mail.example", "PASSWORD_PLACEHOLDER", Helper.GetStatusFromName(CStr(cbStatus.SelectedItem)))
  End Sub

  Private Sub bSignOut_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bSignOut.Click
    _msnpClient.SignOut()
  End Sub

  Private Sub bWriteContactList_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles bWriteContactList.Click
    For Each c As Contact In _msnpClient.ContactList
      ' Padding and three-character role cells keep the trace output in aligned columns, one blank
      ' cell per missing role.
      Trace.WriteLine(c.PassportName.PadRight(36) & " " & c.Cid.ToString.PadRight(24) & " " & _
                      IIf(c.HasRole(Msnp.Contact.MemberRole.Allow), "AL ", "   ") & _
                      IIf(c.HasRole(Msnp.Contact.MemberRole.Block), "BL ", "   ") & _
                      IIf(c.HasRole(Msnp.Contact.MemberRole.Forward), "FL ", "   ") & _
                      IIf(c.HasRole(Msnp.Contact.MemberRole.Reverse), "RL ", "   "))
    Next
  End Sub

#Region "MsnpClient events"
  Private Sub _msnpClient_UserSignOut(ByVal sender As Object, ByVal e As MessengerDotNET.Msnp.UserSignedOutEventArgs) Handles _msnpClient.UserSignOut
    ' A sign-out from elsewhere arrives on another thread, like UserSignInSucceeded.
    If Me.InvokeRequired Then
      ' Re-enters this handler on the UI thread with the same arguments.
      Me.Invoke(New EventHandler(Of MessengerDotNET.Msnp.UserSignedOutEventArgs)(AddressOf _msnpClient_UserSignOut), sender, e)
    Else
      tbDisplayName.Enabled = False
    End If
  End Sub

  Private Sub _msnpClient_UserSignInFailed(ByVal sender As Object, ByVal e As System.EventArgs) Handles _msnpClient.UserSignInFailed
  End Sub

  ''' <summary>
  ''' Enables and fills the display-name box once sign-in succeeds, after moving to the UI thread if
  ''' needed.
  ''' </summary>
  Private Sub _msnpClient_UserSignInSucceeded(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _msnpClient.UserSignInSucceeded
    If Me.InvokeRequired Then
      Me.Invoke(New EventHandler(Of EventArgs)(AddressOf _msnpClient_UserSignInSucceeded), sender, e)
    Else
      tbDisplayName.Enabled = True
      tbDisplayName.Text = _msnpClient.UserDisplayName
    End If
  End Sub
#End Region

  Private Sub cbStatus_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbStatus.SelectedIndexChanged
    ' Status changes before sign-in are only kept in the box and used at the next sign-in.
    If _msnpClient.SignedIn Then
      _msnpClient.UserStatus = Helper.GetStatusFromName(CStr(cbStatus.SelectedItem))
    End If
  End Sub
End Class
