Imports MessengerDotNET.Msnp
Imports Xunit

''' <summary>
''' The rules that the client rests on: status codes and names, list roles and flags, and the
''' challenge response.
''' </summary>
Public Class RuleTests
  ''' <summary>
  ''' GetValues returns an untyped Array; the cast gives a typed array in declaration order.
  ''' </summary>
  Private Shared Function Statuses() As Contact.OnlineStatus()
    Return CType([Enum].GetValues(GetType(Contact.OnlineStatus)), Contact.OnlineStatus())
  End Function

  <Fact()> _
  Public Sub StatusCodesMapBothWays()
    For Each status As Contact.OnlineStatus In Statuses()
      ' Offline is skipped because it has no code, as the Assert.Null below shows.
      If status = Contact.OnlineStatus.Offline Then Continue For
      Dim c As New Contact()
      ' Setting the code must set Status, and reading it back must give the same code.
      c.StatusCode = Contact.GetStatusCode(status)
      Assert.Equal(status, c.Status)
      Assert.Equal(Contact.GetStatusCode(status), c.StatusCode)
    Next
    Assert.Null(Contact.GetStatusCode(Contact.OnlineStatus.Offline))

    ' An unknown code changes nothing.
    Dim away As New Contact()
    away.Status = Contact.OnlineStatus.Away
    ' This shows that an unrecognised code leaves the old status in place.
    away.StatusCode = "XYZ"
    Assert.Equal(Contact.OnlineStatus.Away, away.Status)
  End Sub

  <Fact()> _
  Public Sub RolesAreAddedRemovedAndPackedIntoTheListFlag()
    Dim c As New Contact()
    c.AddRole(Contact.MemberRole.Allow)
    c.AddRole(Contact.MemberRole.Block)
    c.AddRole(Contact.MemberRole.Forward)
    ' A combined mask matches when any of its bits is held: Allow alone satisfies Allow Or
    ' Reverse, while Reverse alone fails.
    Assert.True(c.HasRole(Contact.MemberRole.Allow Or Contact.MemberRole.Reverse))
    Assert.False(c.HasRole(Contact.MemberRole.Reverse))
    ' Allow wins over Block; Forward adds 2.
    Assert.Equal(CByte(3), c.GetListFlag())

    c.RemoveRole(Contact.MemberRole.Allow)
    ' Removing Reverse, which was never added, changes nothing.
    c.RemoveRole(Contact.MemberRole.Reverse)
    Assert.Equal(Contact.MemberRole.Block Or Contact.MemberRole.Forward, c.MemberRoles)
    ' Block gives 4 and Forward gives 2, for a total of 6.
    Assert.Equal(CByte(6), c.GetListFlag())

    ' Forward counts only for messenger users.
    c.IsMessengerUser = False
    ' Only Block's 4 remains.
    Assert.Equal(CByte(4), c.GetListFlag())
  End Sub

  <Fact()> _
  Public Sub StatusNamesMapBothWays()
    For Each status As Contact.OnlineStatus In Statuses()
      ' Every status, Offline included, has a name that maps back to it.
      Assert.Equal(status, Helper.GetStatusFromName(Helper.GetNameFromStatus(status)))
    Next
    ' An unknown name, or Nothing, falls back to Offline.
    Assert.Equal(Contact.OnlineStatus.Offline, Helper.GetStatusFromName("Available"))
    Assert.Equal(Contact.OnlineStatus.Offline, Helper.GetStatusFromName(Nothing))
  End Sub

  <Fact()> _
  Public Sub ChallengeResponseIs32LowercaseHexDigitsAndRepeatable()
    Dim response As String = ChallengeResponder.GetChallengeResponse("YOUR_PRODUCT_KEY", "YOUR_PRODUCT_ID", "13038318816579321232")

    ' Only the form of the result is checked: 32 lowercase hex digits.
    Assert.Matches("^[0-9a-f]{32}$", response)
    Assert.Equal(response, ChallengeResponder.GetChallengeResponse("YOUR_PRODUCT_KEY", "YOUR_PRODUCT_ID", "13038318816579321232"))
    ' Changing the challenge's last digit must change the response.
    Assert.NotEqual(response, ChallengeResponder.GetChallengeResponse("YOUR_PRODUCT_KEY", "YOUR_PRODUCT_ID", "13038318816579321233"))
  End Sub
End Class
