' Sends a find-membership SOAP request and merges the returned memberships into a contact list
' shared with its caller. Execute loads the request body from an embedded XML resource and passes
' it to the base class Execute. ReadXML, which overrides the base class, picks the Member elements
' of four roles out of the response. It feeds each role to AddMembersToList, which matches members
' by CID against _contactList and adds or updates contacts there. ContactListReceived is raised
' once parsing ends.
Option Strict On
Option Explicit On 
Imports System.Xml

Namespace Msnp

    Friend Class MembershipListRequest
        Inherits BaseContactListRequest

        ''' <summary>
        ''' Set after the first Dispose. Execute checks it and throws ObjectDisposedException once
        ''' it is True.
        ''' </summary>
        Private _disposedValue As Boolean = False

#Region " Constructors "

        Public Sub New(ByVal uri As Uri)
            MyBase.New(uri)
        End Sub

        Public Sub New()
            ' The endpoint comes from application settings. New Uri throws if that setting is not
            ' a valid absolute URI.
            Me.New(New Uri(My.Settings.MembershipListUri))
        End Sub

#End Region

#Region " Implemented Methods "

        ''' <summary>
        ''' MyBase.Dispose is in the Finally block and outside the flag check, so it runs on every
        ''' call, repeats included.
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

        Protected Overrides Sub CreateRequest()
            ' Passes this operation's SOAP action string to the base class overload, which builds
            ' the request.
            Me.CreateRequest("http://www.msn.com/webservices/AddressBook/FindMembership")
        End Sub

        Public Overloads Sub Execute()
            If Me._disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)
            Dim stream As IO.Stream

            ' The request body is a resource embedded in this assembly, named by the root
            ' namespace plus the file name.
            stream = Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(RootNamespace.GetRootNamespace(Me) & ".MessengerListRequest.xml")
            Dim xml As New XmlDocument
            xml.Load(stream)
            ' The stream can be closed here because the XmlDocument already holds the parsed
            ' content.
            stream.Close()

            MyBase.Execute(xml)
        End Sub

        ''' <summary>
        ''' Merges one role's members into _contactList. For example, CID 42 first seen in the Allow
        ''' pass becomes a new contact; the Block pass then finds it by CID and only adds the Block
        ''' role, so no duplicate entry is made.
        ''' </summary>
        Protected Sub AddMembersToList(ByVal listMemberRole As Contact.MemberRole, ByVal membersNodeList As XmlNodeList)
            Dim cid As Long
            Dim memberContact As Contact
            For Each memberNode As XmlNode In membersNodeList
                Dim nameNode As XmlElement

                ' A member without a CID is skipped, and the later members of the list are still
                ' read.
                If memberNode("CID") Is Nothing Then
                    Continue For
                End If
                cid = Long.Parse(memberNode("CID").InnerText)
                ' FindContactByCid takes no CID argument, so the shared MatchCid value must be set
                ' before Find is called.
                Predicates.MatchCid = cid
                memberContact = Me._contactList.Find(AddressOf Predicates.FindContactByCid)
                If memberContact Is Nothing Then
                    memberContact = New Contact
                    ' create new contact
                    nameNode = memberNode("PassportName")
                    If Not nameNode Is Nothing Then
                        memberContact.PassportName = nameNode.InnerText
                    End If
                    ' The contact is added before its CID and flags are set. This works because
                    ' the list holds the same object, so the later assignments show in the list.
                    Me._contactList.Add(memberContact)

                    memberContact.Cid = cid
                    ' Boolean.Parse accepts only the text true or false, in any letter case.
                    memberContact.IsPassportNameHidden = Boolean.Parse(memberNode("IsPassportNameHidden").InnerText)
                    memberContact.IsMessengerUser = True
                End If

                ' add role to the contact
                memberContact.AddRole(listMemberRole)

                ' Overwritten on every pass that lists the member. With the call order in ReadXML,
                ' the display name from the last role that includes the member wins.
                nameNode = memberNode("DisplayName")
                If Not nameNode Is Nothing Then
                    memberContact.DisplayName = nameNode.InnerText
                End If
            Next
        End Sub

        Protected Overrides Sub ReadXML(ByVal xmlDoc As XmlDocument)
            Dim xmlNm As XmlNamespaceManager, node As XmlNode
            xmlNm = New XmlNamespaceManager(xmlDoc.NameTable)
            xmlNm.AddNamespace("soap", "http://schemas.xmlsoap.org/soap/envelope/")
            xmlNm.AddNamespace("xsi", "http://www.w3.org/2001/XMLSchema-instance")
            xmlNm.AddNamespace("ab", "http://www.msn.com/webservices/AddressBook")

            ' Reads only the first Service element. If the path does not match, no contacts are
            ' changed.
            node = xmlDoc.SelectSingleNode("/soap:Envelope/soap:Body/ab:FindMembershipResponse/ab:FindMembershipResult/ab:Services/ab:Service[1]/ab:Memberships", xmlNm)
            If Not node Is Nothing Then
                ' Each query selects the Member elements of the Membership whose MemberRole text
                ' is exactly the given role name.
                Dim allowList As XmlNodeList = node.SelectNodes("ab:Membership[ab:MemberRole='Allow']/ab:Members/ab:Member", xmlNm)
                Dim blockList As XmlNodeList = node.SelectNodes("ab:Membership[ab:MemberRole='Block']/ab:Members/ab:Member", xmlNm)
                Dim reverseList As XmlNodeList = node.SelectNodes("ab:Membership[ab:MemberRole='Reverse']/ab:Members/ab:Member", xmlNm)
                Dim pendingList As XmlNodeList = node.SelectNodes("ab:Membership[ab:MemberRole='Pending']/ab:Members/ab:Member", xmlNm)

                ' Allow is merged first, so it decides which pass creates a contact. Pending is
                ' merged last, so its DisplayName sticks.
                AddMembersToList(Contact.MemberRole.Allow, allowList)
                AddMembersToList(Contact.MemberRole.Block, blockList)
                AddMembersToList(Contact.MemberRole.Reverse, reverseList)
                AddMembersToList(Contact.MemberRole.Pending, pendingList)
            End If

            ' Raised even when no Memberships node was found, so listeners continue the sequence
            ' on an empty response.
            RaiseEvent ContactListReceived(Me, EventArgs.Empty)
        End Sub

#End Region

        Public Event ContactListReceived As ContactListReceivedEventHandler
        Public Delegate Sub ContactListReceivedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    End Class

End Namespace
