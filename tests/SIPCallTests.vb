Imports System.Net.NetworkInformation
Imports Xunit

Public Class SIPCallTests

    <Fact>
    Public Sub InitializeIsRefusedByTheLicenceCheckAndConnectFindsTheSdkOffline()
        Dim sip As New SIPCall()
        Dim errors As New List(Of String)
        ' Each entry is the status, a space and the message, so the expected list below fixes both
        ' the values and the order of the reports.
        AddHandler sip.OnError, Sub(status, message) errors.Add(status.ToString() + " " + message)
        Assert.False(sip.Initialize())
        Assert.NotEqual("", sip.LocalAddress)
        sip.Connect("sip:100@127.0.0.1")
        Assert.Equal({"12 License Key is not valid.", "10 You are not Online, please click the 'Online' button first."}, errors)
        ' The overall status ends at the status of the later offline report, 10, rather than the
        ' licence refusal, 12.
        Assert.Equal(10, sip.OverallStatus)
    End Sub

    <Fact>
    Public Sub GetNetworkInterfaceNamesEachInterfaceAndItsFirstAddress()
        Dim sip As New SIPCall()
        Dim interfaces() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()
        ' The counts must match so that an index into GetAllNetworkInterfaces picks the same
        ' interface from GetNetworkInterface.
        Assert.Equal(interfaces.Length, sip.GetNumberOfNetworkInterfaces())
        ' Picking an interface with at least one unicast address keeps UnicastAddresses(0) below
        ' in range.
        Dim index As Integer = Array.FindIndex(interfaces, Function(n) n.GetIPProperties().UnicastAddresses.Count > 0)
        Dim found As SIPCall.NetworkInterface = sip.GetNetworkInterface(index)
        Assert.Equal(interfaces(index).Name, found.Name)
        Assert.Equal(interfaces(index).GetIPProperties().UnicastAddresses(0).Address.ToString(), found.Address)
        ' An index equal to the count is one past the end and yields Nothing rather than throwing.
        Assert.Null(sip.GetNetworkInterface(interfaces.Length))
    End Sub

    <Fact>
    Public Sub ChallengesThatARegistrationAnswersDoNotShutTheSdkDownButAThirdUnansweredOneDoes()
        Dim sip As New SIPCall()
        Dim errors As New List(Of Integer)
        AddHandler sip.OnError, Sub(status, message) errors.Add(status)
        Dim challenge As String = "SIP/2.0 401 Unauthorized" + vbCrLf + "CSeq: 2 REGISTER" + vbCrLf
        ' Each 401 challenge to a REGISTER here is followed by OnRegistered, so three challenges
        ' in all still raise no error.
        For refresh As Integer = 1 To 3
            Raise(sip, "SipOcx_OnIncomingDiagnostic", challenge, "127.0.0.1", 5060)
            Raise(sip, "OnRegistered")
        Next
        Assert.Empty(errors)
        ' With no OnRegistered between them, three challenges in a row give exactly one 401
        ' report, not one per challenge.
        For attempt As Integer = 1 To 3
            Raise(sip, "SipOcx_OnIncomingDiagnostic", challenge, "127.0.0.1", 5060)
        Next
        Assert.Equal({401}, errors)
    End Sub

    <Fact>
    Public Sub AFailedConnectionIsReportedAndEveryKeyToneReachesTheHost()
        Dim sip As New SIPCall()
        Dim errors As New List(Of Integer)
        Dim tones As New List(Of Integer)
        AddHandler sip.OnError, Sub(status, message) errors.Add(status)
        AddHandler sip.ToneReceived, Sub(tone) tones.Add(tone)
        ' The argument passed is 0, yet the status reported and kept as OverallStatus is 408.
        Raise(sip, "SipOcx_OnFailToConnect", 0)
        Assert.Equal({408}, errors)
        Assert.Equal(408, sip.OverallStatus)
        ' The expected codes show that a digit keeps its own value, while star maps to 10, hash to
        ' 11 and D to 15.
        For Each digit As String In {"5", "*", "#", "D"}
            Raise(sip, "OnToneReceived", 0, digit)
        Next
        Assert.Equal({5, 10, 11, 15}, tones)
    End Sub

End Class
