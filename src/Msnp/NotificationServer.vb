' Defines contact and group records, an event argument that carries a sign-in fault, and a SOAP
' sign-in request. Contact maps its OnlineStatus to three-letter status codes and back, keeps list
' membership as combinable role flags, and turns those flags into a numeric list flag.
' LoginRequest fills an embedded XML template with the account name, the password and a ticket,
' and passes it to the base Execute. Its ReadXML either stores the returned PUID and security
' token and raises AuthorizationSucceeded, or raises AuthorizationFailed with the fault code and
' text.
Imports System
Imports System.Collections.Generic
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.ComponentModel

Namespace Msnp
#Region "Custom types"
    Public Class Contact
        ''' <summary>
        ''' Offline comes last, is the default for a new contact, and has no status code.
        ''' </summary>
        Public Enum OnlineStatus As Integer
            Online = 0
            Busy
            Idle
            BeRightBack
            Away
            OnThePhone
            OutToLunch
            Hidden
            Offline
        End Enum

        ''' <summary>
        ''' Returns the three-letter code for every status except Offline, which falls to Case Else
        ''' and yields Nothing; the StatusCode getter relies on this mapping.
        ''' </summary>
        Public Shared Function GetStatusCode(ByVal status As Contact.OnlineStatus) As String
            Select Case status
                Case Contact.OnlineStatus.Online
                    Return "NLN"
                Case Contact.OnlineStatus.Busy
                    Return "BSY"
                Case Contact.OnlineStatus.Idle
                    Return "IDL"
                Case Contact.OnlineStatus.BeRightBack
                    Return "BRB"
                Case Contact.OnlineStatus.Away
                    Return "AWY"
                Case Contact.OnlineStatus.OnThePhone
                    Return "PHN"
                Case Contact.OnlineStatus.OutToLunch
                    Return "LUN"
                Case Contact.OnlineStatus.Hidden
                    Return "HDN"
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' A contact can hold several roles at once because this is a Flags enum; for example,
        ''' Allow Or Reverse is 9.
        ''' </summary>
        <Flags()> _
        Public Enum MemberRole As Byte
            None = 0
            Allow = 1
            Block = 2
            Forward = 4
            Reverse = 8
            Pending = 16
        End Enum

        ''' <summary>
        ''' A contact is a messenger user unless a constructor sets the flag otherwise.
        ''' </summary>
        Protected _isMessengerUser As Boolean = True
        Protected _memberRoles As MemberRole = MemberRole.None
        Protected _passportName As String
        Protected _isPassportNameHidden As Boolean
        Protected _cid As Long
        Protected _displayName As String
        Protected _groups As List(Of Group)
        Protected _status As OnlineStatus = OnlineStatus.Offline

        Friend Sub New()
            _groups = New List(Of Group)
        End Sub
        Friend Sub New(ByVal isMessengerUser As Boolean)
            _isMessengerUser = isMessengerUser
        End Sub
        Friend Sub New(ByVal isMessengerUser As Boolean, ByVal memberRoles As MemberRole)
            ' Chains through the isMessengerUser overload so the flag is set first, then stores
            ' the roles.
            MyClass.New(isMessengerUser)
            _memberRoles = memberRoles
        End Sub
        Friend Sub New(ByVal isMessengerUser As Boolean, ByVal accountName As String)
            MyClass.New(isMessengerUser)
            _passportName = accountName
        End Sub
        ''' <summary>
        ''' Builds through the account-name overload, which in turn sets the messenger flag, and
        ''' then adds the hidden flag and the id.
        ''' </summary>
        Friend Sub New(ByVal isMessengerUser As Boolean, ByVal accountName As String, ByVal accountNameHidden As Boolean, ByVal contactID As Long)
            MyClass.New(isMessengerUser, accountName)
            _isPassportNameHidden = accountNameHidden
            _cid = contactID
        End Sub

        Public Property IsMessengerUser() As Boolean
            Get
                Return _isMessengerUser
            End Get
            Friend Set(ByVal value As Boolean)
                _isMessengerUser = value
            End Set
        End Property
        Public Property MemberRoles() As MemberRole
            Get
                Return _memberRoles
            End Get
            Friend Set(ByVal value As MemberRole)
                _memberRoles = value
            End Set
        End Property
        Public Property PassportName() As String
            Get
                Return _passportName
            End Get
            Set(ByVal value As String)
                _passportName = value
            End Set
        End Property
        Public Property IsPassportNameHidden() As Boolean
            Get
                Return _isPassportNameHidden
            End Get
            Friend Set(ByVal value As Boolean)
                _isPassportNameHidden = value
            End Set
        End Property
        Public Property Cid() As Long
            Get
                Return _cid
            End Get
            Friend Set(ByVal value As Long)
                _cid = value
            End Set
        End Property
        Public Property DisplayName() As String
            Get
                Return _displayName
            End Get
            Set(ByVal value As String)
                _displayName = value
            End Set
        End Property
        Public ReadOnly Property Groups() As List(Of Group)
            Get
                Return _groups
            End Get
        End Property
        Public Property Status() As OnlineStatus
            Get
                Return _status
            End Get
            Set(ByVal Value As OnlineStatus)
                _status = Value
            End Set
        End Property
        ''' <summary>
        ''' The getter returns Nothing for Offline. The setter accepts only the eight known codes,
        ''' and any other string leaves the status unchanged.
        ''' </summary>
        Public Property StatusCode() As String
            Get
                Return Contact.GetStatusCode(_status)
            End Get
            Set(ByVal Value As String)
                Select Case Value
                    Case "NLN"
                        _status = OnlineStatus.Online
                    Case "BSY"
                        _status = OnlineStatus.Busy
                    Case "IDL"
                        _status = OnlineStatus.Idle
                    Case "BRB"
                        _status = OnlineStatus.BeRightBack
                    Case "AWY"
                        _status = OnlineStatus.Away
                    Case "PHN"
                        _status = OnlineStatus.OnThePhone
                    Case "LUN"
                        _status = OnlineStatus.OutToLunch
                    Case "HDN"
                        _status = OnlineStatus.Hidden
                End Select
            End Set
        End Property
        ''' <summary>
        ''' Every status except Offline counts as online, including Hidden.
        ''' </summary>
        Public ReadOnly Property IsOnline() As Boolean
            Get
                Return _status <> OnlineStatus.Offline
            End Get
        End Property

        ''' <summary>
        ''' Returns True when any bit of the argument is set, so HasRole(Allow Or Block) is True if
        ''' either role is present.
        ''' </summary>
        Public Function HasRole(ByVal memberRole As MemberRole) As Boolean
            Return (_memberRoles And memberRole) <> 0
        End Function
        Public Sub AddRole(ByVal memberRole As MemberRole)
            _memberRoles = _memberRoles Or memberRole
        End Sub
        ''' <summary>
        ''' For a single flag, the Xor runs only when that flag is set and so clears it; removing a
        ''' role the contact lacks changes nothing.
        ''' </summary>
        Public Sub RemoveRole(ByVal memberRole As MemberRole)
            If (_memberRoles And memberRole) <> 0 Then
                _memberRoles = _memberRoles Xor memberRole
            End If
        End Sub

        ''' <summary>
        ''' Encodes list membership as a byte: 1 for Allow, otherwise 4 for Block, plus 2 for
        ''' Forward on a messenger user. Allow wins over Block, so Allow Or Block gives 1. For
        ''' example, Allow Or Forward Or Reverse gives 3 on a messenger user and 1 on a
        ''' non-messenger user.
        ''' </summary>
        Friend Function GetListFlag() As Byte
            Dim listFlag As Byte
            Dim hasForward As Boolean

            hasForward = HasRole(MemberRole.Forward) And _isMessengerUser

            If HasRole(MemberRole.Allow) Then
                listFlag = listFlag Or 1
            ElseIf HasRole(MemberRole.Block) Then
                listFlag = listFlag Or 4
            End If

            If hasForward Then
                listFlag = listFlag Or 2
            End If

            Return listFlag
        End Function
    End Class

    ''' <summary>
    ''' Holds an identifier string and a display name; only code within the assembly can set the
    ''' identifier.
    ''' </summary>
    Public Class Group
        Protected _guid As String
        Protected _name As String

        Friend Sub New()
        End Sub
        Friend Sub New(ByVal Name As String)
            _name = Name
        End Sub
        Friend Sub New(ByVal Guid As String, ByVal Name As String)
            _guid = Guid
            _name = Name
        End Sub

        Public Property Guid() As String
            Get
                Return _guid
            End Get
            Friend Set(ByVal value As String)
                _guid = value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal Value As String)
                _name = Value
            End Set
        End Property
    End Class
#End Region

#Region "EventArgs"
    ''' <summary>
    ''' Carries the fault code and fault text that ReadXML reads from a fault response.
    ''' </summary>
    Class AuthorizationFailedEventArgs : Inherits EventArgs
        Protected _faultCode As String
        Protected _faultMessage As String

        Protected Friend Sub New(ByVal faultCode As String, ByVal faultMessage As String)
            _faultCode = faultCode
            _faultMessage = faultMessage
        End Sub

        Public ReadOnly Property FaultCode() As String
            Get
                Return _faultCode
            End Get
        End Property
        Public ReadOnly Property FaultMessage() As String
            Get
                Return _faultMessage
            End Get
        End Property
    End Class
