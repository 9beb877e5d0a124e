' Stand-in for the servers the client talks to (stubs/MsnpServer), not the real service: the
' notification server on 127.0.0.1 port 1863, and the sign-in, sharing and address book services
' on http://127.0.0.1:1865/, serving the accounts of its own data file.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Holds the accounts, the tickets and tokens it has issued and the open notification sessions,
''' and starts and stops the listeners.
''' </summary>
Public Class StandInServer
  Public Const NotificationPort As Integer = 1863
  Public Const SoapPrefix As String = "http://127.0.0.1:1865/"

  Friend ReadOnly Accounts As New Dictionary(Of String, XElement)(StringComparer.OrdinalIgnoreCase)
  ' Ticket given with USR TWN S, and the name it was issued for.
  Private ReadOnly _tickets As New Dictionary(Of String, String)
  ' Security token "t=...&p=..." given by the sign-in service, and its name.
  Private ReadOnly _tokens As New Dictionary(Of String, String)
  Private ReadOnly _sessions As New List(Of NotificationSession)
  Private _tcpListener As TcpListener
  Private _soapServices As SoapServices

  Public Sub New(ByVal dataFile As String)
    For Each account As XElement In XDocument.Load(dataFile).Root.<account>
      Accounts.Add(account.@name, account)
    Next
  End Sub
  ''' <summary>
  ''' Reads Accounts.xml beside the program.
  ''' </summary>
  Public Sub New()
    Me.New(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Accounts.xml"))
  End Sub

  Public Sub Start()
    _tcpListener = New TcpListener(IPAddress.Loopback, NotificationPort)
    _tcpListener.Start()
    Dim acceptThread As New Thread(AddressOf AcceptSessions)
    acceptThread.IsBackground = True
    acceptThread.Start()
    _soapServices = New SoapServices(Me)
    _soapServices.Start()
  End Sub

  Public Sub [Stop]()
    _soapServices.Stop()
    _tcpListener.Stop()
    For Each session As NotificationSession In Me.Sessions()
      session.Close()
    Next
  End Sub

  ''' <summary>
  ''' The signed-in session of a name, or Nothing; the tests read what its client sent through it.
  ''' </summary>
  Public Function FindSession(ByVal name As String) As NotificationSession
    Return Me.Sessions().Find(Function(s) s.SignedIn AndAlso String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
  End Function

  Private Sub AcceptSessions()
    Try
      Do
        Dim session As New NotificationSession(Me, _tcpListener.AcceptTcpClient())
        SyncLock _sessions
          _sessions.Add(session)
        End SyncLock
        Dim sessionThread As New Thread(AddressOf session.Run)
        sessionThread.IsBackground = True
        sessionThread.Start()
      Loop
    Catch ex As SocketException
      ' The listener was stopped.
    End Try
  End Sub

  Friend Function Sessions() As List(Of NotificationSession)
    SyncLock _sessions
      Return New List(Of NotificationSession)(_sessions)
    End SyncLock
  End Function

  Friend Sub RemoveSession(ByVal session As NotificationSession)
    SyncLock _sessions
      _sessions.Remove(session)
    End SyncLock
  End Sub

  Friend Function IssueTicket(ByVal name As String) As String
    Dim ticket As String = Guid.NewGuid().ToString("N")
    SyncLock _tickets
      _tickets(ticket) = name
    End SyncLock
    Return ticket
  End Function

  Friend Function IssueToken(ByVal name As String) As String
    Dim token As String = String.Format("t={0}&p={1}", Guid.NewGuid().ToString("N"), Guid.NewGuid().ToString("N"))
    SyncLock _tokens
      _tokens(token) = name
    End SyncLock
    Return token
  End Function

  ''' <summary>
  ''' True when the ticket, or the token, was issued for this name.
  ''' </summary>
  Friend Function TicketIsFor(ByVal ticket As String, ByVal name As String) As Boolean
    Return IssuedFor(_tickets, ticket, name)
  End Function
  Friend Function TokenIsFor(ByVal token As String, ByVal name As String) As Boolean
    Return IssuedFor(_tokens, token, name)
  End Function
  Private Shared Function IssuedFor(ByVal issued As Dictionary(Of String, String), ByVal key As String, ByVal name As String) As Boolean
    SyncLock issued
      Return key IsNot Nothing AndAlso issued.ContainsKey(key) AndAlso String.Equals(issued(key), name, StringComparison.OrdinalIgnoreCase)
    End SyncLock
  End Function

  ''' <summary>
  ''' The account whose token this is, or Nothing.
  ''' </summary>
  Friend Function AccountOfToken(ByVal token As String) As XElement
    Dim name As String = Nothing
    SyncLock _tokens
      If Not _tokens.TryGetValue(token, name) Then Return Nothing
    End SyncLock
    Return Accounts(name)
  End Function
End Class
