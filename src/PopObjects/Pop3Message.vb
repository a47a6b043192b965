Option Strict On
Imports System.IO
Imports System.Globalization
Imports System.Text.RegularExpressions
Namespace PopObjects

    ''' <summary>
    ''' One message of the mailbox. It fetches itself on the connection Pop3Client has opened,
    ''' with RETR, or with TOP when MaxLines is set, and splits the reply into headers and body.
    ''' </summary>
    Public Class Pop3Message

        ' Header names match without regard to case.
        Private m_headers As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Holds the lines after the blank line that ends the headers, joined with CRLF. For a
        ''' multipart message it holds the whole raw body, boundaries included.
        ''' </summary>
        Private m_body As String
        ''' <summary>
        ''' Filled by Parse only when IsMultipart is true, with one string per part. Otherwise it
        ''' stays empty.
        ''' </summary>
        Private m_parts As New List(Of String)

        ''' <summary>
        ''' Each failure has its own exception: a failed write gives Pop3SendException, a status
        ''' line without +OK gives Pop3MessageException, and a read failure inside ReadLine gives
        ''' Pop3ReceiveException.
        ''' </summary>
        Public Sub New(ByVal position As Integer, ByVal size As Integer, ByVal stream As Stream, ByVal maxLines As Integer)
            Dim command As String = "retr " & position
            ' A maxLines of 0 or less fetches the whole message with RETR. For example, position 2
            ' with maxLines 1 sends "top 2 1", which returns the headers and one body line.
            If maxLines > 0 Then
                command = "top " & position & " " & maxLines
            End If
            Try
                Dim dataArray As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(command + vbCrLf)
                stream.Write(dataArray, 0, dataArray.Length)
                stream.Flush()
            Catch e As Exception
                Throw New Pop3SendException(e.Message)
            End Try
            Dim r As String = ReadLine(stream)
            ' Only the prefix of the status line is checked. The whole reply line becomes the
            ' exception message.
            If Not r.StartsWith("+OK") Then
                Throw New Pop3MessageException(r)
            End If
            ' The reply ends at the line that holds a single dot. Nothing after it is read, as the
            ' next reply on the stream belongs to Pop3Client.
            Dim lines As New List(Of String)
            Dim line As String = ReadLine(stream)
            ' The line is compared with "." before the stuffing is undone. A body line sent as
            ' ".." therefore becomes "." and is kept instead of ending the loop, and "..dotted
            ' line" is stored as ".dotted line".
            Do Until line = "."
                ' A line that starts with a dot came dot-stuffed from the server.
                If line.StartsWith(".") Then line = line.Substring(1)
                lines.Add(line)
                line = ReadLine(stream)
            Loop
            Parse(lines)
        End Sub

        ''' <summary>
        ''' Reads one byte at a time, so nothing past the LF is taken from the stream. The LF is not
        ''' kept, and trailing CRs are trimmed after UTF-8 decoding. The end of the stream (-1) and
        ''' an IOException both become Pop3ReceiveException.
        ''' </summary>
        Private Shared Function ReadLine(ByVal stream As Stream) As String
            Dim line As New MemoryStream()
            Try
                Dim b As Integer = stream.ReadByte()
                Do Until b = 10
                    If b = -1 Then
                        Throw New Pop3ReceiveException("Connection closed by server")
                    End If
                    line.WriteByte(CByte(b))
                    b = stream.ReadByte()
                Loop
            Catch e As IOException
                Throw New Pop3ReceiveException(e.Message)
            End Try
            Return System.Text.Encoding.UTF8.GetString(line.ToArray()).TrimEnd(ControlChars.Cr)
        End Function

        Private Sub Parse(ByVal lines As List(Of String))
            ' The headers end at the first blank line. A line that starts with white space
            ' continues the header above it.
            Dim i As Integer = 0
            Dim name As String = Nothing
            ' The loop stops at the first empty line or at the end of the list. Either way, i then
            ' indexes the blank line or equals lines.Count.
            Do While i < lines.Count AndAlso lines(i).Length > 0
                Dim colon As Integer = lines(i).IndexOf(":"c)
                ' A continuation line is joined to the header above it with one space, so
                ' "Subject: A subject that is" followed by " folded over two lines" gives one
                ' value. A continuation line that comes before any header is dropped.
                If Char.IsWhiteSpace(lines(i)(0)) Then
                    If name IsNot Nothing Then m_headers(name) = m_headers(name) & " " & lines(i).Trim()
                ElseIf colon > 0 Then
                    name = lines(i).Substring(0, colon).Trim()
                    m_headers(name) = lines(i).Substring(colon + 1).Trim()
                End If
                i += 1
            Loop
            ' Skip(i + 1) passes over the blank line. With no blank line, i equals lines.Count and
            ' the body is empty.
            Dim bodyLines As List(Of String) = lines.Skip(i + 1).ToList()
            m_body = String.Join(vbCrLf, bodyLines)

            If IsMultipart Then
                ' The parts lie between the boundary lines; the last one ends with "--".
                Dim delimiter As String = "--" & Regex.Match(Header("Content-Type"), "boundary=""?([^"";]+)""?", RegexOptions.IgnoreCase).Groups(1).Value
                Dim part As List(Of String) = Nothing
                For Each bodyLine As String In bodyLines
                    Dim trimmed As String = bodyLine.TrimEnd()
                    ' A delimiter line stores the part in progress and starts a new one. The
                    ' closing "--abc--" stores the last part and stops the loop. Text before the
                    ' first delimiter is never added, because part is still Nothing then.
                    If trimmed = delimiter OrElse trimmed = delimiter & "--" Then
                        If part IsNot Nothing Then m_parts.Add(String.Join(vbCrLf, part))
                        If trimmed <> delimiter Then Exit For
                        part = New List(Of String)
                    ElseIf part IsNot Nothing Then
                        part.Add(bodyLine)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' An absent header gives "", so none of the properties below returns Nothing.
        ''' </summary>
        Private Function Header(ByVal name As String) As String
            Dim value As String = Nothing
            If m_headers.TryGetValue(name, value) Then
                Return value
            End If
            Return ""
        End Function

        Public ReadOnly Property From() As String
            Get
                Return Header("From")
            End Get
        End Property

        Public ReadOnly Property [To]() As String
            Get
                Return Header("To")
            End Get
        End Property

        Public ReadOnly Property Cc() As String
            Get
                Return Header("Cc")
            End Get
        End Property

        Public ReadOnly Property Subject() As String
            Get
                Return Header("Subject")
            End Get
        End Property

        Public ReadOnly Property Body() As String
            Get
                Return m_body
            End Get
        End Property

        ''' <summary>
        ''' The Date header, without its trailing comment such as "(UTC)". DateTime.MinValue when
        ''' there is none or it cannot be read.
        ''' </summary>
        Public ReadOnly Property [Date]() As DateTime
            Get
                Dim value As DateTime
                ' The greedy pattern removes everything from the first "(" to the last ")", so
                ' "Tue, 01 Dec 2026 10:30:00 +0000 (UTC)" loses "(UTC)". With DateTimeStyles.None,
                ' a value that carries an offset comes back converted to local time.
                If Not DateTime.TryParse(Regex.Replace(Header("Date"), "\(.*\)", "").Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, value) Then
                    Return DateTime.MinValue
                End If
                Return value
            End Get
        End Property

        Public ReadOnly Property MessageId() As String
            Get
                Return Header("Message-ID")
            End Get
        End Property

        Public ReadOnly Property ReturnPath() As String
            Get
                Return Header("Return-Path")
            End Get
        End Property

        Public ReadOnly Property Organization() As String
            Get
                Return Header("Organization")
            End Get
        End Property

        Public ReadOnly Property Mailer() As String
            Get
                Return Header("X-Mailer")
            End Get
        End Property

        Public ReadOnly Property Language() As String
            Get
                Return Header("Content-Language")
            End Get
        End Property

        Public ReadOnly Property Priority() As String
            Get
                Return Header("X-Priority")
            End Get
        End Property

        Public ReadOnly Property Encoding() As String
            Get
                Return Header("Content-Transfer-Encoding")
            End Get
        End Property

        Public ReadOnly Property ReplyTo() As String
            Get
                Return Header("Reply-To")
            End Get
        End Property

        Public ReadOnly Property MimeVersion() As String
            Get
                Return Header("MIME-Version")
            End Get
        End Property

        Public ReadOnly Property IsMultipart() As Boolean
            Get
                ' The match is on the prefix and ignores case, so "Multipart/Mixed; boundary=x"
                ' counts.
                Return Header("Content-Type").StartsWith("multipart/", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        ''' <summary>
        ''' A non-generic enumerator over the part strings. It yields nothing for a message that is
        ''' not multipart.
        ''' </summary>
        Public ReadOnly Property MultipartEnumerator() As IEnumerator
            Get
                Return m_parts.GetEnumerator()
            End Get
        End Property

    End Class

End Namespace
