' Stand-in for HSCF, the home-automation server's connection library, which no package registry
' serves. One TCP connection carries calls both ways: each call (method name and arguments) goes
' to the other side, runs there by name on the object handed in, and its answer or error comes
' back. Both the Speaker client and the server stand-in use it.
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp

Namespace HSCF.Communication.Scs.Communication.EndPoints
    Public MustInherit Class ScsEndPoint
    End Class
End Namespace

Namespace HSCF.Communication.Scs.Communication.EndPoints.Tcp
    Public Class ScsTcpEndPoint
        Inherits ScsEndPoint
        Public ReadOnly IpAddress As String
        Public ReadOnly TcpPort As Integer
        Public Sub New(ByVal ipAddress As String, ByVal port As Integer)
            Me.IpAddress = ipAddress
            TcpPort = port
        End Sub
    End Class
End Namespace

Namespace HSCF.Communication.Scs.Communication

    <Serializable()> Friend Class Message
        Public Id As Integer
        Public IsReply As Boolean
        Public Method As String
        Public Args() As Object
        Public Result As Object
        Public ErrorText As String
    End Class

    ''' <summary>One open connection: sends calls and answers, and runs the calls that arrive on Target.</summary>
    Public Class Channel
        <ThreadStatic()> Private Shared mCurrent As Channel
        Private ReadOnly tcp As TcpClient
        Private ReadOnly stream As NetworkStream
        Private ReadOnly formatter As New BinaryFormatter
        Private ReadOnly replies As New Dictionary(Of Integer, Message)
        Private nextId As Integer
        Private open As Boolean = True
        Public ReadOnly Target As Object
        Public Tag As Object
        Public Event Closed As EventHandler

        ''' <summary>The channel whose incoming call runs on this thread.</summary>
        Public Shared ReadOnly Property Current As Channel
            Get
                Return mCurrent
            End Get
        End Property

        Public Sub New(ByVal tcp As TcpClient, ByVal target As Object)
            Me.tcp = tcp
            Me.Target = target
            stream = tcp.GetStream()
            Dim reader As New Thread(AddressOf ReadLoop)
            reader.IsBackground = True
            reader.Start()
        End Sub

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return open
            End Get
        End Property

        Private Sub Send(ByVal m As Message)
            SyncLock formatter
                formatter.Serialize(stream, m)
                stream.Flush()
            End SyncLock
        End Sub

        ''' <summary>Calls method on the other side and returns its answer, or throws its error.</summary>
        Public Function Invoke(ByVal method As String, ByVal args() As Object) As Object
            Dim m As New Message With {.Method = method, .Args = args}
            SyncLock replies
                If Not open Then Throw New CommunicationException("The connection is closed.")
                nextId += 1
                m.Id = nextId
            End SyncLock
            Send(m)
            Dim reply As Message = Nothing
            SyncLock replies
                Do Until replies.TryGetValue(m.Id, reply) OrElse Not open
                    Monitor.Wait(replies)
                Loop
                replies.Remove(m.Id)
            End SyncLock
            If reply Is Nothing Then Throw New CommunicationException("The connection was closed before " & method & " answered.")
            If reply.ErrorText IsNot Nothing Then Throw New CommunicationException(reply.ErrorText)
            Return reply.Result
        End Function

        Private Sub ReadLoop()
            Try
                Do
                    Dim m As Message = CType(formatter.Deserialize(stream), Message)
                    If m.IsReply Then
                        SyncLock replies
                            replies(m.Id) = m
                            Monitor.PulseAll(replies)
                        End SyncLock
                    Else
                        ' Each call on a thread of its own, so that replies keep being read.
                        Dim worker As New Thread(Sub() Answer(m))
                        worker.IsBackground = True
                        worker.Start()
                    End If
                Loop
            Catch ex As Exception
            End Try
            Close()
        End Sub

        Private Sub Answer(ByVal m As Message)
            mCurrent = Me
            Dim reply As New Message With {.Id = m.Id, .IsReply = True}
            Try
                reply.Result = InvokeByName(Target, m.Method, m.Args)
                If reply.Result IsNot Nothing AndAlso Not reply.Result.GetType().IsSerializable Then reply.Result = reply.Result.ToString()
            Catch ex As TargetInvocationException
                reply.ErrorText = ex.InnerException.Message
            Catch ex As Exception
                reply.ErrorText = ex.Message
            End Try
            Try
                Send(reply)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>Runs the public method of that name whose parameters fit the arguments, each converted to its parameter's type.</summary>
        Public Shared Function InvokeByName(ByVal target As Object, ByVal method As String, ByVal args() As Object) As Object
            If args Is Nothing Then args = New Object() {}
            For Each mi As MethodInfo In target.GetType().GetMethods(BindingFlags.Public Or BindingFlags.Instance)
                If Not String.Equals(mi.Name, method, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim ps() As ParameterInfo = mi.GetParameters()
                Dim required As Integer = ps.Count(Function(p) Not p.IsOptional)
                If args.Length < required OrElse args.Length > ps.Length Then Continue For
                Dim values(ps.Length - 1) As Object
                For i As Integer = 0 To ps.Length - 1
                    If i >= args.Length Then
                        values(i) = ps(i).DefaultValue
                    Else
                        values(i) = ConvertTo(args(i), ps(i).ParameterType)
                    End If
                Next
                Return mi.Invoke(target, values)
            Next
            Throw New MissingMethodException(target.GetType().Name, method)
        End Function

        Friend Shared Function ConvertTo(ByVal value As Object, ByVal type As Type) As Object
            If value Is Nothing OrElse type Is GetType(Void) OrElse type.IsInstanceOfType(value) Then Return value
            If type.IsByRef Then type = type.GetElementType()
            If type.IsEnum Then
                If TypeOf value Is String Then Return [Enum].Parse(type, CStr(value), True)
                Return [Enum].ToObject(type, value)
            End If
            If TypeOf value Is String AndAlso type IsNot GetType(String) Then
                Return ComponentModel.TypeDescriptor.GetConverter(type).ConvertFromInvariantString(CStr(value))
            End If
            Return Convert.ChangeType(value, type, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Sub Close()
            SyncLock replies
                If Not open Then Return
                open = False
                Monitor.PulseAll(replies)
            End SyncLock
            Try
                tcp.Close()
            Catch ex As Exception
            End Try
            RaiseEvent Closed(Me, EventArgs.Empty)
        End Sub
    End Class

    Public Class CommunicationException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    ''' <summary>A T whose every call goes through the channel that getChannel gives at the time of the call.</summary>
    Friend Class CallProxy
        Inherits RealProxy
        Private ReadOnly getChannel As Func(Of Channel)

        Public Sub New(ByVal type As Type, ByVal getChannel As Func(Of Channel))
            MyBase.New(type)
            Me.getChannel = getChannel
        End Sub

        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            Dim c As IMethodCallMessage = CType(msg, IMethodCallMessage)
            Try
                Dim ch As Channel = getChannel()
                If ch Is Nothing Then Throw New CommunicationException("Not connected.")
                Dim result As Object = ch.Invoke(c.MethodName, c.Args)
                result = Channel.ConvertTo(result, CType(c.MethodBase, MethodInfo).ReturnType)
                Return New ReturnMessage(result, Nothing, 0, c.LogicalCallContext, c)
            Catch ex As Exception
                Return New ReturnMessage(ex, c)
            End Try
        End Function
    End Class

