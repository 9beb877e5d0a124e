' Provides a line-based text protocol client over TCP for subclasses to build on. Connect starts
' an asynchronous connection. ConnectCallback then opens an ASCII reader and writer on the network
' stream, queues ReadNextCommand on the thread pool and raises Connected. ReadNextCommand reads
' one line at a time, splits it on spaces and passes it to the subclass's InterpretCommand.
' SendCommand writes upper-cased command lines with an optional transaction number. The client,
' stream, reader and writer are shared between the caller's thread and the reading threads.
Imports System
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Web
Imports System.Diagnostics
Imports System.ComponentModel

Namespace Msnp
    MustInherit Class BaseTcpClient : Implements IDisposable
#Region "Constants"
        ''' <summary>
        ''' Separates a command from its parameters on every received line.
        ''' </summary>
        Protected Const _paramSeparator As Char = " "c
#End Region

#Region "Events"
        Protected Delegate Sub ReadNextCommandDelegate()
        Protected Delegate Sub ConnectedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        Protected Delegate Sub DisconnectedEventHandler(ByVal sender As Object, ByVal e As EventArgs)

        Protected Event Connected As ConnectedEventHandler
        Protected Event Disconnected As DisconnectedEventHandler
#End Region

#Region "Attributes"
        Protected WithEvents _client As TcpClient
        Protected _networkStream As NetworkStream
        Protected _networkTextWriter As StreamWriter
        Protected _networkTextReader As StreamReader
        ''' <summary>
        ''' Holds the transaction number that SendCommand appends next; it starts at 1 and grows
        ''' only when a command is sent with a number.
        ''' </summary>
        Protected _nextTrID As Integer = 1
#End Region

        Private _disposedValue As Boolean = False        ' À détecter les appels redondants

        ''' <summary>
        ''' Receives each line's first token, lowercased, and the remaining space-separated tokens
        ''' in their original order. It runs on a thread-pool thread, and the next line is not read
        ''' until it returns.
        ''' </summary>
        Protected MustOverride Sub InterpretCommand(ByVal command As String, ByVal [params] As String())

#Region "Properties"
        Public ReadOnly Property IsDisposed() As Boolean
            Get
                Return _disposedValue
            End Get
        End Property
        Public Property Client() As TcpClient
            Get
                If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)
                Return _client
            End Get
            Set(ByVal value As TcpClient)
                If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)
                _client = Value
            End Set
        End Property
#End Region

#Region "Constructors"
        Public Sub New()
        End Sub
#End Region

