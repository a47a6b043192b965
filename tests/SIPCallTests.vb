Imports System.Net.NetworkInformation
Imports Xunit

Public Class SIPCallTests

    <Fact>
    Public Sub InitializeIsRefusedByTheLicenceCheckAndConnectFindsTheSdkOffline()
        Dim sip As New SIPCall()
        Dim errors As New List(Of String)
        AddHandler sip.OnError, Sub(status, message) errors.Add(status.ToString() + " " + message)
        Assert.False(sip.Initialize())
        Assert.NotEqual("", sip.LocalAddress)
        sip.Connect("sip:100@127.0.0.1")
        Assert.Equal({"12 License Key is not valid.", "10 You are not Online, please click the 'Online' button first."}, errors)
        Assert.Equal(10, sip.OverallStatus)
    End Sub

    <Fact>
    Public Sub GetNetworkInterfaceNamesEachInterfaceAndItsFirstAddress()
        Dim sip As New SIPCall()
        Dim interfaces() As NetworkInterface = NetworkInterface.GetAllNetworkInterfaces()
        Assert.Equal(interfaces.Length, sip.GetNumberOfNetworkInterfaces())
        Dim index As Integer = Array.FindIndex(interfaces, Function(n) n.GetIPProperties().UnicastAddresses.Count > 0)
        Dim found As SIPCall.NetworkInterface = sip.GetNetworkInterface(index)
        Assert.Equal(interfaces(index).Name, found.Name)
        Assert.Equal(interfaces(index).GetIPProperties().UnicastAddresses(0).Address.ToString(), found.Address)
        Assert.Null(sip.GetNetworkInterface(interfaces.Length))
    End Sub

End Class
