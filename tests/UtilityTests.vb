Imports System.Net
Imports Xunit

Public Class UtilityTests

    <Fact>
    Public Sub FindProcessByNameGivesTheIdOfARunningProcessHereOrOnANamedMachine()
        ' Starting the sleep program gives a process with a known name for 30 seconds, and Kill in
        ' Finally stops it even when an assertion fails.
        Using sleeper As Process = Process.Start("sleep", "30")
            Try
                Dim id As Integer = New Utility().FindProcessByName("sleep")
                Assert.Equal("sleep", Process.GetProcessById(id).ProcessName)
                ' The overload that takes a machine name finds the same process when given this
                ' host's own name.
                Assert.Equal("sleep", Process.GetProcessById(New Utility().FindProcessByName("sleep", Environment.MachineName)).ProcessName)
            Finally
                sleeper.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub FindProcessByNameGivesZeroWhenNoProcessHasTheName()
        ' A name that no process has yields 0, not an exception.
        Assert.Equal(0, New Utility().FindProcessByName("no-such-process-galvevik"))
    End Sub

    <Fact>
    Public Sub GetLocalIpAddressListGivesEachAddressOfThisHost()
        Dim expected As String() = Array.ConvertAll(Dns.GetHostEntry(Dns.GetHostName()).AddressList, Function(a) a.ToString())
        Assert.NotEmpty(expected)
        ' The list must match the DNS host entry's addresses as strings, in the same order.
        Assert.Equal(expected, New Utility().GetLocalIpAddressList())
    End Sub

End Class
