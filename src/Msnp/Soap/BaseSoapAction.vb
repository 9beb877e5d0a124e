Imports System.Xml
Imports System.Net
Imports System.IO

Namespace Msnp.Soap
  ''' <summary>
  ''' Posts an XML document asynchronously and hands the parsed reply to ReadXML, which runs on the
  ''' callback thread.
  ''' </summary>
  Friend MustInherit Class BaseSoapAction
    Implements IDisposable

    Protected _requestUri As Uri
    Protected _httpRequest As HttpWebRequest
    Private _disposedValue As Boolean

    Friend Property RequestUri() As Uri
      Get
        Return _requestUri
      End Get
      Set(ByVal value As Uri)
        _requestUri = value
      End Set
    End Property

    Public Sub New()
      _disposedValue = False
    End Sub
    Public Sub New(ByVal uri As Uri)
      _disposedValue = False
      _requestUri = uri
    End Sub

    ''' <summary>
    ''' After Abort sets _httpRequest to Nothing, the callbacks exit without calling ReadXML.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean) 'Never called directly
      If Not _disposedValue Then
        If disposing Then
          If _httpRequest IsNot Nothing Then
            _httpRequest.Abort()
            _httpRequest = Nothing
          End If
        End If
      End If
      _disposedValue = True
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub CreateRequest()
      _httpRequest = HttpWebRequest.Create(_requestUri)
      _httpRequest.ProtocolVersion = HttpVersion.Version11
      _httpRequest.Method = "POST"
      _httpRequest.ContentType = "text/xml; charset=utf-8"
      _httpRequest.KeepAlive = True
      _httpRequest.CachePolicy = New Cache.HttpRequestCachePolicy(Cache.HttpRequestCacheLevel.BypassCache)
    End Sub
    Public Overridable Sub Execute(ByVal xmlDoc As XmlDocument)
      'Ensure this method isn't called after the object is disposed
      If _disposedValue Then _
          Throw New ObjectDisposedException(Me.GetType().Name)

      'Create new WebRequest every single time you need to execute something
      'instead of creating an instance variable 
      Me.CreateRequest()
      _httpRequest.BeginGetRequestStream(AddressOf EndGetRequestStream, xmlDoc)
    End Sub
    Public Overridable Sub Abort()
      If _httpRequest IsNot Nothing Then
        _httpRequest.Abort()
        _httpRequest = Nothing
      End If
    End Sub

    Private Sub EndGetRequestStream(ByVal ar As IAsyncResult)
      ' Read once, since Abort or Dispose on another thread may set the field to Nothing.
      Dim request As HttpWebRequest = _httpRequest
      'The Loading process was aborted in the meantime
      If request Is Nothing Then Exit Sub

      ' A WebException here or in EndGetResponse, or a reply that is not XML, ends the request
      ' silently; ReadXML is not called.
      Try
        Using writeStream As Stream = request.EndGetRequestStream(ar)
          Dim doc As XmlDocument = CType(ar.AsyncState, XmlDocument)
          ' The document is written in UTF-8, without a byte order mark, as ContentType says.
          doc.Save(New System.Xml.XmlTextWriter(writeStream, New System.Text.UTF8Encoding(False)))
        End Using

        request.BeginGetResponse(AddressOf EndGetResponse, Nothing)
      Catch ex As WebException
      End Try
    End Sub
    Private Sub EndGetResponse(ByVal ar As IAsyncResult)
      Dim request As HttpWebRequest = _httpRequest
      'The Loading process was aborted in the meantime
      If request Is Nothing Then Exit Sub

      Dim response As HttpWebResponse
      Try
        response = CType(request.EndGetResponse(ar), HttpWebResponse)
      Catch ex As WebException
        ' An error status still carries a response, which is closed to free its connection.
        If ex.Response IsNot Nothing Then ex.Response.Close()
        Exit Sub
      End Try

      Dim readDoc As New XmlDocument
      Try
        Using readStream As Stream = response.GetResponseStream()
          readDoc.Load(readStream)
        End Using
      Catch ex As XmlException
        ' A malformed or truncated reply ends the request like a failed one.
        Exit Sub
      End Try
      Me.ReadXML(readDoc)
    End Sub

    Protected MustOverride Sub ReadXML(ByVal xmlDoc As XmlDocument)

  End Class
End Namespace