#End Region

    ''' <summary>
    ''' Gets request sending and response handling from Soap.BaseSoapAction; this class builds the
    ''' request document and parses the reply in ReadXML.
    ''' </summary>
    Class LoginRequest : Inherits Soap.BaseSoapAction : Implements IDisposable
#Region "Events"
        ''' <summary>
        ''' Raised from ReadXML, on whichever thread runs it.
        ''' </summary>
        Public Event AuthorizationSucceeded(ByVal sender As Object, ByVal e As EventArgs)
        Public Event AuthorizationFailed(ByVal sender As Object, ByVal e As AuthorizationFailedEventArgs)
#End Region

        Private _disposedValue As Boolean = False        ' À détecter les appels redondants

        Protected _tweenerTicket As String
        Protected _accountName As String
        Protected _accountPassword As String
        Protected _puid As Long
        Protected _securityToken As String


        ''' <summary>
        ''' The base Dispose runs in Finally, so it happens even if this class's own cleanup throws.
        ''' The flag is set afterwards; from then on AccountName and AccountPassword throw, while
        ''' the other properties still return their values.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            Try
                If Not _disposedValue Then
                    If disposing Then
                    End If
                End If
            Finally
                MyBase.Dispose(disposing)
            End Try

            _disposedValue = True
        End Sub

#Region "Properties"
        ''' <summary>
        ''' Execute URL-decodes this ticket into the policy reference of the request.
        ''' </summary>
        Public Property TweenerTicket() As String
            Get
                Return _tweenerTicket
            End Get
            Set(ByVal value As String)
                _tweenerTicket = value
            End Set
        End Property
        Public Property AccountName() As String
            Get
                If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)
                Return _accountName
            End Get
            Set(ByVal value As String)
                If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)
                _accountName = value
            End Set
        End Property
        Public Property AccountPassword() As String
            Get
                If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)
                Return _accountPassword
            End Get
            Set(ByVal value As String)
                If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)
                _accountPassword = value
            End Set
        End Property
        ''' <summary>
        ''' ReadXML fills this from a hexadecimal string on success; it stays 0 until then.
        ''' </summary>
        Public ReadOnly Property PUID() As Long
            Get
                Return _puid
            End Get
        End Property
        Public ReadOnly Property SecurityToken() As String
            Get
                Return _securityToken
            End Get
        End Property
#End Region

#Region "Constructors"
        Sub New(ByVal uri As Uri)
            MyBase.New(uri)
        End Sub
        Sub New()
            ' Sign-in endpoint from the settings. Use the Uri overload to target another one.
            Me.New(New Uri(My.Settings.LoginUri))
        End Sub
#End Region

#Region "Overridden methods"
        ''' <summary>
        ''' Runs the base setup, then sets the Accept header of _httpRequest so that text responses
        ''' are requested.
        ''' </summary>
        Protected Overrides Sub CreateRequest()
            MyBase.CreateRequest()
            _httpRequest.Accept = "text/*"
        End Sub
#End Region

#Region "Public methods"
        Public Overloads Sub Execute()
            Dim xmlNode As System.Xml.XmlNode
            Dim xmlNodes As System.Xml.XmlNodeList
            Dim xmlDoc As System.Xml.XmlDocument

            With System.Reflection.Assembly.GetExecutingAssembly
                ' The resource name is built from the root namespace plus ".LoginRequest.xml", so
                ' the embedded template must be stored under that name.
                Dim xmlStream As System.IO.Stream = .GetManifestResourceStream(RootNamespace.GetRootNamespace(Me) & ".LoginRequest.xml")
                xmlDoc = New System.Xml.XmlDocument
                xmlDoc.Load(xmlStream)
                xmlStream.Close()
            End With

            Dim xmlNsMgr As New System.Xml.XmlNamespaceManager(xmlDoc.NameTable)
            With xmlNsMgr
                .AddNamespace("E", "http://schemas.xmlsoap.org/soap/envelope/")
                .AddNamespace("wst", "http://schemas.xmlsoap.org/ws/2004/04/trust")
                .AddNamespace("wsse", "http://schemas.xmlsoap.org/ws/2003/06/secext")
                .AddNamespace("ps", "http://schemas.microsoft.com/Passport/SoapServices/PPCRL")
            End With

            ' Takes every wsse child of UsernameToken in document order. The template must list
            ' the user name element before the password element, because index 0 receives the
            ' account name and index 1 the password.
            xmlNodes = xmlDoc.SelectNodes("/E:Envelope/E:Header/wsse:Security/wsse:UsernameToken/wsse:*", xmlNsMgr)
            xmlNodes(0).InnerText = _accountName
            xmlNodes(1).InnerText = _accountPassword

            xmlNode = xmlDoc.SelectSingleNode("/E:Envelope/E:Body/ps:RequestMultipleSecurityTokens/wst:RequestSecurityToken/wsse:PolicyReference", xmlNsMgr)
            ' For example, the ticket "a%3D1,b%3D2" decodes to "a=1,b=2" and becomes "?a=1&b=2".
            xmlNode.Attributes("URI").Value = "?" & System.Web.HttpUtility.UrlDecode(_tweenerTicket).Replace(","c, "&"c)

            MyBase.Execute(xmlDoc)
        End Sub
#End Region

#Region "Overridden methods"
        ''' <summary>
        ''' A Fault element under the envelope decides the outcome; without one, the response is
        ''' read as a success.
        ''' </summary>
        Protected Overrides Sub ReadXML(ByVal xmlDoc As System.Xml.XmlDocument)
            Dim xmlNode As System.Xml.XmlNode
            Dim xmlNsMgr As New System.Xml.XmlNamespaceManager(xmlDoc.NameTable)
            xmlNsMgr.AddNamespace("S", "http://schemas.xmlsoap.org/soap/envelope/")
            xmlNsMgr.AddNamespace("psf", "http://schemas.microsoft.com/Passport/SoapServices/SOAPFault")
            xmlNsMgr.AddNamespace("wst", "http://schemas.xmlsoap.org/ws/2004/04/trust")
            xmlNsMgr.AddNamespace("wsse", "http://schemas.xmlsoap.org/ws/2003/06/secext")

            xmlNode = xmlDoc.SelectSingleNode("/S:Envelope/S:Fault", xmlNsMgr)
            If xmlNode Is Nothing Then
                Dim xmlTokenNode, puidNode As System.Xml.XmlNode
                puidNode = xmlDoc.SelectSingleNode("/S:Envelope/S:Header/psf:pp/psf:PUID", xmlNsMgr)
                ' XPath positions start at 1, so [2] selects the second token response in the
                ' collection, and its binary token becomes SecurityToken.
                xmlTokenNode = xmlDoc.SelectSingleNode("/S:Envelope/S:Body/wst:RequestSecurityTokenResponseCollection/wst:RequestSecurityTokenResponse[2]/wst:RequestedSecurityToken/wsse:BinarySecurityToken", xmlNsMgr)

                ' The PUID text is parsed in base 16, so "1A" gives 26.
                _puid = Convert.ToInt64(puidNode.InnerText, 16)
                _securityToken = xmlTokenNode.InnerText

                RaiseEvent AuthorizationSucceeded(Me, EventArgs.Empty)
            Else
                Dim faultCode, faultMessage As String
                ' xmlNode("faultcode") picks the first child element with that name under Fault,
                ' and faultstring is read the same way.
                faultCode = xmlNode("faultcode").InnerText
                faultMessage = xmlNode("faultstring").InnerText

                RaiseEvent AuthorizationFailed(Me, New AuthorizationFailedEventArgs(faultCode, faultMessage))
            End If
        End Sub
#End Region
    End Class

End Namespace
