' Wraps two lookups for COM callers: the ID of a process found by name, either locally or on a
' named machine, and the text form of every address that DNS returns for this host's own name.
Option Compare Text
Imports System.Diagnostics
Imports System.Net
Imports System.Environment
<ComClass(Utility.ClassId, Utility.InterfaceId, Utility.EventsId)> _
Public Class Utility

    Public Const ClassId As String = "BDFE57ED-3FE5-48db-81B3-28FA5A0D4071"
    Public Const InterfaceId As String = "1FCCEEB3-6E2F-48c0-B959-4436B9C89640"
    Public Const EventsId As String = "C0AFB066-76F8-45bb-AA19-583D1FF1B560"

    Public Sub New()
        MyBase.New()
    End Sub

    Function FindProcessByName(ByVal ProcessName As String, Optional ByVal SystemName As String = "") As Integer
        Dim processes() As Process
        If SystemName.Length = 0 Then
            processes = Process.GetProcessesByName(ProcessName)
        Else
            processes = Process.GetProcessesByName(ProcessName, SystemName)
        End If
        ' No match yields 0, and when several processes match, the first array element wins.
        If processes.Length = 0 Then
            Return 0
        Else
            Return processes(0).Id
        End If
    End Function

    Function GetLocalIpAddressList() As String()

        ' Starts with one slot, and each address after the first grows the array by one, so an
        ' empty address list returns a single Nothing entry.
        Dim ret(0) As String
        Dim isFirst = True
        Dim host As IPHostEntry = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())

        For Each ip As IPAddress In host.AddressList
            If isFirst Then
                isFirst = False
            Else
                Array.Resize(ret, ret.Length + 1)
            End If
            ret(ret.GetLength(0) - 1) = ip.ToString()
        Next

        Return ret
    End Function

End Class