#Region "destructor"
        ''' <summary>
        ''' Disconnect runs before _disposedValue is set, because Disconnect throws once the object
        ''' is marked disposed. The flag is set even when disposing is False, and repeated calls
        ''' only set it again.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not _disposedValue Then
                If disposing Then
                    Me.Disconnect()
                    If Not _networkStream Is Nothing Then
                        _networkStream.Dispose()
                        _networkStream = Nothing
                    End If
                End If
            End If
            _disposedValue = True
        End Sub

        ' Ce code est ajouté par Visual Basic pour la bonne implémentation du modèle Supprimable.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#Region "Public methods"
        ''' <summary>
        ''' Closes any existing connection and creates a new TcpClient for each attempt. The call
        ''' returns at once, and ConnectCallback handles the outcome.
        ''' </summary>
        Public Overridable Sub Connect(ByVal remoteEP As IPEndPoint)
            If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)

            Disconnect()
            _client = New TcpClient

            _client.BeginConnect(remoteEP.Address, remoteEP.Port, AddressOf Me.ConnectCallback, Nothing)
        End Sub
        ''' <summary>
        ''' Works like the endpoint overload, except that the TcpClient resolves the host name.
        ''' </summary>
        Public Overridable Sub Connect(ByVal host As String, ByVal port As Integer)
            If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)

            Disconnect()
            _client = New TcpClient

            _client.BeginConnect(host, port, AddressOf Me.ConnectCallback, Nothing)
        End Sub
        ''' <summary>
        ''' Closes the socket and the client only while connected; closing makes a pending read in
        ''' ReadNextCommand end with an exception. Text already buffered in the reader is dropped.
        ''' </summary>
        Public Overridable Sub Disconnect()
            If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)

            If Not _client Is Nothing AndAlso _client.Connected Then
                _client.Client.Close()
                _client.Close()
                _networkTextReader.DiscardBufferedData()
            End If
        End Sub
#End Region

#Region "Protected methods"
        ''' <summary>
        ''' Writes the bytes straight to the network stream and flushes at once, bypassing the text
        ''' writer.
        ''' </summary>
        Protected Sub SendData(ByVal data() As Byte)
            If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)

            Trace.WriteLine(String.Format("[{0} raw bytes sent.]", data.Length))
            _networkStream.Write(data, 0, data.Length)
            _networkStream.Flush()
        End Sub
        Protected Sub SendCommand(ByVal command As String, ByVal sendTrID As Boolean, ByVal ParamArray params As String())
            If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)

            ' For example, SendCommand("ver", True, "A", "B") with _nextTrID at 1 builds "VER 1 A
            ' B". With sendTrID False and no params, only the upper-cased command is sent.
            Dim commandString As String = command.ToUpper & IIf(sendTrID, " " & _nextTrID.ToString, String.Empty) & IIf(params.Length > 0, " " & String.Join(" ", params), String.Empty)
            Trace.WriteLine(">>> " & commandString)

            _networkTextWriter.WriteLine(commandString)
            ' The writer buffers its output, so the line reaches the network only on this flush;
            ' while not connected, the line stays in the buffer.
            If _client.Connected Then _networkTextWriter.Flush()

            ' The number advances only after it is used, so each numbered command gets its own
            ' value.
            If sendTrID Then _nextTrID += 1
        End Sub

        ''' <summary>
        ''' Resolves the host name of the socket's current remote endpoint by reverse DNS, and uses
        ''' the address text when the lookup throws a SocketException.
        ''' </summary>
        Protected Function GetHostName(ByVal ipAddress As IPAddress) As String
            If _disposedValue Then Throw New ObjectDisposedException(Me.GetType.Name)

            Dim remoteEndPoint As IPEndPoint = _client.Client.RemoteEndPoint
            Dim serverName As String
            Try
                serverName = Dns.GetHostEntry(remoteEndPoint.Address).HostName
            Catch ex As SocketException
                serverName = remoteEndPoint.Address.ToString
            End Try

            Return serverName
        End Function
#End Region

#Region "Private methods"
        ''' <summary>
        ''' Reads and handles one line, then queues the next read on the thread pool, so commands
        ''' are handled one at a time in arrival order. The loop ends at end of stream, on an
        ''' IOException or ObjectDisposedException, or when the client is no longer connected.
        ''' </summary>
        Private Sub ReadNextCommand()
            If _disposedValue Then Exit Sub

            If _client.Connected Then
                Dim commandString As String
                Dim baseCommand As String
                Dim commandParams() As String
                Dim commandTokens() As String
                Dim lastParamIndex As Integer

                Try
                    commandString = _networkTextReader.ReadLine
                    If commandString Is Nothing Then Exit Sub


                    ' For example, "USR 5 OK name" gives baseCommand "usr" and params {"5", "OK",
                    ' "name"}. An empty line gives one empty token, so the params array is sized
                    ' -1 and ends up empty. Repeated spaces yield empty parameters.
                    commandTokens = commandString.Split(_paramSeparator)
                    lastParamIndex = commandTokens.GetUpperBound(0)
                    baseCommand = commandTokens(0).ToLower
                    ReDim commandParams(lastParamIndex - 1)
                    Array.Copy(commandTokens, 1, commandParams, 0, commandTokens.Length - 1)

                    Trace.WriteLine("<<< " & commandString)

                    ' A command whose handling fails is logged, and reading goes on with the next.
                    Try
                        InterpretCommand(baseCommand, commandParams)
                    Catch ex As Exception When Not TypeOf ex Is IO.IOException
                        Trace.WriteLine(String.Format("Error interpreting command: {0}", ex.ToString))
                    End Try

                    ' Queuing the next read, instead of looping, lets this call return and release
                    ' its thread-pool thread; the read is queued only after InterpretCommand has
                    ' returned.
                    Dim Caller As New ReadNextCommandDelegate(AddressOf Me.ReadNextCommand)
                    Caller.BeginInvoke(Nothing, Nothing)

                Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
                    ' Closing the socket in Disconnect ends a pending read with an IOException, or
                    ' an ObjectDisposedException once the stream is closed, which is logged only
                    ' while still connected.
                    If _client.Connected Then Trace.WriteLine(String.Format("Error reading command: {0}", ex.ToString))

                End Try
            Else
                Thread.Sleep(10)
            End If
        End Sub
        ''' <summary>
        ''' Runs on a thread-pool thread, so Connected handlers that touch Windows Forms controls
        ''' must marshal to the UI thread. EndConnect rethrows any connection failure here, where it
        ''' is logged and nothing more happens.
        ''' </summary>
        Private Sub ConnectCallback(ByVal ar As IAsyncResult)
            Try
                _client.EndConnect(ar)
            Catch ex As SocketException
                Trace.WriteLine(String.Format("Error connecting: {0}", ex.Message))
                Exit Sub
            End Try
            ' The reader and writer share one network stream and use ASCII, so any character
            ' outside ASCII is replaced with '?'.
            _networkStream = _client.GetStream
            _networkTextWriter = New StreamWriter(_networkStream, Encoding.ASCII)
            _networkTextReader = New StreamReader(_networkStream, Encoding.ASCII)

            Dim remoteEndPoint As IPEndPoint = _client.Client.RemoteEndPoint
            Dim serverName As String = GetHostName(remoteEndPoint.Address)
            Dim port As Integer = remoteEndPoint.Port

            Trace.WriteLine(String.Format("[Connected to {0} on port {1}]", serverName, port))

            'Begin reading
            Dim Caller As New ReadNextCommandDelegate(AddressOf Me.ReadNextCommand)
            ' Reading is queued before Connected is raised, so the read loop picks up replies to
            ' commands sent from Connected handlers.
            Caller.BeginInvoke(Nothing, Nothing)
            Thread.Sleep(10)

            RaiseEvent Connected(Me, EventArgs.Empty)
        End Sub
        ''' <summary>
        ''' Logs the remote host and raises Disconnected; it does nothing once the object is
        ''' disposed.
        ''' </summary>
        Private Sub DisconnectCallback(ByVal ar As IAsyncResult)
            If _disposedValue Then Exit Sub

            Dim remoteEndPoint As IPEndPoint = _client.Client.RemoteEndPoint
            Dim serverName As String = GetHostName(remoteEndPoint.Address)
            Dim port As Integer = remoteEndPoint.Port

            Trace.WriteLine(String.Format("[Disconnected from {0}]", serverName))
            RaiseEvent Disconnected(Me, EventArgs.Empty)
        End Sub
        ''' <summary>
        ''' Continues the read loop on the calling thread unless the object is disposed.
        ''' </summary>
        Private Sub InterpretCommandCallback(ByVal ar As IAsyncResult)
            If _disposedValue Then Exit Sub

            ReadNextCommand()
        End Sub
#End Region


    End Class

End Namespace
