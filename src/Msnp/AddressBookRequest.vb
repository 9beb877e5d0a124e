' Fetches the signed-in user's address book with an ABFindAll SOAP call and merges the response
' into the shared contact and group lists. Execute loads a SOAP envelope from an embedded resource
' and hands it to the base class. The response comes back through ReadXML, which first builds
' groups and then contacts, because each contact's group ids are resolved against the groups
' already read. Callers must assign ContactList and GroupList before executing, since parsing only
' appends to them. ContactListReceived fires once both lists are filled.
Imports System.Xml
Imports System.Reflection

Namespace Msnp
Friend Class AddressBookRequest
  Inherits BaseContactListRequest
  Implements IDisposable

  Public Event ContactListReceived(ByVal sender As Object, ByVal e As EventArgs)

  Protected _groupList As List(Of Group)
  Protected _userContact As Contact

  Private _disposedValue As Boolean = False

  Public Sub New(ByVal uri As Uri)
    MyBase.New(uri)
  End Sub

  Public Sub New()
    Me.New(New Uri(My.Settings.AddressBookUri))
  End Sub

  ''' <summary>
  ''' The flag is set after the base call, so base disposal runs even if this level throws, and
  ''' Execute refuses to run afterwards.
  ''' </summary>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If Not Me._disposedValue Then
        If disposing Then
        End If
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
    Me._disposedValue = True
  End Sub


  Public Property GroupList() As List(Of Group)
    Get
      Return Me._groupList
    End Get
    Set(ByVal value As List(Of Group))
      Me._groupList = value
    End Set
  End Property

  Public ReadOnly Property UserContact() As Contact
    Get
      Return _userContact
    End Get
  End Property

  ''' <summary>
  ''' Supplies the ABFindAll SOAPAction to the base overload, which also adds the auth cookie.
  ''' </summary>
  Protected Overrides Sub CreateRequest()
    CreateRequest("http://www.msn.com/webservices/AddressBook/ABFindAll")
  End Sub

  Public Overloads Sub Execute()
    If Me._disposedValue Then
      Throw New ObjectDisposedException(Me.GetType().Name)
    End If

    ' The resource name is the root namespace plus ".AddressBookRequest.xml", so the XML must stay
    ' embedded under that exact name.
    Dim stream As IO.Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(RootNamespace.GetRootNamespace(Me) & ".AddressBookRequest.xml")
    Dim soapEnvelope As New XmlDocument()
    soapEnvelope.Load(stream)
    stream.Close()
    MyBase.Execute(soapEnvelope)
  End Sub

  ''' <summary>
  ''' Linear search by Guid; yields Nothing when no group matches.
  ''' </summary>
  Protected Function FindGroupById(ByVal guid As String) As Group
    For Each g As Group In _groupList
      If g.Guid = guid Then
        Return g
      End If
    Next
    Return Nothing
  End Function

  Protected Overrides Sub ReadXML(ByVal xmlDoc As System.Xml.XmlDocument)
    ' The prefixes registered here are the ones the XPath queries below rely on.
    Dim xmlNs As New XmlNamespaceManager(xmlDoc.NameTable)
    xmlNs.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
    xmlNs.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
    xmlNs.AddNamespace("ab", "http://www.msn.com/webservices/AddressBook")

    Dim groups As XmlNodeList = xmlDoc.SelectNodes("/soap:Envelope/soap:Body/ab:ABFindAllResponse/ab:ABFindAllResult/ab:groups/*", xmlNs)
    Dim contacts As XmlNodeList = xmlDoc.SelectNodes("/soap:Envelope/soap:Body/ab:ABFindAllResponse/ab:ABFindAllResult/ab:contacts/*", xmlNs)

    If Not groups Is Nothing Then
      For Each g As XmlNode In groups
        Dim groupInfo As XmlNode = g("groupInfo")
        Dim newGroup As New Group()
        newGroup.Guid = g("groupId").InnerText
        newGroup.Name = groupInfo("name").InnerText
        _groupList.Add(newGroup)
      Next
    End If

    If Not contacts Is Nothing Then
      For Each c As XmlNode In contacts
        Dim contactInfo As XmlNode = c("contactInfo")

        Dim cid As Long = Long.Parse(contactInfo("CID").InnerText)
        ' The CID is stored in Predicates.MatchCid immediately before the Find that passes
        ' Predicates.FindContactByCid, so these two steps must stay in this order.
        Predicates.MatchCid = cid

        Dim currentContact As Contact = _contactList.Find(AddressOf Predicates.FindContactByCid)
        Dim contactType As String = contactInfo("contactType").InnerText

        ' A contact already in the list keeps its passport name, CID and hidden flag; only display
        ' name, messenger flag, Forward role and groups are refreshed below.
        If currentContact Is Nothing Then
          currentContact = New Contact()

          Dim passportName As XmlNode = contactInfo("passportName")
          Dim contactEmail As XmlNode = contactInfo("ContactEmail")

          If Not passportName Is Nothing Then
            'normal contact
            currentContact.PassportName = passportName.InnerText
          ElseIf Not contactEmail Is Nothing Then
            'belongs to f/l, r/l but not a/l or b/l lists; most probably yahoo/aol contact
            currentContact.PassportName = contactEmail("email").InnerText
          End If

          ' With neither a passport name nor an email the entry is dropped entirely, including the
          ' "Me" assignment further down.
          If currentContact.PassportName Is Nothing Then Continue For

          ' Only "Regular" contacts join the list; a new "Me" entry is still filled in but is kept
          ' only through _userContact.
          If (contactType = "Regular") Then
            _contactList.Add(currentContact)
          End If

          currentContact.Cid = cid
          currentContact.IsPassportNameHidden = Boolean.Parse(contactInfo("IsPassportNameHidden").InnerText)
        End If

        If contactType = "Me" Then
          _userContact = currentContact
        End If

        Dim contactName As XmlElement = contactInfo("displayName")
        If Not contactName Is Nothing Then
          currentContact.DisplayName = contactName.InnerText
        End If

        currentContact.IsMessengerUser = Boolean.Parse(contactInfo("isMessengerUser").InnerText)
        ' Every contact in the address book is marked as being on the forward list.
        currentContact.AddRole(Contact.MemberRole.Forward)

        Dim groupIds As XmlNode = contactInfo("groupIds")

        If Not groupIds Is Nothing Then
          ' Each child holds one group id, looked up among the groups parsed above; two children
          ' mean two lookups and two additions.
          For Each groupId As XmlNode In groupIds.ChildNodes
            Dim foundGroup As Group = Me.FindGroupById(groupId.InnerText)
            currentContact.Groups.Add(foundGroup)
          Next
        End If
      Next
    End If

    RaiseEvent ContactListReceived(Me, EventArgs.Empty)
  End Sub

End Class
End Namespace
