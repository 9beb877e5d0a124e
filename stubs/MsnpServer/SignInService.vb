' Stand-in for the sign-in service (stubs/MsnpServer), not the real service: checks the name and
' password against the data file and the ticket against the notification server's.
Imports System.Text.RegularExpressions
Imports <xmlns:S="http://schemas.xmlsoap.org/soap/envelope/">
Imports <xmlns:wsse="http://schemas.xmlsoap.org/ws/2003/06/secext">
Imports <xmlns:wst="http://schemas.xmlsoap.org/ws/2004/04/trust">
Imports <xmlns:ps="http://schemas.microsoft.com/Passport/SoapServices/PPCRL">
Imports <xmlns:psf="http://schemas.microsoft.com/Passport/SoapServices/SOAPFault">

Partial Friend Class SoapServices
  ''' <summary>
  ''' One response for each RequestSecurityToken; the one with the PolicyReference gets the
  ''' security token. A fault, under the envelope and with status 200, otherwise.
  ''' </summary>
  Private Function SignIn(ByVal request As XDocument) As XDocument
    ' The name, then the password.
    Dim credentials As List(Of XElement) = request.Root.<S:Header>.<wsse:Security>.<wsse:UsernameToken>.Elements().ToList()
    Dim name As String = credentials(0).Value
    Dim tokenRequests As List(Of XElement) = request.Root.<S:Body>.<ps:RequestMultipleSecurityTokens>.<wst:RequestSecurityToken>.ToList()
    Dim policyUri As String = tokenRequests.<wsse:PolicyReference>.@URI
    Dim ticket As Match = Regex.Match(policyUri & "", "[?&]tk=([^&]*)")

    Dim account As XElement = Nothing
    If Not _server.Accounts.TryGetValue(name, account) OrElse account.@password <> credentials(1).Value Then
      Return SignInFault("wsse:FailedAuthentication", "The name or the password is wrong.")
    ElseIf Not _server.TicketIsFor(ticket.Groups(1).Value, name) Then
      Return SignInFault("wsse:InvalidSecurityToken", "The ticket was not issued for this name.")
    End If

    Dim token As String = _server.IssueToken(name)
    Return <?xml version="1.0" encoding="utf-8"?>
           <S:Envelope>
             <S:Header>
               <psf:pp>
                 <psf:PUID><%= Long.Parse(account.@cid).ToString("X16") %></psf:PUID>
               </psf:pp>
             </S:Header>
             <S:Body>
               <wst:RequestSecurityTokenResponseCollection>
                 <%= From r In tokenRequests Select _
                     <wst:RequestSecurityTokenResponse>
                       <%= If(r.<wsse:PolicyReference>.Any(), _
                           <wst:RequestedSecurityToken>
                             <wsse:BinarySecurityToken><%= token %></wsse:BinarySecurityToken>
                           </wst:RequestedSecurityToken>, Nothing) %>
                     </wst:RequestSecurityTokenResponse> %>
               </wst:RequestSecurityTokenResponseCollection>
             </S:Body>
           </S:Envelope>
  End Function

  Private Shared Function SignInFault(ByVal faultCode As String, ByVal faultMessage As String) As XDocument
    Return <?xml version="1.0" encoding="utf-8"?>
           <S:Envelope>
             <S:Fault>
               <faultcode><%= faultCode %></faultcode>
               <faultstring><%= faultMessage %></faultstring>
             </S:Fault>
           </S:Envelope>
  End Function
End Class
