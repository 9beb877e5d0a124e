' Stand-in for the notification server (stubs/MsnpServer), not the real service: one connection
' of a client, its MSNP13 command lines and the presence it sends to the other sessions.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Reads one client's commands, answers them, and keeps what the client sent: its list (flags 1
''' allow, 2 forward, 4 block), its display name and its status.
''' </summary>
Public Class NotificationSession
  Private ReadOnly _server As StandInServer
  Private ReadOnly _client As TcpClient
  Private ReadOnly _stream As NetworkStream
  ' Reads go through a buffer of their own; writes go straight to the stream.
  Private ReadOnly _reader As Stream
  Private Shared ReadOnly _random As New Random()
  Private _name As String
  Private _signedIn As Boolean
  Private _statusCode As String
  Private _nickname As String
  Private _challengeAccepted As Boolean
  Private ReadOnly _list As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)

  Friend Sub New(ByVal server As StandInServer, ByVal client As TcpClient)
    _server = server
    _client = client
    _stream = client.GetStream()
    _reader = New BufferedStream(_stream)
  End Sub

  Public ReadOnly Property Name() As String
    Get
      Return _name
    End Get
  End Property
  Public ReadOnly Property SignedIn() As Boolean
    Get
      Return _signedIn
    End Get
  End Property
  ''' <summary>
  ''' The last status code of CHG; Nothing before the first.
  ''' </summary>
  Public ReadOnly Property StatusCode() As String
    Get
      Return _statusCode
    End Get
  End Property
  ''' <summary>
  ''' The URL-encoded display name of PRP MFN; Nothing before it.
  ''' </summary>
  Public ReadOnly Property Nickname() As String
    Get
      Return _nickname
    End Get
  End Property
  ''' <summary>
  ''' True once QRY has answered the challenge with 32 hexadecimal digits.
  ''' </summary>
  Public ReadOnly Property ChallengeAccepted() As Boolean
    Get
      Return _challengeAccepted
    End Get
  End Property
  ''' <summary>
  ''' The list flags of each name that ADL sent.
  ''' </summary>
  Public ReadOnly Property List() As Dictionary(Of String, Integer)
    Get
      Return _list
    End Get
  End Property

  Friend Sub Run()
    Try
      Do
        Dim line As String = Me.ReadLine()
        If line Is Nothing OrElse Not Me.Interpret(line, line.Split(" "c)) Then Exit Do
      Loop
    Catch ex As IOException
    Catch ex As ObjectDisposedException
    End Try
    Me.Close()
    _server.RemoveSession(Me)
    If _signedIn Then
      _signedIn = False
      _statusCode = Nothing
      Me.NotifyWatchers()
    End If
  End Sub

  Friend Sub Close()
    _client.Close()
  End Sub

  ''' <summary>
  ''' Answers one command; False ends the connection.
  ''' </summary>
  Private Function Interpret(ByVal line As String, ByVal params() As String) As Boolean
    Trace.WriteLine("C> " & line)
    Dim trId As String = If(params.Length > 1, params(1), Nothing)
    Select Case params(0)
      Case "VER", "BLP"
        Me.Send(line)
      Case "CVR"
        ' The client's own version (params(7)) is given as both recommended and minimum.
        Me.Send(String.Format("CVR {0} {1} {1} {1} {2} {2}", trId, params(7), StandInServer.SoapPrefix))
      Case "USR"
        If params(3) = "I" Then
          _name = params(4)
          ' The client URL-decodes the ticket and turns its commas into ampersands.
          Me.Send(String.Format("USR {0} TWN S tk%3D{1},ct%3D{2}", trId, _server.IssueTicket(_name), UnixTime()))
        ElseIf _server.TokenIsFor(params(4), _name) Then
          Me.SignIn(trId)
        Else
          Me.Send("911 " & trId)
          Return False
        End If
      Case "QRY"
        Dim response As String = Encoding.ASCII.GetString(Me.ReadPayload(Integer.Parse(params(3))))
        If Not Regex.IsMatch(response, "^[0-9a-fA-F]{32}$") Then Return False
        _challengeAccepted = True
        Me.Send("QRY " & trId)
      Case "ADL"
        Dim ml As XDocument = XDocument.Load(New MemoryStream(Me.ReadPayload(Integer.Parse(params(2)))))
        SyncLock _list
          For Each c As XElement In ml.Root.<d>.<c>
            _list(c.@n & "@" & c.Parent.@n) = Integer.Parse(c.@l)
          Next
        End SyncLock
        Me.Send("ADL " & trId & " OK")
      Case "PRP"
        _nickname = params(3)
        Me.Send(line)
      Case "CHG"
        Dim first As Boolean = _statusCode Is Nothing
        _statusCode = params(2)
        Me.Send(line)
        If first Then Me.SendInitialPresence(trId)
        Me.NotifyWatchers()
      Case "OUT"
        Return False
    End Select
    Return True
  End Function

  ''' <summary>
  ''' Ends any other session of the same name with OUT OTH, then sends USR OK, the profile message
  ''' and a challenge.
  ''' </summary>
  Private Sub SignIn(ByVal trId As String)
    Dim other As NotificationSession = _server.FindSession(_name)
    If other IsNot Nothing Then
      other.Send("OUT OTH")
      other.Close()
    End If
    _signedIn = True
    Me.Send(String.Format("USR {0} OK {1} 1 0", trId, _name))
    Dim profile As String = String.Format( _
        "MIME-Version: 1.0" & vbCrLf & _
        "Content-Type: text/x-msmsgsprofile; charset=UTF-8" & vbCrLf & _
        "LoginTime: {0}" & vbCrLf & _
        "Nickname: {1}" & vbCrLf & vbCrLf, UnixTime(), _server.Accounts(_name).@displayName)
    Me.Send("MSG Hotmail Hotmail " & Encoding.ASCII.GetByteCount(profile) & vbCrLf & profile, False)
    SyncLock _random
      Me.Send(String.Format("CHL 0 {0}{1}", _random.Next(100000000, 999999999), _random.Next(100000000, 999999999)))
    End SyncLock
  End Sub

  ''' <summary>
  ''' True when this session's list holds the name with the flag (2 forward, 4 block).
  ''' </summary>
  Private Function HasFlag(ByVal name As String, ByVal flag As Integer) As Boolean
    SyncLock _list
      Return _list.ContainsKey(name) AndAlso (_list(name) And flag) <> 0
    End SyncLock
  End Function

  ''' <summary>
  ''' Shown to others: online with a status other than HDN.
  ''' </summary>
  Private ReadOnly Property Visible() As Boolean
    Get
      Return _signedIn AndAlso _statusCode IsNot Nothing AndAlso _statusCode <> "HDN"
    End Get
  End Property

  Private Function PresenceParams() As String
    Dim nickname As String = _nickname
    If nickname Is Nothing Then nickname = Uri.EscapeDataString(_server.Accounts(_name).@displayName)
    Return String.Format("{0} {1} {2} {3}", _statusCode, _name, nickname, _server.Accounts(_name).@cid)
  End Function

  ''' <summary>
  ''' ILN for each visible contact on this user's forward list who does not block the user.
  ''' </summary>
  Private Sub SendInitialPresence(ByVal trId As String)
    For Each contact As NotificationSession In _server.Sessions()
      If contact IsNot Me AndAlso contact.Visible AndAlso Me.HasFlag(contact.Name, 2) AndAlso Not contact.HasFlag(_name, 4) Then
        Me.Send(String.Format("ILN {0} {1}", trId, contact.PresenceParams()))
      End If
    Next
  End Sub

  ''' <summary>
  ''' NLN, or FLN when hidden or gone, to each signed-in user who holds this one on the forward list
  ''' and is not blocked by it.
  ''' </summary>
  Private Sub NotifyWatchers()
    For Each watcher As NotificationSession In _server.Sessions()
      If watcher IsNot Me AndAlso watcher.SignedIn AndAlso watcher.HasFlag(_name, 2) AndAlso Not Me.HasFlag(watcher.Name, 4) Then
        watcher.Send(If(Me.Visible, "NLN " & Me.PresenceParams(), "FLN " & _name))
      End If
    Next
  End Sub

  Friend Sub Send(ByVal text As String, Optional ByVal endLine As Boolean = True)
    Dim data() As Byte = Encoding.ASCII.GetBytes(If(endLine, text & vbCrLf, text))
    Try
      SyncLock _stream
        _stream.Write(data, 0, data.Length)
        _stream.Flush()
      End SyncLock
    Catch ex As IOException
    Catch ex As ObjectDisposedException
    End Try
  End Sub

  ''' <summary>
  ''' One line without its line end; Nothing at the end of the stream.
  ''' </summary>
  Private Function ReadLine() As String
    Dim line As New StringBuilder()
    Do
      Dim b As Integer = _reader.ReadByte()
      If b = -1 Then Return Nothing
      If b = 10 Then Return line.ToString().TrimEnd(ControlChars.Cr)
      line.Append(ChrW(b))
    Loop
  End Function

  Private Function ReadPayload(ByVal length As Integer) As Byte()
    Dim payload(length - 1) As Byte
    Dim read As Integer = 0
    While read < length
      Dim count As Integer = _reader.Read(payload, read, length - read)
      If count <= 0 Then Throw New EndOfStreamException()
      read += count
    End While
    Return payload
  End Function

  Private Shared Function UnixTime() As Long
    Return CLng((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalSeconds)
  End Function
End Class
