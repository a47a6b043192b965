Option Strict On
Imports System.Net.Security
Imports System.IO
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
''' <summary>
''' The ComClass attribute exposes the class to COM under the identifiers that the constants below
''' repeat.
''' </summary>
<Microsoft.VisualBasic.ComClass("DED76051-B22E-4fbf-8E96-D0390436C702", "363813E4-A4B6-4905-B764-51C7321849D7", "EF2DFCE7-D0C8-4d87-9C09-2158155035A4")> _
Public Class Pop3Client

    Public Const ClassId As String = "DED76051-B22E-4fbf-8E96-D0390436C702"
    Public Const InterfaceId As String = "363813E4-A4B6-4905-B764-51C7321849D7"
    Public Const EventsId As String = "EF2DFCE7-D0C8-4d87-9C09-2158155035A4"

    ''' <summary>
    ''' GetPop3String reads each server reply with a single Read into a buffer of this many bytes,
    ''' so one call returns at most 256 characters.
    ''' </summary>
    Private Const MAX_BUFFER_READ_SIZE As Integer = 256

    ' Private Properties

    Private m_inboxPosition As Integer
    ''' <summary>
    ''' A value of -1 means no message number is pending. Any other value is the number the next
    ''' NextEmail fetches, and it is used only once. GetEmail sets it, and so does
    ''' DeleteCurrentEmail.
    ''' </summary>
    Private m_directPosition As Integer
    Private m_serverName As String
    Private m_userName As String = ""
    Private m_password As String = ""
    Private m_SSL As Boolean
    Private m_pop3port As Integer = 110
    ''' <summary>
    ''' Nothing here means no connection. Send and GetPop3String throw on Nothing, and
    ''' CloseConnection resets both fields to Nothing.
    ''' </summary>
    Private m_tcpClient As TcpClient = Nothing
    ''' <summary>
    ''' Holds the SslStream when SSL is on and the raw network stream otherwise. Every command and
    ''' reply goes through it.
    ''' </summary>
    Private m_socketStream As Stream = Nothing
    Private m_maxLines As Integer
    ''' <summary>
    ''' The timeout is in seconds. Zero or less leaves the socket defaults untouched.
    ''' </summary>
    Private m_timeOut As Integer
    Private m_updateServer As Boolean = True
    ''' <summary>
    ''' OpenInbox copies UpdateServer into this field, so a change made during a session does not
    ''' affect whether CloseConnection sends QUIT. Under POP3, deletions are applied only after
    ''' QUIT.
    ''' </summary>
    Private m_savedUpdateServer As Boolean
    Private m_size As Integer
    ''' <summary>
    ''' The current message. It stays Nothing until NextEmail succeeds and is cleared by
    ''' CloseConnection; the header properties below read through it.
    ''' </summary>
    Private m_pop3Message As PopObjects.Pop3Message = Nothing
    ' methods

    Private Sub Connect()
        Try
            m_tcpClient = New TcpClient
            ' The socket timeouts take milliseconds, so a Timeout of 30 becomes 30000.
            If Timeout > 0 Then
                m_tcpClient.ReceiveTimeout = Timeout * 1000
                m_tcpClient.SendTimeout = Timeout * 1000
            End If
            m_tcpClient.Connect(m_serverName, m_pop3port)
            If m_SSL Then
                ' The server certificate is checked against m_serverName as the target host.
                Dim ssl As New SslStream(m_tcpClient.GetStream())
                ssl.AuthenticateAsClient(m_serverName)
                m_socketStream = ssl
            Else
                m_socketStream = m_tcpClient.GetStream()
            End If
            ' The timeouts are set again on the stream in use, because reads and writes go through
            ' it, which can be the SslStream rather than the socket.
            If Timeout > 0 Then
                m_socketStream.ReadTimeout = Timeout * 1000
                m_socketStream.WriteTimeout = Timeout * 1000
            End If
        Catch e As Exception
            ' The connection is closed, so that CloseConnection and OpenInbox find none half open.
            m_tcpClient.Close()
            m_tcpClient = Nothing
            Throw New PopObjects.Pop3ConnectException(e.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Each command goes out as ASCII with the CRLF terminator that POP3 requires. Any write
    ''' failure is rethrown as a send exception.
    ''' </summary>
    Private Sub Send(ByVal data As String)
        If m_tcpClient Is Nothing Then
            Throw New PopObjects.Pop3MessageException("Connection to server is closed")
        End If
        Try
            Dim dataArray As Byte() = (System.Text.ASCIIEncoding.ASCII.GetBytes(data + vbCrLf))
            m_socketStream.Write(dataArray, 0, dataArray.Length)
            m_socketStream.Flush()

        Catch e As Exception
            Throw New PopObjects.Pop3SendException(e.Message)
        End Try
    End Sub

    ''' <summary>
    ''' A single Read can return part of a reply or more than one line. If the server has closed the
    ''' stream, Read returns 0 and the result is an empty string.
    ''' </summary>
    Private Function GetPop3String() As String
        If m_tcpClient Is Nothing Then
            Throw New PopObjects.Pop3MessageException("Connection server is closed")
        End If
        Dim buffer As Byte() = New Byte(MAX_BUFFER_READ_SIZE - 1) {}
        Dim readLength As Integer
        Dim popString As String = Nothing
        Try
            readLength = m_socketStream.Read(buffer, 0, buffer.Length)
            popString = System.Text.ASCIIEncoding.ASCII.GetString(buffer, 0, readLength)
        Catch e As Exception
            Throw New PopObjects.Pop3ReceiveException(e.Message)
        End Try
        Return popString
    End Function

    ''' <summary>
    ''' USER and PASS must each get a reply starting with +OK. The length check runs first so that a
    ''' short reply fails as a login error instead of a Substring exception.
    ''' </summary>
    Private Sub LoginToInbox()
        Send("user " + m_userName)
        Dim r As String = GetPop3String()
        If r.Length < 3 OrElse (Not r.Substring(0, 3).Equals("+OK")) Then
            Throw New PopObjects.Pop3LoginException("login not accepted")
        End If
        Send("pass " + m_password)
        r = GetPop3String()
        If r.Length < 3 OrElse (Not r.Substring(0, 3).Equals("+OK")) Then
            Throw New PopObjects.Pop3LoginException("login/password not accepted")
        End If
    End Sub

    ''' <summary>
    ''' QUIT is sent only on a live connection and only if the session was opened with updating on.
    ''' The fields are cleared in every case, so this also works on a client that was never opened.
    ''' </summary>
    Public Sub CloseConnection()
        If m_tcpClient IsNot Nothing AndAlso m_tcpClient.Connected Then
            If m_savedUpdateServer Then
                Send("quit")
            End If
            m_socketStream.Close()
            m_tcpClient.Close()
        End If
        m_socketStream = Nothing
        m_tcpClient = Nothing
        m_pop3Message = Nothing
    End Sub

    ''' <summary>
    ''' Success means the reply contains +OK. The message number sent is the current Position.
    ''' </summary>
    Public Function DeleteCurrentEmail() As Boolean
        Dim success As Boolean = False
        Send("dele " & m_inboxPosition)
        Dim r As String = GetPop3String()
        Dim m As Match = Regex.Match(r, "^.*\+OK.*$")
        If m.Success Then
            success = True
            '   We set the current position to 0 meaning the current email is null, and NextEmail
            '   goes on with the message after the deleted one
            m_directPosition = m_inboxPosition + 1
            m_inboxPosition = 0
        End If
        Return success
    End Function

    ''' <summary>
    ''' Deletes by number without touching Position or the pending number.
    ''' </summary>
    Public Function DeleteEmail(ByVal directPosition As Integer) As Boolean
        Dim success As Boolean = False
        Send("dele " & directPosition)
        Dim r As String = GetPop3String()
        Dim m As Match = Regex.Match(r, "^.*\+OK.*$")
        If m.Success Then
            success = True
        End If
        Return success
    End Function

    ''' <summary>
    ''' A negative number throws before anything is sent; otherwise the number is queued and fetched
    ''' at once through NextEmail.
    ''' </summary>
    Public Function GetEmail(ByVal directPosition As Integer) As Boolean
        Dim success As Boolean
        If directPosition >= 0 Then
            m_directPosition = directPosition
            success = NextEmail()
        Else
            Throw New PopObjects.Pop3MessageException("Position less than zero")
        End If
        Return success
    End Function
    ' the main driver of the email fetching routine.  Sends the pop commands
    ' reads responses and creates a new email for retrieval by the caller.  If
    ' more emails exist on the server, true is returned.  If no more emails or
    ' error then false is returned.

    Public Function NextEmail() As Boolean

        ' The message number is chosen from the pending number if there is one. Otherwise it is 1
        ' on a fresh inbox and Position + 1 after a fetch, so after message 2 the client asks for
        ' 3.
        Dim p As Integer
        If m_directPosition = -1 Then
            If m_inboxPosition = 0 Then
                p = 1
            Else
                p = m_inboxPosition + 1
            End If
        Else
            p = m_directPosition
            m_directPosition = -1
        End If

        ' A LIST n reply looks like "+OK n size"; the size field is the one read below.
        Send("list " + p.ToString())
        Dim r As String = GetPop3String()
        ' On -ERR, for example past the last message, the method returns False and Position keeps
        ' its old value.
        If r.Length = 0 OrElse r.Substring(0, 4).Equals("-ERR") Then
            Return False
        End If
        m_inboxPosition = p
        ' For the reply "+OK 2 1530\r\n", the first line split on spaces gives "1530" as the third
        ' token, which becomes m_size.
        Dim tokenArray As String() = r.Split(New Char() {ControlChars.Cr})
        Dim headerArray As String() = tokenArray(0).Split(New Char() {" "c})
        m_size = Integer.Parse(headerArray(2))
        ' The message object receives the number, the size, the same open stream and m_maxLines.
        m_pop3Message = New GalveVik.PopObjects.Pop3Message(m_inboxPosition, m_size, m_socketStream, m_maxLines)
        Return True
    End Function

    ''' <summary>
    ''' Order matters here: positions are reset, any earlier session is closed, the update flag is
    ''' captured, and then the connection, the greeting check and the login follow. ServerName and
    ''' the credentials must be set before this call.
    ''' </summary>
    Public Sub OpenInbox()
        m_inboxPosition = 0
        m_directPosition = -1
        CloseConnection()
        m_savedUpdateServer = m_updateServer
        Connect()
        Dim cr As String = GetPop3String()
        ' The server greeting must begin with +OK before login is tried.
        If cr.Length = 0 OrElse (Not cr.Substring(0, 3).Equals("+OK")) Then
            Throw New PopObjects.Pop3ReceiveException("Invalid initial POP3 response")
        End If
        LoginToInbox()
    End Sub

    Public Property ServerName() As String
        Get
            Return m_serverName
        End Get
        Set(ByVal Value As String)
            m_serverName = Value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return m_userName
        End Get
        Set(ByVal Value As String)
            m_userName = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_password
        End Get
        Set(ByVal Value As String)
            m_password = Value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return m_pop3port
        End Get
        Set(ByVal Value As Integer)
            m_pop3port = Value
        End Set
    End Property

    ''' <summary>
    ''' Given in seconds; it is read only when Connect runs.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            Return m_timeOut
        End Get
        Set(ByVal Value As Integer)
            m_timeOut = Value
        End Set
    End Property

    Public Property MaxLines() As Integer
        Get
            Return m_maxLines
        End Get
        Set(ByVal Value As Integer)
            m_maxLines = Value
        End Set
    End Property

    ''' <summary>
    ''' The size from the last successful LIST reply.
    ''' </summary>
    Public ReadOnly Property Size() As Integer
        Get
            Return m_size
        End Get
    End Property

    ''' <summary>
    ''' Zero before the first fetch and after DeleteCurrentEmail.
    ''' </summary>
    Public ReadOnly Property Position() As Integer
        Get
            Return m_inboxPosition
        End Get
    End Property

    ''' <summary>
    ''' Read only at connect time; Port is not changed when this is set.
    ''' </summary>
    Public Property SSLEnabled() As Boolean
        Get
            Return m_SSL
        End Get
        Set(ByVal Value As Boolean)
            m_SSL = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes effect at the next OpenInbox.
    ''' </summary>
    Public Property UpdateServer() As Boolean
        Get
            Return m_updateServer
        End Get
        Set(ByVal Value As Boolean)
            m_updateServer = Value
        End Set
    End Property

    ''' <summary>
    ''' This and the header properties that follow pass straight through to the current message, so
    ''' reading them before NextEmail succeeds dereferences Nothing.
    ''' </summary>
    Public ReadOnly Property From() As String
        Get
            Return m_pop3Message.From
        End Get
    End Property

    Public ReadOnly Property [To]() As String
        Get
            Return m_pop3Message.To
        End Get
    End Property

    Public ReadOnly Property Cc() As String
        Get
            Return m_pop3Message.Cc
        End Get
    End Property

    Public ReadOnly Property Subject() As String
        Get
            Return m_pop3Message.Subject
        End Get
    End Property

    Public ReadOnly Property Body() As String
        Get
            ' A missing body is returned as an empty string rather than Nothing.
            If m_pop3Message.Body Is Nothing Then
                Return ""
            Else
                Return m_pop3Message.Body
            End If
        End Get
    End Property

    Public ReadOnly Property [Date]() As DateTime
        Get
            Return m_pop3Message.Date
        End Get
    End Property

    Public ReadOnly Property MessageId() As String
        Get
            Return m_pop3Message.MessageId
        End Get
    End Property

    Public ReadOnly Property ReturnPath() As String
        Get
            Return m_pop3Message.ReturnPath
        End Get
    End Property

    Public ReadOnly Property Organization() As String
        Get
            Return m_pop3Message.Organization
        End Get
    End Property

    Public ReadOnly Property Mailer() As String
        Get
            Return m_pop3Message.Mailer
        End Get
    End Property

    Public ReadOnly Property Language() As String
        Get
            Return m_pop3Message.Language
        End Get
    End Property

    Public ReadOnly Property Priority() As String
        Get
            Return m_pop3Message.Priority
        End Get
    End Property

    Public ReadOnly Property Encoding() As String
        Get
            Return m_pop3Message.Encoding
        End Get
    End Property

    Public ReadOnly Property ReplyTo() As String
        Get
            Return m_pop3Message.ReplyTo
        End Get
    End Property

    Public ReadOnly Property MimeVersion() As String
        Get
            Return m_pop3Message.MimeVersion
        End Get
    End Property

    Private ReadOnly Property MultipartEnumerator() As IEnumerator
        Get
            Return m_pop3Message.MultipartEnumerator
        End Get
    End Property

    Public ReadOnly Property IsMultipart() As Boolean
        Get
            Return m_pop3Message.IsMultipart
        End Get
    End Property

    ''' <summary>
    ''' Sends STAT and takes the first number after +OK. CRLF is stripped first so that the replace
    ''' pattern covers the whole reply: "+OK 5 12000\r\n" becomes "5". A reply that does not match
    ''' gives 0.
    ''' </summary>
    Public ReadOnly Property MessageCount() As Integer
        Get
            Dim count As Integer = 0
            If m_tcpClient Is Nothing Then
                Throw New PopObjects.Pop3MessageException("Pop3 server not connected")
            End If
            Send("stat")
            Dim r As String = GetPop3String()
            Dim m As Match = Regex.Match(r, "^.*\+OK[ |" & vbTab & "]+([0-9]+)[ |" & vbTab & "]+.*$")
            If m.Success Then
                count = Integer.Parse(Regex.Replace(r.Replace(vbCrLf, ""), "^.*\+OK[ |" & vbTab & "]+([0-9]+)[ |" & vbTab & "]+.*$", "$1"))
            End If
            Return count
        End Get
    End Property

End Class
