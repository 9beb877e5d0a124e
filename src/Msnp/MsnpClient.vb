' Runs a client sign-in as a chain of events. SignIn creates a notification client and three
' requests, then connects. The tweener ticket event starts the login request, and a successful
' login sends its security token back. The UserSignIn event starts the membership request, whose
' completion starts the address book request, whose completion hands the results to the
' notification client and raises UserContactListReceived. The requests and the notification client
' all receive the same _groupList and _contactList instances, which are filled in place. The two
' EventArgs classes carry the sign-out cause and a contact's status change to listeners.
Namespace Msnp
    Public NotInheritable Class MsnpClient
        Implements IDisposable


#Region " Events "
        Public Event UserSignInSucceeded As UserSignInSucceededEventHandler
        Public Event UserSignInFailed As UserSignInFailedEventHandler

        Public Event UserSignOut As UserSignOutEventHandler
        Public Event UserContactListReceived As UserContactListReceivedEventHandler
        Public Event ContactStatusChanged As ContactStatusChangedEventHandler

#End Region

#Region " Private members"
        ''' <summary>
        ''' WithEvents makes the Handles clauses below follow whatever instance is assigned, so each
        ''' new object created in SignIn is wired up automatically.
        ''' </summary>
        Private WithEvents _notificationClient As NotificationClient
        Private WithEvents _loginRequest As LoginRequest
        Private WithEvents _membershipListRequest As MembershipListRequest
        Private WithEvents _addressBookRequest As AddressBookRequest

        ''' <summary>
        ''' Kept from SignIn until the tweener ticket arrives, then given to the login request.
        ''' </summary>
        Private _accountPassword As String
        Private _signedIn As Boolean = False
        ''' <summary>
        ''' The group and contact lists are cleared but never replaced, so a reference obtained from
        ''' GroupList or ContactList keeps seeing later fills.
        ''' </summary>
        Private _groupList As New List(Of Group)
        Private _contactList As New List(Of Contact)
        Private _disposedValue As Boolean = False
#End Region

#Region " Constructors "
        Public Sub New()

        End Sub
#End Region

#Region " Destructors "
        ''' <summary>
        ''' SignOut runs only on the first call with disposing True. Later calls just leave the flag
        ''' set.
        ''' </summary>
        Protected Sub Dispose(ByVal disposing As Boolean)
            If Not Me._disposedValue Then
                If disposing Then
                    Me.SignOut()
                End If
            End If
            Me._disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#Region " Public Properties "
        Public ReadOnly Property SignedIn() As Boolean
            Get
                Return Me._signedIn
            End Get
        End Property

        Public Property UserDisplayName() As String
            Get
                ' Forwards to the notification client, which is Nothing until SignIn has run, so
                ' this property and the ones below need a prior SignIn.
                Return Me._notificationClient.UserDisplayName
            End Get
            Set(ByVal value As String)
                Me._notificationClient.UserDisplayName = value
            End Set
        End Property

        Public Property UserStatus() As Contact.OnlineStatus
            Get
                Return Me._notificationClient.UserStatus
            End Get
            Set(ByVal value As Contact.OnlineStatus)
                Me._notificationClient.UserStatus = value
            End Set
        End Property

        Public ReadOnly Property GroupList() As List(Of Group)
            Get
                Return Me._groupList
            End Get
        End Property

        Public ReadOnly Property ContactList() As List(Of Contact)
            Get
                Return Me._contactList
            End Get
        End Property

        Public ReadOnly Property UserContact() As Contact
            Get
                Return Me._notificationClient.UserContact
            End Get
        End Property
#End Region

#Region " Public Methods "
        ''' <summary>
        ''' SignOut runs first and disposes the previous objects. The new objects are created before
        ''' Connect, so their handlers are attached before any event can arrive.
        ''' </summary>
        Public Sub SignIn(ByVal passportName As String, ByVal password As String, ByVal initialStatus As Contact.OnlineStatus)
            Me.SignOut()
            Me._accountPassword = password
            Me._contactList.Clear()

            Me._notificationClient = New NotificationClient(passportName, initialStatus)
            Me._loginRequest = New LoginRequest()
            Me._membershipListRequest = New MembershipListRequest()
            Me._addressBookRequest = New AddressBookRequest()

            Me._notificationClient.Connect()
        End Sub

        Public Sub SignOut()
            ' Each object is checked for Nothing, so calling SignOut before any SignIn only clears
            ' the lists.
            If Not Me._loginRequest Is Nothing Then Me._loginRequest.Dispose()
            If Not Me._membershipListRequest Is Nothing Then Me._membershipListRequest.Dispose()
            Me._groupList.Clear()
            Me._contactList.Clear()
            If Not Me._notificationClient Is Nothing Then Me._notificationClient.Dispose()
        End Sub

#End Region

#Region " Client to User Methods "
        Private Sub _notificationClient_ContactStatusChanged(ByVal sender As Object, ByVal e As ContactStatusChangedEventArgs) Handles _notificationClient.ContactStatusChanged
            RaiseEvent ContactStatusChanged(Me, e)
        End Sub

#End Region

#Region " Private methods "
        ''' <summary>
        ''' First step after Connect. The login request gets the ticket, account name and stored
        ''' password, and then runs.
        ''' </summary>
        Private Sub _notificationClient_TweenerTicketReceived(ByVal sender As Object, ByVal e As EventArgs) Handles _notificationClient.TweenerTicketReceived
            Me._loginRequest.TweenerTicket = Me._notificationClient.TweenerTicket
            Me._loginRequest.AccountName = Me._notificationClient.AccountName
            Me._loginRequest.AccountPassword = Me._accountPassword
            Me._loginRequest.Execute()
        End Sub

        ''' <summary>
        ''' Signed-in state and UserSignInSucceeded come before the contact lists are fetched.
        ''' Listeners should wait for UserContactListReceived before reading ContactList.
        ''' </summary>
        Private Sub _notificationClient_UserSignIn(ByVal sender As Object, ByVal e As EventArgs) Handles _notificationClient.UserSignIn
            Me._signedIn = True

            RaiseEvent UserSignInSucceeded(Me, e)

            ' The membership request reuses the login token and writes directly into _contactList.
            Me._membershipListRequest.SecurityToken = Me._loginRequest.SecurityToken
            Me._membershipListRequest.ContactList = Me._contactList
            Me._membershipListRequest.Execute()
        End Sub

        ''' <summary>
        ''' The cause in e tells listeners whether the sign-out was requested or came from another
        ''' client signing in.
        ''' </summary>
        Private Sub _notificationClient_UserSignOut(ByVal sender As Object, ByVal e As UserSignedOutEventArgs) Handles _notificationClient.UserSignOut
            Me._signedIn = False
            ' A sign-out from elsewhere (OTH) empties the lists as SignOut does.
            Me._groupList.Clear()
            Me._contactList.Clear()
            RaiseEvent UserSignOut(Me, e)
        End Sub

        ''' <summary>
        ''' Passes the AuthorizationFailedEventArgs through unchanged, although the public delegate
        ''' declares plain EventArgs.
        ''' </summary>
        Private Sub _loginRequest_AuthorizationFailed(ByVal sender As Object, ByVal e As AuthorizationFailedEventArgs) Handles _loginRequest.AuthorizationFailed
            RaiseEvent UserSignInFailed(Me, e)
        End Sub

        Private Sub _loginRequest_AuthorizationSucceeded(ByVal sender As Object, ByVal e As EventArgs) Handles _loginRequest.AuthorizationSucceeded
            ' The chain resumes in _notificationClient_UserSignIn when the notification client
            ' raises UserSignIn.
            Me._notificationClient.SendSecurityToken(Me._loginRequest.SecurityToken)
        End Sub

        Private Sub _membershipListRequest_ContactListReceived(ByVal sender As Object, ByVal e As EventArgs) Handles _membershipListRequest.ContactListReceived
            Trace.WriteLine("[Membership list received.]")

            ' The address book request gets the same token and both shared lists, so it works on
            ' the contacts the membership request has already merged.
            Me._addressBookRequest.SecurityToken = Me._loginRequest.SecurityToken
            Me._addressBookRequest.ContactList = Me._contactList
            Me._addressBookRequest.GroupList = Me._groupList
            Me._addressBookRequest.Execute()
        End Sub

        Private Sub _addressBookRequest_ContactListReceived(ByVal sender As Object, ByVal e As EventArgs) Handles _addressBookRequest.ContactListReceived
            Trace.WriteLine("[Address book received.]")
            ' The lists and the user contact are assigned before SendPrivacySetting is called.
            Me._notificationClient.GroupList = Me._groupList
            Me._notificationClient.ContactList = Me._contactList
            Me._notificationClient.UserContact = Me._addressBookRequest.UserContact
            Me._notificationClient.SendPrivacySetting()

            ' for debugging purposes
            Dim idx As Integer
            For Each grp As Group In Me._groupList
                idx = Me._groupList.IndexOf(grp)
            Next
            Dim c As Contact
            For Each c In Me._contactList
                idx = Me._contactList.IndexOf(c)
            Next

            ' Last step of the chain. From here on, ContactList and GroupList hold the merged
            ' results.
            RaiseEvent UserContactListReceived(Me, EventArgs.Empty)
        End Sub
#End Region

#Region " Structures and delegates "
        Public Delegate Sub UserSignInFailedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Public Delegate Sub UserSignInSucceededEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Public Delegate Sub UserSignOutEventHandler(ByVal sender As Object, ByVal e As UserSignedOutEventArgs)
        Public Delegate Sub UserContactListReceivedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Public Delegate Sub ContactStatusChangedEventHandler(ByVal sender As Object, ByVal e As ContactStatusChangedEventArgs)
#End Region

    End Class

    ''' <summary>
    ''' Carries why the user was signed out. Its constructor is Protected Friend, so outside code
    ''' can read it but only this assembly or subclasses create it.
    ''' </summary>
    Public Class UserSignedOutEventArgs
        Inherits EventArgs

#Region " Fields "
        Protected _cause As SignOutCause
#End Region

#Region " Constructors "
        Protected Friend Sub New(ByVal cause As SignOutCause)
            Me._cause = cause
        End Sub
#End Region

#Region " Public properties "
        Public ReadOnly Property Cause() As SignOutCause
            Get
                Return Me._cause
            End Get
        End Property

#End Region

#Region " Types "
        ''' <summary>
        ''' Requested means the user asked to sign out. OtherClientSignedIn means a sign-in
        ''' elsewhere ended this session.
        ''' </summary>
        Public Enum SignOutCause
            Requested
            OtherClientSignedIn
        End Enum
#End Region

    End Class

    Public Class ContactStatusChangedEventArgs
        Inherits EventArgs

#Region " Fields "
        Protected _contact As Contact
        Protected _previousStatus As Contact.OnlineStatus

#End Region

#Region " Constructors "
        ''' <summary>
        ''' PreviousStatus defaults to Offline when no earlier status is passed in.
        ''' </summary>
        Protected Friend Sub New(ByVal contact As Contact)
            Me._contact = contact
            Me._previousStatus = Global.MessengerDotNET.Msnp.Contact.OnlineStatus.Offline
        End Sub

        Protected Friend Sub New(ByVal contact As Contact, ByVal previousStatus As Contact.OnlineStatus)
            Me._contact = contact
            Me._previousStatus = previousStatus
        End Sub

#End Region

#Region " Public properties "
        Public ReadOnly Property Contact() As Contact
            Get
                Return Me._contact
            End Get
        End Property

        Public ReadOnly Property PreviousStatus() As Contact.OnlineStatus
            Get
                Return Me._previousStatus
            End Get
        End Property
#End Region


    End Class
End Namespace