End Namespace

Namespace HSCF.Communication.ScsServices.Client

    Public Interface IScsServiceClient(Of T)
        Sub Connect()
        Sub Disconnect()
        ReadOnly Property ServiceProxy As T
        Event Disconnected As EventHandler
    End Interface

    Public Class ScsServiceClientBuilder
        Public Shared Function CreateClient(Of T)(ByVal endPoint As ScsEndPoint, ByVal clientObject As Object) As IScsServiceClient(Of T)
            Return New ScsServiceClient(Of T)(CType(endPoint, ScsTcpEndPoint), clientObject)
        End Function
    End Class

    Friend Class ScsServiceClient(Of T)
        Implements IScsServiceClient(Of T)
        Private ReadOnly endPoint As ScsTcpEndPoint
        Private ReadOnly clientObject As Object
        Private ReadOnly proxy As T
        Private channel As Channel
        Public Event Disconnected As EventHandler Implements IScsServiceClient(Of T).Disconnected

        Public Sub New(ByVal endPoint As ScsTcpEndPoint, ByVal clientObject As Object)
            Me.endPoint = endPoint
            Me.clientObject = clientObject
            proxy = CType(New CallProxy(GetType(T), Function() channel).GetTransparentProxy(), T)
        End Sub

        Public Sub Connect() Implements IScsServiceClient(Of T).Connect
            If channel IsNot Nothing AndAlso channel.IsOpen Then Return
            Dim tcp As New TcpClient()
            tcp.Connect(endPoint.IpAddress, endPoint.TcpPort)
            channel = New Channel(tcp, clientObject)
            AddHandler channel.Closed, Sub() RaiseEvent Disconnected(Me, EventArgs.Empty)
        End Sub

        Public Sub Disconnect() Implements IScsServiceClient(Of T).Disconnect
            If channel IsNot Nothing Then channel.Close()
        End Sub

        Public ReadOnly Property ServiceProxy As T Implements IScsServiceClient(Of T).ServiceProxy
            Get
                Return proxy
            End Get
        End Property
    End Class

End Namespace

Namespace HSCF.Communication.ScsServices.Service

    ''' <summary>The server side: accepts connections and runs their calls on the service object.</summary>
    Public Class ScsServiceApplication
        Private ReadOnly listener As TcpListener
        Private ReadOnly service As Object
        Private ReadOnly mClients As New List(Of Channel)
        Public Event ClientConnected(ByVal client As Channel)
        Public Event ClientDisconnected(ByVal client As Channel)

        Public Sub New(ByVal endPoint As ScsTcpEndPoint, ByVal service As Object)
            listener = New TcpListener(Net.IPAddress.Parse(endPoint.IpAddress), endPoint.TcpPort)
            Me.service = service
        End Sub

        Public Sub Start()
            listener.Start()
            Dim accepter As New Thread(AddressOf AcceptLoop)
            accepter.IsBackground = True
            accepter.Start()
        End Sub

        ''' <summary>A snapshot of the open connections.</summary>
        Public ReadOnly Property Clients As List(Of Channel)
            Get
                SyncLock mClients
                    Return New List(Of Channel)(mClients)
                End SyncLock
            End Get
        End Property

        Private Sub AcceptLoop()
            Do
                Dim ch As New Channel(listener.AcceptTcpClient(), service)
                SyncLock mClients
                    mClients.Add(ch)
                End SyncLock
                AddHandler ch.Closed, AddressOf OnClosed
                RaiseEvent ClientConnected(ch)
            Loop
        End Sub

        Private Sub OnClosed(ByVal sender As Object, ByVal e As EventArgs)
            SyncLock mClients
                mClients.Remove(CType(sender, Channel))
            End SyncLock
            RaiseEvent ClientDisconnected(CType(sender, Channel))
        End Sub
    End Class

End Namespace
