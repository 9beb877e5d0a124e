Namespace Msnp
  'Represents a TCP client implementing the .NET Messenger Service protocol  
  '(MSNP), with the role of a notification client.
  Friend Class NotificationClient
    Inherits BaseTcpClient

    ''' <summary>
    ''' Shared by every instance. The name and version are sent in the CVR command, and LoginTime
    ''' seconds are added to _unixBeginDate.
    ''' </summary>
    Protected Shared _clientName As String
    Protected Shared _clientVersion As Version
    Protected Shared _unixBeginDate As DateTime

    'The sign-in name
    Protected _accountName As String
    'The authentication ticket received from the server
    Protected _tweenerTicket As String

    'Initial presence status
    Protected _userInitialStatus As Contact.OnlineStatus
    'Current presence status
    Protected _userStatus As Contact.OnlineStatus

    'The user's nickname
    Protected _userDisplayName As String

    'Holds a list of groups that the user's contact list contains 
    Protected _groupList As List(Of Group)
    'Holds a list of contacts that the user's contact list contains 
    Protected _contactList As List(Of Contact)
    'The user contact associated with the logged on account
    Protected _userContact As Contact

    Private _disposedValue As Boolean

    Public Event TweenerTicketReceived( _
        ByVal sender As Object, _
        ByVal e As EventArgs)
    Public Event UserSignIn( _
        ByVal sender As Object, _
        ByVal e As EventArgs)
    Public Event UserSignOut( _
        ByVal sender As Object, _
        ByVal e As UserSignedOutEventArgs)
    Public Event ContactStatusChanged( _
        ByVal sender As Object, _
        ByVal e As ContactStatusChangedEventArgs)

    ''' <summary>
    ''' Sets the shared CVR name and version from this program's assembly, and the Unix epoch.
    ''' </summary>
    Shared Sub New()
      Dim assemblyName As Reflection.AssemblyName = Reflection.Assembly.GetExecutingAssembly().GetName()
      _clientName = assemblyName.Name
      _clientVersion = assemblyName.Version
      _unixBeginDate = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    End Sub
    'Creates an anonymous instance of the NotificationClient class, with an 
    'empty sign-in name
    Public Sub New()
      MyBase.New()

      _disposedValue = False
    End Sub
    'Creates a new instance of the NotificationClient class, with the specified 
    'value for the sign-in name
    Public Sub New(ByVal accountName As String)
      Me.New()

      _accountName = accountName
    End Sub
    'Creates a new instance of the Client class, with the specified values for 
    'the sign-in name and the initial online status
    Public Sub New( _
        ByVal accountName As String, _
        ByVal initialStatus As Contact.OnlineStatus)
      Me.New(accountName)

      _userInitialStatus = initialStatus
    End Sub

    ''' <summary>
    ''' SignOut runs only on the first disposal with disposing True. Base disposal runs even when
    ''' SignOut throws; the exception then skips the flag assignment after the block, so a later
    ''' Dispose tries SignOut again.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
        If Not _disposedValue Then
          If disposing Then
            Me.SignOut()
          End If
        End If
      Finally
        MyBase.Dispose(disposing)
      End Try
      _disposedValue = True
    End Sub

    'Gets or sets the sign-in name
    Public Overloads Property AccountName() As String
      Get
        'Ensure this method isn't called after the object is disposed
        If _disposedValue Then _
            Throw New ObjectDisposedException(Me.GetType().Name)

        Return _accountName
      End Get
      Set(ByVal value As String)
        'Ensure this method isn't called after the object is disposed
        If _disposedValue Then _
          Throw New ObjectDisposedException(Me.GetType().Name)

        _accountName = value
      End Set
    End Property
    'Gets the Tweener authentication ticket provided by the server
    Public ReadOnly Property TweenerTicket() As String
      Get
        Return _tweenerTicket
      End Get
    End Property

    'Gets or sets the nickname
    Public Property UserDisplayName() As String
      Get
        Return _userDisplayName
      End Get
      Set(ByVal value As String)
        _userDisplayName = value
      End Set
    End Property

    'Gets or sets the initial online status
    Public Property InitialStatus() As Contact.OnlineStatus
      Get
        Return _userInitialStatus
      End Get
      Set(ByVal value As Contact.OnlineStatus)
        _userInitialStatus = value
      End Set
    End Property
    'Gets or sets the current online status
    Public Property UserStatus() As Contact.OnlineStatus
      Get
        Return _userStatus
      End Get
      Set(ByVal value As Contact.OnlineStatus)
        ' Only the CHG request is sent here. _userStatus changes when the server's chg reply
        ' arrives, so the getter returns the old status until then.
        Me.SendCommand("CHG", True, Contact.GetStatusCode(value))
        'When receiving a CHG response from the server our status will be set
      End Set
    End Property

    'Gets or sets the list of groups that compose the user's contact list
    Public Overloads Property GroupList() As List(Of Group)
      Get
        Return _groupList
      End Get
      Set(ByVal value As List(Of Group))
        _groupList = value
      End Set
    End Property
    'Gets or sets the list of contacts that compose the user's contact list
    Public Overloads Property ContactList() As List(Of Contact)
      Get
        Return _contactList
      End Get
      Set(ByVal value As List(Of Contact))
        _contactList = value
      End Set
    End Property
    'Gets or sets the user contact associated with the logged on MSN account
    Public Overloads Property UserContact() As Contact
      Get
        Return _userContact
      End Get
      Set(ByVal value As Contact)
        _userContact = value
      End Set
    End Property

    'Connects to the Notification Server
    Public Overloads Sub Connect()
      'Ensure this method isn't called after the object is disposed
      If _disposedValue Then _
          Throw New ObjectDisposedException(Me.GetType().Name)

      ' Notification server host and port from the settings; an xfr reply may move the connection
      ' elsewhere.
      Me.Connect(My.Settings.NotificationServerHost, My.Settings.NotificationServerPort)
    End Sub
    'Disconnects from the server and returns to a state where the client can be 
    'connected again
    Public Overloads Sub SignOut()
      ' Does nothing when not connected, so a repeated call, or a Dispose after the server ended
      ' the session, raises no event.
      If _client.Connected Then
        Me.SendCommand("OUT", False) 'Tell the server it's over
        Me.Disconnect() 'Hang up

        _userDisplayName = Nothing 'Reset data

        RaiseEvent UserSignOut(Me, _
            New UserSignedOutEventArgs( _
                UserSignedOutEventArgs.SignOutCause.Requested))
      End If
    End Sub
    'Interprets the received server command
    Protected Overrides Sub InterpretCommand( _
        ByVal command As String, _
        ByVal params() As String)
      'Ensure this method isn't called after the object is disposed
      If _disposedValue Then _
          Throw New ObjectDisposedException(Me.GetType().Name)

      ' Command names are matched in lower case. Most replies carry the transaction ID in
      ' params(0), so their data starts at params(1); ubx, nln, fln and out are read from params(0).
      ' Branches index params without checking its length, so a short reply throws
      ' IndexOutOfRangeException.
      Select Case command
        Case "ver" 'Version
          Dim serverVersion As String = params(1) 'The supported protocol version

          ' Hex LCID padded to four digits: LCID 1033 becomes "0x0409".
          Dim localId As String = _
              "0x" & _
              Convert.ToString( _
                  Globalization.CultureInfo.InstalledUICulture.LCID, 16 _
              ).PadLeft(4, "0"c)  'the first 4 bytes of the returned string
          ' Major and minor only, e.g. "5.1".
          Dim osVersion As String = Environment.OSVersion.Version.ToString(2)  'Windows version
          Dim platformVersion As String = "i386"  'hardware platform
          Dim osNameString As String
          Select Case Environment.OSVersion.Platform
            Case PlatformID.Unix
              osNameString = "unix"

            Case PlatformID.Win32S, PlatformID.Win32Windows, PlatformID.WinCE
              osNameString = "win"

            Case PlatformID.Win32NT
              osNameString = "winnt"

            Case Else
              osNameString = String.Empty
          End Select

          ' The CVR fields are positional; keep this order.
          Me.SendCommand("cvr", True, _
              localId, osNameString, osVersion, _
              platformVersion, _
              NotificationClient._clientName, _
              NotificationClient._clientVersion.ToString(), _
              "MSMSGS", _
              _accountName)
        Case "cvr" 'Client version
          ' The Version and Uri constructors throw on a malformed field, and USR is then never
          ' sent.
          Dim minimumProtocolVersion As New Version(params(1)) 'The lowest protocol version supported by the server                  
          Dim recommendedProtocolVersion As New Version(params(3)) 'Recommended protocol version 

          Dim minimumClientUrl As New Uri(params(4)) 'URL where to download a new version if current version is below the minimum needed
          Dim recommendedClientUrl As New Uri(params(5)) 'URL where to download the recommended version

          ' Starts Tweener authentication; the server answers usr TWN S with the ticket.
          Me.SendCommand("usr", True, "TWN", "I", _accountName)
        Case "xfr" 'Transfer to another server
          Dim server As String = params(1)
          Select Case server
            Case "NS"
              Dim serverInfo As String = params(2)
              Dim serverInfoArgs() As String = serverInfo.Split(":"c)

              Dim serverAddress As String = serverInfoArgs(0)
              Dim serverPort As String = serverInfoArgs(1)

              ' IPAddress.Parse accepts only a literal address, so a host name in the reply throws
              ' FormatException.
              Dim endPoint As New Net.IPEndPoint( _
                  Net.IPAddress.Parse(serverAddress), _
                  Integer.Parse(serverPort))
              Me.Connect(endPoint)
            Case Else
              'Not supported in this class
          End Select
        Case "usr" 'User
          Select Case params(1)
            Case "TWN"
              If params(2) = "S" Then
                ' Subscribers obtain a token with this ticket and pass it to SendSecurityToken.
                _tweenerTicket = params(3)
                RaiseEvent TweenerTicketReceived(Me, EventArgs.Empty)
              End If
            Case "OK"
              _accountName = params(2)
            Case Else
          End Select
        Case "gcf" 'Get configuration data
          ' The payload must be consumed here so the next command read starts after it.
          Dim payloadDataLength As Integer = Integer.Parse(params(1))
          Dim contents As String = Me.ReadPayloadData(payloadDataLength)

          Trace.WriteLine("[Payload Data]")
          Trace.WriteLine(contents)
        Case "msg" 'Data message (server message)
          Me.ReadServerMessage(Integer.Parse(params(2)))
        Case "out" 'Disconnected
          Me.Disconnect()
          ' Disconnect runs first, so handlers see a closed connection. OTH raises
          ' OtherClientSignedIn; SSD and other reasons raise no event.
          If params.Length >= 1 Then
            Select Case params(0)
              Case "OTH"
                RaiseEvent UserSignOut(Me, _
                    New UserSignedOutEventArgs( _
                        UserSignedOutEventArgs.SignOutCause.OtherClientSignedIn))
              Case "SSD"
              Case Else
            End Select
          Else
            'The disconnection was requested
            'Ignore it, since we'll raise an event while responding to "SignOut"
          End If
        ' The BLP reply triggers ADL, and the ADL OK reply then sends the display name and the
        ' initial status, in that order.
        Case "blp" 'Privacy value
          'Didn't check if the setting was successfully changed
          Me.SendContactListConfirmation()
        ' _userContact must be set before this reply arrives, or reading DisplayName throws
        ' NullReferenceException.
        Case "adl" 'Add list items confirmation
          If params(1) = "OK" Then
            ' URL-encoded so spaces and reserved characters fit in one parameter; the prp reply is
            ' decoded the same way.
            Dim encodeUserName As String = _
                Web.HttpUtility.UrlEncode(_userContact.DisplayName)
            Me.SendCommand("PRP", True, "MFN", encodeUserName)

            Me.UserStatus = _userInitialStatus
          End If
        Case "chl" 'Challenge
          Dim tccInfo As String = ChallengeResponder.GetChallengeResponse( _
              "YOUR_PRODUCT_KEY", _
              "YOUR_PRODUCT_ID", _
              params(1))
          ' The response is a payload whose length QRY announces, so its ASCII bytes must follow
          ' right after.
          Me.SendCommand("QRY", True, "YOUR_PRODUCT_ID", tccInfo.Length)
          Me.SendData(Text.Encoding.ASCII.GetBytes(tccInfo))
        Case "prp" 'Property
          Select Case params(1)
            Case "MFN" 'Display name
              _userContact.DisplayName = Web.HttpUtility.UrlDecode(params(2))
          End Select
        Case "chg" 'Status set
          '"The server will send a "CHG" message indicating that the status change was successful."
          '"Presumably, the client can then set the user's status accordingly and update the 
          '    GUI."
          _userContact.StatusCode = params(1)
          ' Status is derived from the code just stored, keeping _userStatus and the contact in
          ' step.
          _userStatus = _userContact.Status
        Case "ubx" 'User extended information
          Dim passport As String = params(0)
          Dim dataLength As Integer = Integer.Parse(params(1))

          Dim contents As String = Me.ReadPayloadData(dataLength)

          Trace.WriteLine("[Payload Data]")
          Trace.WriteLine(contents)
        Case "iln" 'Initial status update
          Dim user As String = params(2)
          Dim nickname As String = params(3)
          Dim cid As Long = Long.Parse(params(4)) 'User's ID

          ' Predicates holds the match value in a shared field, so it is set immediately before
          ' Find. Contacts not in _contactList are ignored, and _contactList must not be Nothing.
          Predicates.MatchPassportName = user
          Dim foundContact As Contact = _
              _contactList.Find(AddressOf Predicates.FindContactByPassportName)
          If foundContact IsNot Nothing Then
            foundContact.StatusCode = params(1)

            ' No previous status is passed for the initial update.
            RaiseEvent ContactStatusChanged(Me, New ContactStatusChangedEventArgs(foundContact))
          End If
        Case "nln" 'Status update
          Dim user As String = params(1)
          Dim nickname As String = params(2)
          Dim cid As Long = Long.Parse(params(3)) 'User's ID

          Predicates.MatchPassportName = user
          Dim foundContact As Contact = _
              _contactList.Find(AddressOf Predicates.FindContactByPassportName)
          If foundContact IsNot Nothing Then
            Dim previousStatus As Contact.OnlineStatus = foundContact.Status
            foundContact.StatusCode = params(0)

            RaiseEvent ContactStatusChanged(Me, New ContactStatusChangedEventArgs(foundContact, previousStatus))
          End If
        Case "fln" 'Client logged out
          'Various sources state the status hasn't always been updated
          'despite the server announcing the client logged out 
          Dim fulluser As String = params(0)

          Predicates.MatchPassportName = fulluser
          Dim foundContact As Contact = _
              _contactList.Find(AddressOf Predicates.FindContactByPassportName)
          If foundContact IsNot Nothing Then
            Dim previousStatus As Contact.OnlineStatus = foundContact.Status
            ' Status is set directly because fln carries no status code.
            foundContact.Status = Contact.OnlineStatus.Offline

            RaiseEvent ContactStatusChanged(Me, New ContactStatusChangedEventArgs(foundContact, previousStatus))
          End If
        Case Else
      End Select
    End Sub
    'Sends security token generated from logon token
    Public Sub SendSecurityToken(ByVal token As String)
      Me.SendCommand("USR", True, "TWN", "S", token)
    End Sub
    'Sends the client's privacy setting to the server
    Public Sub SendPrivacySetting()
      'Didn't check if the setting was successfully changed
      Me.SendCommand("BLP", True, "AL")
    End Sub

    'Processes the message sent by the server
    Protected Sub ReadServerMessage(ByVal payloadDataLength As Integer)
      Dim contents As String = Me.ReadPayloadData(payloadDataLength)

      Trace.WriteLine("[Payload Data]")
      Trace.WriteLine(contents)

      'Since contents are interpreted/disposed one line at a time,
      'it's not necessary to read the entire payload data 

      Using reader As New IO.StringReader(contents)
        Dim contentType As MessageContentType = MessageContentType.None

        Dim payloadLine As String

        Do
          payloadLine = reader.ReadLine()
          ' In VB a string compared with = Nothing is also true for an empty string, so the first
          ' blank line ends the loop and the next branch is never reached.
          If payloadLine = Nothing Then
            Exit Do
          ElseIf payloadLine = String.Empty Then
            Continue Do
          End If

          ' Only the text between the first and second colon is kept as the value, including the
          ' space after the colon: "Nickname: Bob" gives " Bob", which Nickname trims.
          Dim payloadLineParams() As String = payloadLine.Split(":"c)
          If payloadLineParams.Length < 2 Then Continue Do

          Dim payloadKey As String = payloadLineParams(0)
          Dim payloadValue As String = payloadLineParams(1)
          ' Keys are ignored until a Content-Type line has set the message kind.
          Select Case contentType
            Case MessageContentType.None
              Select Case payloadKey
                Case "Content-Type"
                  Dim mimeParams() As String = payloadValue.Split(";"c)
                  Dim mimeType As String = mimeParams(0).TrimStart()

                  Select Case mimeType
                    Case "text/x-msmsgsprofile"
                      contentType = MessageContentType.Profile
                    Case "text/x-msmsgsinitialmdatanotification"
                      'Opening E-mail message
                      contentType = MessageContentType.InitialDataNotification
                  End Select
              End Select
            Case MessageContentType.Profile
              Select Case payloadKey
                Case "LoginTime"
                  Dim timeValue As Long = Long.Parse(payloadValue)
                  ' Seconds after _unixBeginDate: 3600 gives one hour past it. Long.Parse accepts
                  ' the leading space.
                  Dim loginTime As DateTime = _unixBeginDate + _
                      TimeSpan.FromSeconds(timeValue)
                Case "Nickname"
                  _userDisplayName = payloadValue.TrimStart()
                Case "Home Phone"
                Case "Work Phone"
                Case "Mobile Phone"
                Case "Subscriptions"
              End Select
          End Select
        Loop

        Select Case contentType
          Case MessageContentType.Profile
            RaiseEvent UserSignIn(Me, EventArgs.Empty)
          Case Else
        End Select
      End Using
    End Sub
    'Reads the payload data that follows a command, in chunks, so that the
    'memory used grows with the data actually received
    Private Function ReadPayloadData(ByVal payloadDataLength As Integer) As String
      ' Zero gives an empty buffer and an empty string. For 10000, reads go 4096, 4096, 1808; if
      ' the stream ends early, the shorter text read so far is returned.
      If payloadDataLength < 0 Then _
          Throw New IO.InvalidDataException("Invalid payload data length")

      Dim contents As New Text.StringBuilder()
      Dim buffer(Math.Min(payloadDataLength, 4096) - 1) As Char
      Dim remaining As Integer = payloadDataLength
      While remaining > 0
        Dim readCount As Integer = _networkTextReader.ReadBlock( _
            buffer, 0, Math.Min(remaining, buffer.Length))
        If readCount <= 0 Then Exit While
        contents.Append(buffer, 0, readCount)
        remaining -= readCount
      End While

      Return contents.ToString()
    End Function
    'Sends the command to the server that it can respond to the contact 
    'list request
    Protected Sub SendContactListConfirmation()
      Dim listDocument As New Xml.XmlDocument

      Dim listRootElement As Xml.XmlElement = _
          listDocument.AppendChild(listDocument.CreateElement("ml"))
      listRootElement.SetAttribute("l", 1)
      ' Sorting a copy leaves _contactList in its own order.
      Dim sortedContacts As New List(Of Contact)(_contactList)

      Dim currentDomain As String = Nothing
      Dim currentDomainElement As Xml.XmlElement = Nothing

      ' Sorting by domain lets each domain get one d element. The sort ignores case but the check
      ' below does not, so "A.com" and "a.com" give two elements.
      sortedContacts.Sort(New ContactDomainNameComparer)

      For Each contactObj As Contact In sortedContacts
        Dim listFlag As Byte = contactObj.GetListFlag
        If listFlag = 0 Then Continue For

        ' A passport name without "@" makes contactParams(1) throw IndexOutOfRangeException.
        Dim contactParams() As String = contactObj.PassportName.Split("@"c)
        Dim contactName As String = contactParams(0)
        Dim contactDomain As String = contactParams(1)

        'if our current domain is different (or null), create a new element
        If contactDomain <> currentDomain Then
          currentDomain = contactDomain
          currentDomainElement = listDocument.CreateElement("d")
          currentDomainElement.SetAttribute("n", contactDomain)
          listRootElement.AppendChild(currentDomainElement)
        End If

        Dim contactElement As Xml.XmlElement = _
            listDocument.CreateElement("c")
        contactElement.SetAttribute("n", contactName.ToLower)
        contactElement.SetAttribute("l", listFlag)
        contactElement.SetAttribute("t", 1)
        currentDomainElement.AppendChild(contactElement)
      Next

      Using writeStream As New IO.MemoryStream
        listDocument.Save(writeStream)
        writeStream.Seek(0, IO.SeekOrigin.Begin)

        Dim reader As New IO.BinaryReader(writeStream)
        Dim contentsBuffer() As Byte = reader.ReadBytes(writeStream.Length)

        ' ADL carries the byte length of the saved XML, and those bytes follow as its payload.
        Me.SendCommand("ADL", True, contentsBuffer.Length)
        Me.SendData(contentsBuffer)
      End Using
    End Sub

    'Performs actions to be taken as soon as the object has been connected to the
    'remote device
    Private Sub NotificationClient_Connected( _
        ByVal sender As Object, _
        ByVal e As EventArgs) Handles MyBase.Connected
      If Not _disposedValue Then
        ' Opens the handshake: VER, then CVR, then USR TWN I. Skipped after disposal.
        Me.SendCommand("ver", True, "MSNP13", "CVR0")
      End If
    End Sub

    Protected Class ContactDomainNameComparer
      Implements IComparer(Of Contact)

      Public Function Compare( _
          ByVal x As Contact, ByVal y As Contact) As Integer _
          Implements System.Collections.Generic.IComparer(Of Contact).Compare
        Dim passport1, passport2 As String
        'strip everything before and including the @ sign
        passport1 = x.PassportName.Substring(x.PassportName.IndexOf("@") + 1)
        passport2 = y.PassportName.Substring(y.PassportName.IndexOf("@") + 1)

        Return String.Compare(passport1, passport2, True)
      End Function
    End Class

    ''' <summary>
    ''' Message kind taken from the Content-Type of a server MSG payload.
    ''' </summary>
    Protected Enum MessageContentType
      None
      Profile
      InitialDataNotification
    End Enum
  End Class
End Namespace
