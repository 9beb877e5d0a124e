''' <summary>
''' Converts between contact online statuses and the display names shown in the status box, in both
''' directions. The two tables must use identical strings so a name produced by GetNameFromStatus
''' maps back to the same status; Hidden, for example, shows as "Appear Offline".
''' </summary>
Friend Class Helper
  Public Shared Function GetNameFromStatus(ByVal status As Msnp.Contact.OnlineStatus) As String
    Select Case status
      Case Msnp.Contact.OnlineStatus.Online
        Return "Online"
      Case Msnp.Contact.OnlineStatus.Busy
        Return "Busy"
      Case Msnp.Contact.OnlineStatus.Idle
        Return "Idle"
      Case Msnp.Contact.OnlineStatus.BeRightBack
        Return "Be Right Back"
      Case Msnp.Contact.OnlineStatus.Away
        Return "Away"
      Case Msnp.Contact.OnlineStatus.OnThePhone
        Return "On The Phone"
      Case Msnp.Contact.OnlineStatus.OutToLunch
        Return "Out To Lunch"
      Case Msnp.Contact.OnlineStatus.Hidden
        Return "Appear Offline"
      Case Msnp.Contact.OnlineStatus.Offline
        Return "Offline"
      ' A status with no case here yields an empty string.
      Case Else
        Return String.Empty
    End Select
  End Function

  Public Shared Function GetStatusFromName(ByVal statusName As String) As Msnp.Contact.OnlineStatus
    Select Case statusName
      Case "Online"
        Return Msnp.Contact.OnlineStatus.Online
      Case "Busy"
        Return Msnp.Contact.OnlineStatus.Busy
      Case "Idle"
        Return Msnp.Contact.OnlineStatus.Idle
      Case "Be Right Back"
        Return Msnp.Contact.OnlineStatus.BeRightBack
      Case "Away"
        Return Msnp.Contact.OnlineStatus.Away
      Case "On The Phone"
        Return Msnp.Contact.OnlineStatus.OnThePhone
      Case "Out To Lunch"
        Return Msnp.Contact.OnlineStatus.OutToLunch
      Case "Appear Offline"
        Return Msnp.Contact.OnlineStatus.Hidden
      Case "Offline"
        Return Msnp.Contact.OnlineStatus.Offline
      ' Any unrecognised name, including Nothing or an empty selection, falls back to Offline.
      Case Else
        Return Msnp.Contact.OnlineStatus.Offline
    End Select
  End Function
End Class
