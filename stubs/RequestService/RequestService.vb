' Stand-in for the company's request service (Default.aspx, respons.aspx, logg.aspx) and its
' desktop-message service (DesktopMessages.ashx), which can't be had here. An HttpListener on a
' loopback port serves them from a data folder:
'   rasphone.pbk   the profile handed out; its key is the upper-case SHA-256 hex of the file
'   logg.txt       one line per logg.aspx call: its query
'   messages.json  [{"RecipientId":1,"Upn":"...","Title":"...","Body":"...","CreatedUtc":"...","Acked":false}]
' The same port answers the client's TCP probe of the VPN server.
' Start: RequestService.exe <port> <data folder>
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization

''' <summary>
''' Each request arrives on the HttpListener callback, which re-arms the listener before answering,
''' so requests can overlap. Answer then runs under one lock, so reads and rewrites of the data
''' files never interleave. It maps the lower-cased path to a page and falls through to 404.
''' DesktopMessage is the record read from the messages file and written back when a message is
''' acknowledged.
''' </summary>
Public Class DesktopMessage
    Public Property RecipientId As Integer
    Public Property Upn As String
    Public Property Title As String
    Public Property Body As String
    Public Property CreatedUtc As DateTime
    Public Property Acked As Boolean
End Class

Public Class RequestService
    Private ReadOnly listener As New HttpListener()
    Private ReadOnly dataFolder As String
    Private ReadOnly json As New JavaScriptSerializer()

    Public Sub New(port As Integer, dataFolder As String)
        Me.dataFolder = dataFolder
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
    End Sub

    Public Shared Sub Main(args As String())
        Dim service As New RequestService(CInt(args(0)), args(1))
        service.Start()
        Console.WriteLine("RequestService listening on 127.0.0.1:" & args(0))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start()
        listener.Start()
        listener.BeginGetContext(AddressOf OnContext, Nothing)
    End Sub

    Private Sub OnContext(ar As IAsyncResult)
        Dim ctx As HttpListenerContext
        Try
            ctx = listener.EndGetContext(ar)
            listener.BeginGetContext(AddressOf OnContext, Nothing)
        Catch
            Return
        End Try
        Dim status = 200
        Dim text As String
        SyncLock Me
            Try
                text = Answer(ctx.Request, status)
            Catch ex As Exception
                status = 500 : text = ex.Message
            End Try
        End SyncLock
        Dim bytes = Encoding.UTF8.GetBytes(text)
        ctx.Response.StatusCode = status
        ctx.Response.ContentLength64 = bytes.Length
        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
        ctx.Response.Close()
    End Sub

    Private Function Answer(request As HttpListenerRequest, ByRef status As Integer) As String
        Dim q = request.QueryString
        Select Case request.Url.AbsolutePath.ToLowerInvariant()
            Case "/default.aspx"
                Dim key = CurrentKey()
                If key Is Nothing Then Return "<html><body>Services is down</body></html>"
                Return "<html><body><form>" &
                       "<input type=""hidden"" id=""hdnRespA"" value=""" & key & """ />" &
                       "<input type=""hidden"" id=""hdnRespB"" value=""" & key & """ />" &
                       "</form></body></html>"
            Case "/respons.aspx"
                Dim key = CurrentKey()
                If key IsNot Nothing AndAlso String.Equals(q("h"), key, StringComparison.OrdinalIgnoreCase) Then
                    Return File.ReadAllText(ProfilePath)
                End If
            Case "/logg.aspx"
                File.AppendAllText(Path.Combine(dataFolder, "logg.txt"), request.Url.Query & Environment.NewLine)
                Return "OK"
            Case "/desktopmessages.ashx"
                Dim messages = ReadMessages()
                If q("action") = "poll" Then
                    Return json.Serialize(messages.Where(Function(m) Not m.Acked AndAlso
                        String.Equals(m.Upn, q("upn"), StringComparison.OrdinalIgnoreCase)).ToList())
                End If
                If q("action") = "ack" AndAlso request.HttpMethod = "POST" Then
                    Dim found = messages.FirstOrDefault(Function(m) m.RecipientId.ToString() = q("recipientId"))
                    If found IsNot Nothing Then
                        found.Acked = True
                        File.WriteAllText(MessagesPath, json.Serialize(messages))
                        Return "OK"
                    End If
                End If
        End Select
        status = 404
        Return "Not found"
    End Function

    Private ReadOnly Property ProfilePath As String
        Get
            Return Path.Combine(dataFolder, "rasphone.pbk")
        End Get
    End Property

    Private ReadOnly Property MessagesPath As String
        Get
            Return Path.Combine(dataFolder, "messages.json")
        End Get
    End Property

    Private Function CurrentKey() As String
        If Not File.Exists(ProfilePath) Then Return Nothing
        Using sha = SHA256.Create()
            Return String.Concat(sha.ComputeHash(File.ReadAllBytes(ProfilePath)).Select(Function(b) b.ToString("X2")))
        End Using
    End Function

    Private Function ReadMessages() As List(Of DesktopMessage)
        If Not File.Exists(MessagesPath) Then Return New List(Of DesktopMessage)()
        Return json.Deserialize(Of List(Of DesktopMessage))(File.ReadAllText(MessagesPath))
    End Function
End Class
