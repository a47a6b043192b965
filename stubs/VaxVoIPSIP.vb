' Stand-in for the VaxVoIP SIP SDK's COM interop library (VAXSIPUSERAGENTCOMLib), a licensed
' Windows component that cannot be had here. It holds only what SIPCall calls. Its licence check
' always refuses, so no SIP session ever starts and no event is ever raised.
Imports System.Net
Imports System.Net.Sockets

Namespace VAXSIPUSERAGENTCOMLib

    Public Class VaxVoIPSIP

        ' Error codes as SIPCall's ErrorMessage table reads them.
        Private Const ERROR_NOT_ONLINE As Integer = 10
        Private Const ERROR_LICENCE_KEY As Integer = 12

        Private m_licenceKey As String = ""
        Private m_error As Integer

        Public Event OnFailToUnRegister()
        Public Event OnEstablishedConnection(ByVal Line As Integer, ByVal RTPAddr As String, ByVal RTPPort As Integer)
        Public Event OnHoldCall(ByVal LineId As Integer)
        Public Event OnPhoneNotify(ByVal Msg As String)
        Public Event OnPlayFinished(ByVal Line As Integer)
        Public Event OnRegister()
        Public Event OnFailToRegister(ByVal StatusCode As Integer, ByVal Reason As String)
        Public Event OnRemoteAlerting(ByVal LineNo As Integer, ByVal StatusCode As Integer, ByVal ReasonPhrase As String)
        Public Event OnToneReceived(ByVal Line As Integer, ByVal Digit As String)
        Public Event OnDisconnectCall(ByVal LineNo As Integer)
        Public Event OnConnecting(ByVal LineNo As Integer)
        Public Event OnFailToConnect(ByVal LineNo As Integer)
        Public Event OnGeneralFailureResponse(ByVal LineNo As Integer, ByVal StatusCode As Integer, ByVal ReasonPhrase As String)
        Public Event OnOutgoingDiagnostic(ByVal MsgSIP As String, ByVal ToIP As String, ByVal ToPort As Integer)
        Public Event OnIncomingDiagnostic(ByVal MsgSIP As String, ByVal FromIP As String, ByVal FromPort As Integer)
        Public Event OnRequestFailureResponse(ByVal LineNo As Integer, ByVal StatusCode As Integer, ByVal ReasonPhrase As String)
        Public Event OnServerFailureResponse(ByVal LineNo As Integer, ByVal StatusCode As Integer, ByVal ReasonPhrase As String)
        Public Event OnSessionLostEvent(ByVal LineNo As Integer)
        Public Event OnTryingToRegister()
        Public Event OnUnRegister()

        Public Sub SetLicenceKey(ByVal LicenceKey As String)
            m_licenceKey = LicenceKey
        End Sub

        ''' <summary>
        ''' This machine's first IPv4 address, else its first address of any family.
        ''' </summary>
        Public Function GetMyIP() As String
            Dim addresses() As IPAddress = Dns.GetHostAddresses(Dns.GetHostName())
            For Each address As IPAddress In addresses
                If address.AddressFamily = AddressFamily.InterNetwork Then Return address.ToString()
            Next
            Return addresses(0).ToString()
        End Function

        ''' <summary>
        ''' The licence check. No key is valid in this stand-in, so it always fails with the
        ''' licence-key error.
        ''' </summary>
        Public Function InitializeEx(ByVal BindToListenIP As Integer, ByVal ListenIP As String, ByVal ListenPort As Integer, ByVal LoginId As String, ByVal DisplayName As String, ByVal LoginPwd As String, ByVal CallerID As String, ByVal DomainRealm As String, ByVal SIPProxy As String, ByVal SIPOutboundProxy As String, ByVal UseSoundDevice As Integer, ByVal TotalLine As Integer) As Integer
            ' Every argument, like the key stored by SetLicenceKey, is ignored: the call always
            ' gives 0 with the licence-key error. In the real SDK the outcome of the licence check
            ' depends on the key that was set.
            m_error = ERROR_LICENCE_KEY
            Return 0
        End Function

        Public Function GetVaxObjectError() As Integer
            Return m_error
        End Function

        ' Every call below needs an initialized SDK, which this stand-in never has.
        Private Function NotOnline() As Integer
            m_error = ERROR_NOT_ONLINE
            Return 0
        End Function

        Public Function OpenLine(ByVal LineNo As Integer, ByVal BindToRTPIP As Integer, ByVal RTPIP As String, ByVal RTPPort As Integer) As Integer
            Return NotOnline()
        End Function

        Public Function RegisterToProxy(ByVal Expire As Integer) As Integer
            Return NotOnline()
        End Function

        Public Function UnRegisterToProxy() As Integer
            Return NotOnline()
        End Function

        Public Function UnInitialize() As Integer
            Return NotOnline()
        End Function

        Public Function DialCall(ByVal LineNo As Integer, ByVal CallTarget As String, ByVal InputDeviceId As Integer, ByVal OutputDeviceId As Integer) As Integer
            Return NotOnline()
        End Function

        Public Function Disconnect(ByVal LineNo As Integer) As Integer
            Return NotOnline()
        End Function

        Public Function MuteMic(ByVal Mute As Integer) As Integer
            Return NotOnline()
        End Function

        Public Function MuteSpk(ByVal Mute As Integer) As Integer
            Return NotOnline()
        End Function

        Public Function PlayWaveOpen(ByVal LineNo As Integer, ByVal FileName As String) As Integer
            Return NotOnline()
        End Function

        Public Function PlayWaveStart(ByVal LineNo As Integer, ByVal Listen As Integer) As Integer
            Return NotOnline()
        End Function

        Public Function PlayWaveClose(ByVal LineNo As Integer) As Integer
            Return NotOnline()
        End Function

    End Class

    Public Class VaxVoIPSIPClass
        Inherits VaxVoIPSIP
    End Class

End Namespace
