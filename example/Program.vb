''' <summary>
''' Does what a COM client of GalveVik (a VB6 program or an ASP page) does: creates each class,
''' calls it and prints what comes back. The mail part needs the servers of
''' tests/mail-servers.sh.
''' </summary>
Module Program

    ''' <summary>
    ''' The Handles clauses below bind Sip_OnError and Tapi_OnError only through these WithEvents
    ''' fields. VB allows WithEvents only at module or class level, so these cannot be locals in
    ''' Main.
    ''' </summary>
    Private WithEvents Sip As SIPCall
    Private WithEvents Tapi As TapiCall

    ''' <summary>
    ''' Nothing here catches exceptions. A failure such as Pop3Client's exception for an unreachable
    ''' server therefore ends the run before the SIP and TAPI parts.
    ''' </summary>
    Sub Main()
        Dim crypto As New Cryptography()
        Dim secret As String = crypto.EncryptString("Hello from GalveVik")
        Console.WriteLine("Cryptography.EncryptString: " & secret)
        Console.WriteLine("Cryptography.DecryptString: " & crypto.DecryptString(secret))
        Console.WriteLine("Cryptography.UrlEncode: " & crypto.UrlEncode("Hello from GalveVik & co"))

        Dim util As New Utility()
        Console.WriteLine("Utility.GetLocalIpAddressList: " & String.Join(", ", util.GetLocalIpAddressList()))
        Console.WriteLine("Utility.FindProcessByName(dovecot): " & util.FindProcessByName("dovecot"))

        Dim smtp As New SmtpClient()
        ' Port 12525 for SMTP and port 11110 for POP3 are the ports that MailServers in the tests
        ' uses.
        smtp.Server = "127.0.0.1"
        smtp.Port = 12525
        smtp.FromAddress = "example@galvevik.test"
        smtp.ToAddress = "tester@galvevik.test"
        smtp.Subject = "Sent by the GalveVik example at " & Now
        smtp.Body = "Hello from GalveVik."
        ' The return value of Send is not used here; the result is read from Status and
        ' StatusMessage instead.
        smtp.Send()
        Console.WriteLine("SmtpClient.Send: " & smtp.Status & " " & smtp.StatusMessage)

        Dim pop As New Pop3Client()
        pop.ServerName = "127.0.0.1"
        pop.Port = 11110
        pop.UserName = "tester"
        pop.Password = "secret"
        pop.OpenInbox()
        Console.WriteLine("Pop3Client.MessageCount: " & pop.MessageCount)
        ' The mail tests show that NextEmail returns False once no message is left. After the
        ' first successful call, Position is 1.
        Do While pop.NextEmail()
            Console.WriteLine("  " & pop.Position & ": " & pop.From & " | " & pop.Subject)
        Loop
        pop.CloseConnection()

        ' The new object is assigned to the WithEvents field before Initialize runs, so an OnError
        ' raised during Initialize already reaches Sip_OnError.
        Sip = New SIPCall()
        Console.WriteLine("SIPCall.Initialize: " & Sip.Initialize())
        For i As Integer = 0 To Sip.GetNumberOfNetworkInterfaces() - 1
            ' An interface with no address gives Nothing.
            Console.WriteLine("SIPCall.GetNetworkInterface(" & i & "): " & If(Sip.GetNetworkInterface(i)?.ToString(), "Nothing"))
        Next

        Tapi = New TapiCall()
        Console.WriteLine("TapiCall.AssemblyVersion: " & Tapi.AssemblyVersion())
        Tapi.Initialize()
        Console.WriteLine("TapiCall.NumberOfTapiDevices: " & Tapi.NumberOfTapiDevices())
        Console.WriteLine("TapiCall.NumberOfCountries: " & Tapi.NumberOfCountries())
        ' A For loop reads its bound once, so NumberOfCountries is called once for the loop.
        ' GetCountry takes indexes from 0 to count - 1, and a count of 0 runs the loop body no
        ' times.
        For i As Integer = 0 To Tapi.NumberOfCountries() - 1
            Console.WriteLine("TapiCall.GetCountry(" & i & "): " & Tapi.GetCountry(i))
        Next
    End Sub

    Private Sub Sip_OnError(ByVal Status As Integer, ByVal Message As String) Handles Sip.OnError
        Console.WriteLine("SIPCall.OnError: " & Status & " " & Message)
    End Sub

    Private Sub Tapi_OnError(ByVal Code As Integer, ByVal Message As String) Handles Tapi.OnError
        Console.WriteLine("TapiCall.OnError: " & Code & " " & Message)
    End Sub

End Module
