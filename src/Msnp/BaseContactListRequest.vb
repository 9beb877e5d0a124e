' Base for the contact-list SOAP requests: holds the contact list they fill and the session cookie
' values taken from the security token. SecurityToken must be set before CreateRequest runs,
' because the cookie header is built from the parsed values.
Imports MessengerDotNET.Msnp.Soap

Namespace Msnp
Friend MustInherit Class BaseContactListRequest
  Inherits BaseSoapAction
  Implements IDisposable

#Region "Fields"
  Protected _contactList As List(Of Contact)
  Protected _mspAuth As String
  Protected _mspProf As String

  Private _disposedValue As Boolean = False
#End Region

#Region "Ctors"
  Protected Sub New(ByVal uri As Uri)
    MyBase.New(uri)
  End Sub
#End Region

#Region "Methods"
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If Not Me._disposedValue Then
        If disposing Then
          ' Disposing aborts any in-flight request before the base cleans up.
          Me.Abort()
        End If
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
    Me._disposedValue = True
  End Sub

  Public Property ContactList() As List(Of Contact)
    Get
      Return Me._contactList
    End Get
    Set(ByVal value As List(Of Contact))
      Me._contactList = value
    End Set
  End Property

  ''' <summary>
  ''' Takes the text after the first "=" in each of the first two "&amp;"-separated parts:
  ''' "t=abc&amp;p=def" gives "abc" and "def". A part with no "=" is kept whole, since IndexOf
  ''' returns -1. A null value or a missing second part is rethrown as FormatException.
  ''' </summary>
  Public WriteOnly Property SecurityToken() As String
    Set(ByVal value As String)
      Dim split As String()
      Try
        split = value.Split("&"c)
        _mspAuth = split(0).Substring(split(0).IndexOf("=") + 1)
        _mspProf = split(1).Substring(split(1).IndexOf("=") + 1)
      Catch ex As Exception
        Throw New FormatException("Invalid format of security token.", ex)
      End Try
    End Set
  End Property

  Protected Overloads Sub CreateRequest(ByVal soapAction As String)
    ' The base call creates _httpRequest, so headers can be added only after it.
    MyBase.CreateRequest()
    _httpRequest.Headers.Add("SOAPAction", soapAction)
    _httpRequest.Accept = "text/*"
    _httpRequest.Headers.Add("Cookie", String.Format("MSPAuth={0};MSPProf={1}", _mspAuth, _mspProf))
  End Sub
#End Region
End Class
End Namespace
