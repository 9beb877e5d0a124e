' Stand-in for the servers the client talks to (stubs/MsnpServer): the command that runs it.
Module Program
  ''' <summary>
  ''' MsnpServer.exe [data file]: serves until Enter or Ctrl+C.
  ''' </summary>
  Sub Main(ByVal args() As String)
    Dim server As StandInServer = If(args.Length > 0, New StandInServer(args(0)), New StandInServer())
    server.Start()
    Console.WriteLine("Stand-in servers: notification 127.0.0.1:{0}, SOAP {1}. Enter or Ctrl+C stops.", StandInServer.NotificationPort, StandInServer.SoapPrefix)
    ' Without a console to read, it serves until killed.
    If Console.ReadLine() Is Nothing Then Threading.Thread.Sleep(Threading.Timeout.Infinite)
    server.Stop()
  End Sub
End Module
