' Stand-in for the sharing and address book services (stubs/MsnpServer), not the real services:
' FindMembership and ABFindAll answered from the data file, over HTTP on 127.0.0.1.
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Threading
Imports <xmlns="http://www.msn.com/webservices/AddressBook">
Imports <xmlns:soap="http://schemas.xmlsoap.org/soap/envelope/">

''' <summary>
''' Serves the three SOAP services at /RST.srf, /abservice/SharingService.asmx and
''' /abservice/abservice.asmx, one request at a time.
''' </summary>
Partial Friend Class SoapServices
  Private ReadOnly _server As StandInServer
  Private ReadOnly _listener As New HttpListener()

  Friend Sub New(ByVal server As StandInServer)
    _server = server
    _listener.Prefixes.Add(StandInServer.SoapPrefix)
  End Sub

  Friend Sub Start()
    _listener.Start()
    Dim listenThread As New Thread(AddressOf Listen)
    listenThread.IsBackground = True
    listenThread.Start()
  End Sub

  Friend Sub [Stop]()
    _listener.Close()
  End Sub

  Private Sub Listen()
    Try
      Do
        Me.Answer(_listener.GetContext())
      Loop
    Catch ex As HttpListenerException
      ' The listener was closed.
    Catch ex As ObjectDisposedException
    End Try
  End Sub

  Private Sub Answer(ByVal context As HttpListenerContext)
    Dim request As XDocument = XDocument.Load(context.Request.InputStream)
    Dim reply As XDocument
    Select Case context.Request.Url.AbsolutePath
      Case "/RST.srf"
        reply = Me.SignIn(request)
      ' For these two paths the request body is parsed but never read. Every request therefore
      ' gets the full membership or address book from the data file, whereas the real
      ' FindMembership and ABFindAll take filter and deltas-only parameters.
      Case "/abservice/SharingService.asmx", "/abservice/abservice.asmx"
        ' The account is the one whose token the MSPAuth and MSPProf cookies carry.
        Dim cookie As Match = Regex.Match(context.Request.Headers("Cookie") & "", "MSPAuth=([^;]*);\s*MSPProf=([^;]*)")
        Dim account As XElement = _server.AccountOfToken(String.Format("t={0}&p={1}", cookie.Groups(1).Value, cookie.Groups(2).Value))
        If account Is Nothing Then
          context.Response.StatusCode = 500
          reply = <?xml version="1.0" encoding="utf-8"?>
                  <soap:Envelope>
                    <soap:Body>
                      <soap:Fault>
                        <faultcode xmlns="">soap:Client</faultcode>
                        <faultstring xmlns="">Unknown MSPAuth ticket.</faultstring>
                      </soap:Fault>
                    </soap:Body>
                  </soap:Envelope>
        ElseIf context.Request.Url.AbsolutePath.EndsWith("SharingService.asmx") Then
          reply = Me.FindMembership(account)
        Else
          reply = Me.FindAll(account)
        End If
      Case Else
        context.Response.StatusCode = 404
        context.Response.Close()
        Return
    End Select
    context.Response.ContentType = "text/xml; charset=utf-8"
    Using writer As New IO.StreamWriter(context.Response.OutputStream, New Text.UTF8Encoding(False))
      reply.Save(writer)
    End Using
  End Sub

  ''' <summary>
  ''' Allow and Block from the account's contacts; Reverse from the accounts that hold it. A
  ''' contact with no account is an e-mail member, without a CID.
  ''' </summary>
  Private Function FindMembership(ByVal account As XElement) As XDocument
    Dim reverse As IEnumerable(Of XElement) = From other In _server.Accounts.Values _
        Where other.Elements("contact").Any(Function(c) String.Equals(c.@name, account.@name, StringComparison.OrdinalIgnoreCase))
    Return <?xml version="1.0" encoding="utf-8"?>
           <soap:Envelope>
             <soap:Body>
               <FindMembershipResponse>
                 <FindMembershipResult>
                   <Services>
                     <Service>
                       <Memberships>
                         <%= Me.Membership("Allow", Me.ContactAccounts(account, "Allow")) %>
                         <%= Me.Membership("Block", Me.ContactAccounts(account, "Block")) %>
                         <%= Me.Membership("Reverse", reverse) %>
                       </Memberships>
                     </Service>
                   </Services>
                 </FindMembershipResult>
               </FindMembershipResponse>
             </soap:Body>
           </soap:Envelope>
  End Function

  Private Function ContactAccounts(ByVal account As XElement, ByVal role As String) As IEnumerable(Of XElement)
    Return From c In account.Elements("contact") Where c.@role = role _
           Select If(_server.Accounts.ContainsKey(c.@name), _server.Accounts(c.@name), c)
  End Function

  Private Function Membership(ByVal role As String, ByVal members As IEnumerable(Of XElement)) As XElement
    Return <Membership>
             <MemberRole><%= role %></MemberRole>
             <Members>
               <%= From m In members Select _
                   <Member>
                     <%= If(m.@cid Is Nothing, Nothing, <CID><%= m.@cid %></CID>) %>
                     <PassportName><%= m.@name %></PassportName>
                     <IsPassportNameHidden>false</IsPassportNameHidden>
                     <DisplayName><%= m.@displayName %></DisplayName>
                   </Member> %>
             </Members>
           </Membership>
  End Function

  ''' <summary>
  ''' The account's groups, each of its contacts with an account as Regular, and itself as Me.
  ''' </summary>
  Private Function FindAll(ByVal account As XElement) As XDocument
    Return <?xml version="1.0" encoding="utf-8"?>
           <soap:Envelope>
             <soap:Body>
               <ABFindAllResponse>
                 <ABFindAllResult>
                   <groups>
                     <%= From g In account.Elements("group") Select _
                         <Group>
                           <groupId><%= g.@id %></groupId>
                           <groupInfo>
                             <name><%= g.@name %></name>
                           </groupInfo>
                         </Group> %>
                   </groups>
                   <contacts>
                     <%= From c In account.Elements("contact") Where _server.Accounts.ContainsKey(c.@name) _
                         Select Me.AddressBookContact(_server.Accounts(c.@name), "Regular", c.@group) %>
                     <%= Me.AddressBookContact(account, "Me", Nothing) %>
                   </contacts>
                 </ABFindAllResult>
               </ABFindAllResponse>
             </soap:Body>
           </soap:Envelope>
  End Function

  Private Function AddressBookContact(ByVal contactAccount As XElement, ByVal contactType As String, ByVal groupId As String) As XElement
    Return <Contact>
             <contactInfo>
               <CID><%= contactAccount.@cid %></CID>
               <contactType><%= contactType %></contactType>
               <passportName><%= contactAccount.@name %></passportName>
               <IsPassportNameHidden>false</IsPassportNameHidden>
               <displayName><%= contactAccount.@displayName %></displayName>
               <isMessengerUser>true</isMessengerUser>
               <%= If(groupId Is Nothing, Nothing, <groupIds><guid><%= groupId %></guid></groupIds>) %>
             </contactInfo>
           </Contact>
  End Function
End Class
