' Exposes mail sending to COM callers by holding one System.Net.Mail SmtpClient and one
' MailMessage per instance and passing most property reads and writes straight through to them. A
' caller sets the server, addresses, subject and body, may call AddAttachment, and then calls
' Send. AddAttachment and Send catch exceptions instead of throwing them, and report the outcome
' through Status and StatusMessage. Send always ends by calling Reset, so recipients and
' attachments must be given again for each message, while the sender, subject and body carry over.
Imports System.Net.Mail
Imports System.Net

''' <summary>
''' This class provides a sensible wrapper around System.Net.Mail.SmtpClient
''' suitable for legacy COM-based clients like VB6 and ASP
''' </summary>
<ComClass(SmtpClient.ClassId, SmtpClient.InterfaceId, SmtpClient.EventsId)> _
Public Class SmtpClient

#Region " Lib Info "

    ''' <summary>
    ''' ComClass registers the type and its interfaces under these GUIDs. COM clients bind to them,
    ''' so changing any value breaks clients registered against the old ones.
    ''' </summary>
    Public Const ClassId As String = "652ACCC3-BAA4-493c-8CD5-8202534535E5"
    Public Const InterfaceId As String = "82331BD5-6FF0-452d-9E68-F8822B61749C"
    Public Const EventsId As String = "D0067972-DA7C-4f7f-9D97-546CC6603CA9"

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Returned Status.  Typically zero (0) for success or -1 for failure.
    ''' You should check StatusMessage for more info.
    ''' </summary>
    Public ReadOnly Property Status() As Integer
        Get
            Return _Status
        End Get
    End Property
    ''' <summary>
    ''' Holds 0 after a successful call and -1 for a general exception. After an SmtpException it
    ''' holds the numeric SmtpStatusCode, for example 550 for an unavailable mailbox.
    ''' </summary>
    Private _Status As Integer

    ''' <summary>
    ''' The StatusMessage.  Obviously for -1 failures look for a more detailed error message here.
    ''' </summary>
    Public ReadOnly Property StatusMessage() As String
        Get
            Return _StatusMessage
        End Get
    End Property
    Private _StatusMessage As String

    Public Property Server() As String
        Get
            Return Smtp.Host
        End Get
        Set(ByVal value As String)
            Smtp.Host = value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return Smtp.Port
        End Get
        Set(ByVal value As Integer)
            Smtp.Port = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the number of seconds to wait before timing out the SMTP request.  Default (in System.Net.Mail.SmtpClient) is 100s.
    ''' </summary>
    Public Property Timeout() As Integer
        Get
            ' Smtp.Timeout is in milliseconds. The division gives a Double that CInt rounds, so
            ' the library default of 100000 reads as 100.
            Return CInt(Smtp.Timeout / 1000)
        End Get
        Set(ByVal value As Integer)
            ' Converts seconds to milliseconds, so 30 becomes 30000.
            Smtp.Timeout = value * 1000
        End Set
    End Property

    ''' <summary>
    ''' Kept here rather than on Smtp, because Send builds credentials from it only when it is
    ''' non-empty.
    ''' </summary>
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property
    Private _UserName As String

    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property
    Private _Password As String

    Public Property FromAddress() As String
        Get
            Return Message.From.Address
        End Get
        Set(ByVal value As String)
            ' MailAddress parses the text and throws a FormatException for a malformed address.
            ' This setter has no catch, so that exception reaches the caller.
            Message.From = New MailAddress(value)
        End Set
    End Property

    Public Property ReturnAddress() As String
        Get
            Return Message.ReplyTo.Address
        End Get
        Set(ByVal value As String)
            Message.ReplyTo = New MailAddress(value)
        End Set
    End Property

    Public Property ToAddress() As String
        Get
            Return Message.To.ToString
        End Get
        Set(ByVal value As String)
            ' Each assignment adds a recipient instead of replacing the list, so setting it twice
            ' gives two recipients. The getter returns the whole collection as comma-separated
            ' text, and the list lasts until Reset.
            Message.To.Add(value)
        End Set
    End Property

    Public Property SenderAddress() As String
        Get
            Return Message.Sender.Address
        End Get
        Set(ByVal value As String)
            Message.Sender = New MailAddress(value)
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return Message.Subject
        End Get
        Set(ByVal value As String)
            Message.Subject = value
        End Set
    End Property

    Public Property Body() As String
        Get
            Return Message.Body
        End Get
        Set(ByVal value As String)
            Message.Body = value
        End Set
    End Property

    Public Property BodyIsHtml() As Boolean
        Get
            Return Message.IsBodyHtml
        End Get
        Set(ByVal value As Boolean)
            Message.IsBodyHtml = value
        End Set
    End Property

    Public Property EnableSSL() As Boolean
        Get
            Return Smtp.EnableSsl
        End Get
        Set(ByVal value As Boolean)
            Smtp.EnableSsl = value
        End Set
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Add a filename pointing to a file on disk to be attached
    ''' </summary>
    Public Function AddAttachment(ByVal FileName As String) As Integer
        Try
            _Status = 0
            ' The Attachment constructor opens the named file. A missing or unreadable file fails
            ' here and is reported as -1 with its message.
            Message.Attachments.Add(New Mail.Attachment(FileName))
        Catch ex As Exception
            _Status = -1
            _StatusMessage = ex.Message
            If (Not (ex.InnerException Is Nothing)) Then
                ' Appends the inner exception's message in parentheses so that the underlying
                ' cause is kept in StatusMessage.
                _StatusMessage = _StatusMessage + " (" + ex.InnerException.Message + ")"
            End If
        End Try
        Return Status
    End Function

    ''' <summary>
    ''' Call this to reinitialized.  (Destroys any attachment and To information.)
    ''' Is implicitly done after Sending as well.
    ''' </summary>
    Public Sub Reset()
        If Message Is Nothing Then Return
        ' Attachments opened from files are disposed first to release their file handles. Clearing
        ' the collection alone would only drop the references.
        For Each Attachment As System.Net.Mail.Attachment In Message.Attachments
            Attachment.Dispose()
        Next
        Message.Attachments.Clear()
        ' Only recipients and attachments are cleared. From, Subject, Body and the Smtp settings
        ' stay for the next Send.
        Message.To.Clear()
    End Sub

    ''' <summary>
    ''' Send the message
    ''' </summary>
    Public Function Send() As Integer

        Try

            Try

                _Status = 0
                _StatusMessage = "Sending..."

                ' Credentials are attached only when a user name is set, and they pair it with
                ' Password.
                If Not String.IsNullOrEmpty(UserName) Then Smtp.Credentials = New NetworkCredential(UserName, Password)
                ' Smtp.Send blocks until the server accepts the message or the Timeout elapses.
                Smtp.Send(Message)

                _StatusMessage = "Success"

            Catch ex As SmtpException

                ' Uses the server's status code as Status, so callers can tell SMTP failures apart
                ' from the -1 general failures.
                _Status = ex.StatusCode
                _StatusMessage = ex.Message
                If (Not (ex.InnerException Is Nothing)) Then
                    _StatusMessage = _StatusMessage + " (" + ex.InnerException.Message + ")"
                End If

            Catch ex As Exception

                _Status = -1
                _StatusMessage = ex.Message
                If (Not (ex.InnerException Is Nothing)) Then
                    _StatusMessage = _StatusMessage + " (" + ex.InnerException.Message + ")"
                End If

            End Try

        Finally
            ' Runs after success and after either kind of failure, so every Send leaves the
            ' message with no recipients or attachments.
            Reset()
        End Try

        Return Status

    End Function

#End Region

#Region " Private Properties "

    ''' <summary>
    ''' Both objects live as long as this instance, and every property and method shares them.
    ''' </summary>
    Private Smtp As New System.Net.Mail.SmtpClient()
    Private Message As New System.Net.Mail.MailMessage

#End Region

End Class
