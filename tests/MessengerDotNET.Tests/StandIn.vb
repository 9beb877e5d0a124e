Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

' The stand-in listens on fixed ports, so the tests share one instance and run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-in servers, started once for all tests, and the wait for the client's events.
''' </summary>
Friend Module StandIn
  Friend Const UserName As String = "user@mail.example"
  Friend Const ContactName As String = "alice@mail.example"
  Friend Const Password As String = "PASSWORD_PLACEHOLDER"

  Private _server As MsnpServer.StandInServer

  Friend ReadOnly Property Server() As MsnpServer.StandInServer
    Get
      If _server Is Nothing Then
        _server = New MsnpServer.StandInServer()
        _server.Start()
      End If
      Return _server
    End Get
  End Property

  ''' <summary>
  ''' Pumps the message loop until the condition holds; fails after 20 seconds.
  ''' </summary>
  Friend Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String)
    Dim deadline As DateTime = DateTime.Now.AddSeconds(20)
    Do Until condition()
      If DateTime.Now > deadline Then Assert.True(False, "Timed out waiting for " & what)
      Application.DoEvents()
      Thread.Sleep(20)
    Loop
  End Sub
End Module
