' A BaseTcpClient subclass whose Connect and InterpretCommand both have empty bodies.
Namespace Msnp
  Friend Class SwitchboardClient
    Inherits BaseTcpClient

    Public Overloads Sub Connect()

    End Sub
    Protected Overrides Sub InterpretCommand(ByVal command As String, ByVal params() As String)

    End Sub
  End Class
End Namespace
