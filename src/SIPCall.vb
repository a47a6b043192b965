Option Compare Text

Imports VAXSIPUSERAGENTCOMLib

''' <summary>
''' The three constants below fix the COM class, interface and event identifiers, so COM clients
''' keep binding to the same ids across builds; changing them breaks existing registrations.
''' </summary>
<ComClass(SIPCall.ClassId, SIPCall.InterfaceId, SIPCall.EventsId)> _
Public Class SIPCall

    Public Const ClassId As String = "8C3472A0-35C2-4ffb-8755-04325E95AF33"
    Public Const InterfaceId As String = "4ADCD915-6F3C-4d6a-A095-5946A7F2639D"
    Public Const EventsId As String = "BA20F1CB-A42B-47e2-8601-950925530B6A"

    Private WithEvents SipOcx As VaxVoIPSIP
    Private pListenPort As Integer
    Private pRTPPort As Integer
    Private pCallerID As String
    Private pUserAgent As String
    Private pLocalAddress As String
    Private pStunServer As String
    Private pRegDomain As String
    Private pRegUser As String
    Private pRegPass As String
    Private pRegExpire As Integer
    Private pRegRealm As String
    Private pRegAuthId As String
    Private pProxyDomain As String
    Private pProxyPass As String
    Private pProxyUser As String
    ''' <summary>
    ''' Shared by all handlers: 0 means no error recorded. OnDisconnectCall and
    ''' OnRequestFailureResponse read it to decide whether to keep an earlier reason.
    ''' </summary>
    Private pOverallStatus As Integer
    Private pLastStatusMsg As String
    ''' <summary>
    ''' pMaxRingCount is the limit set through the RingCount property; pRingCount counts 180
    ''' responses for the current call, and p401Count counts 401 challenges.
    ''' </summary>
    Private pMaxRingCount As Integer
    Private pRingCount As Integer
    Private p401Count As Integer
    ''' <summary>
    ''' In seconds; Connect multiplies it by 1000 for the timer, and 0 disables the timer.
    ''' </summary>
    Private pConnectionTimeout As Integer
    Private pMuteSpeaker As Boolean
    Private pTraceFlag As Boolean
    Private WithEvents ConnectTimer As System.Timers.Timer

    Public Event Trace(ByVal Message As String)
    Public Event ToneReceived(ByVal Tone As Integer)
    Public Event PlayFinished()
    Public Event Connected()
    Public Event Registered()
    Public Event Alert(ByVal Status As Integer, ByVal Message As String)
    Public Event OnError(ByVal Status As Integer, ByVal Message As String)

    ''' <summary>
    ''' Defaults: SIP port 5060, RTP port 8000, registration expiry 1800, a ring limit of 10 and a
    ''' 15 second connect timeout. The SDK object is created and licensed here, so it exists before
    ''' Initialize runs.
    ''' </summary>
    Public Sub New()
        pListenPort = 5060
        pRTPPort = 8000
        pCallerID = "GalveVik"
        pUserAgent = "GalveVik"
        pLocalAddress = ""
        pStunServer = ""
        pRegDomain = ""
        pRegUser = ""
        pRegPass = ""
        pRegExpire = 1800
        pRegRealm = ""
        pRegAuthId = ""
        pProxyDomain = ""
        pProxyPass = ""
        pProxyUser = ""
        pOverallStatus = 0
        pLastStatusMsg = ""
        pMaxRingCount = 10
        pRingCount = 0
        p401Count = 0
        pConnectionTimeout = 15
        ConnectTimer = New System.Timers.Timer

        Me.SipOcx = New VaxVoIPSIPClass
        Me.SipOcx.SetLicenceKey("YOUR-VAXVOIP-LICENCE-KEY")
    End Sub

    Public Function Initialize() As Boolean
        Call Me.MyTrace("SIPCall.Initialize(" + Me.pLocalAddress + ")")
        p401Count = 0
        Try
            ' Writes the default back into the field, so ProxyDomain reads as RegDomain
            ' afterwards.
            If Me.pProxyDomain = "" Then Me.pProxyDomain = Me.pRegDomain
            ' The address found here is kept, so later Initialize calls reuse it instead of asking
            ' the SDK again.
            If Me.pLocalAddress = "" Then Me.pLocalAddress = Me.SipOcx.GetMyIP()
            ' RegUser is passed for two of the user arguments.
            If Me.SipOcx.InitializeEx(0, Me.pLocalAddress, Me.pListenPort, Me.pRegUser, Me.pRegUser, Me.pRegPass, Me.pCallerID, Me.pRegDomain, Me.pProxyDomain, "", 1, 1) <> 0 Then
                Call Me.MyTrace("SIPCall.Initialize-openline")
                If Me.SipOcx.OpenLine(0, 0, Me.pLocalAddress, Me.pRTPPort) <> 0 Then
                    ' With no RegDomain no registration is attempted, Initialize still returns
                    ' True, and Registered is never raised.
                    If Me.pRegDomain <> "" Then
                        Call Me.MyTrace("SIPCall.Initialize-register(localip=" + Me.pLocalAddress + ";Port=" + Me.pListenPort.ToString + ";rtp=" + Me.pRTPPort.ToString + ";domain=" + Me.pRegDomain + ";proxy=" + Me.pProxyDomain + ";user=" + Me.pRegUser + ")")
                        ' A nonzero return only means the request went out; acceptance or refusal
                        ' comes later through OnRegistered or OnRegisterFailed.
                        If Me.SipOcx.RegisterToProxy(Me.pRegExpire) = 0 Then
                            Me.pOverallStatus = Me.SipOcx.GetVaxObjectError
                            Me.pLastStatusMsg = ErrorMessage(Me.pOverallStatus)
                            RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
                            Return False
                        End If
                    End If
                Else
                    Me.pOverallStatus = Me.SipOcx.GetVaxObjectError
                    Me.pLastStatusMsg = ErrorMessage(Me.pOverallStatus)
                    RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
                    Return False
                End If
            Else
                Me.pOverallStatus = Me.SipOcx.GetVaxObjectError
                Me.pLastStatusMsg = ErrorMessage(Me.pOverallStatus)
                RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
                Return False
            End If
            Return True
        Catch ex As Exception
            ' The exception is rethrown as a plain Exception carrying only the original message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Sends the unregistration before shutting the SDK down.
    ''' </summary>
    Public Sub UnInitialize()
        Call Me.MyTrace("SIPCall.UnInitialize")
        Try
            If Not Me.SipOcx Is Nothing Then
                Me.SipOcx.UnRegisterToProxy()
                Me.SipOcx.UnInitialize()
            End If
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Trace is raised only while TraceFlag is set; callers still build the message string either
    ''' way.
    ''' </summary>
    Private Sub MyTrace(ByVal Message As String)
        If Me.pTraceFlag Then
            RaiseEvent Trace(Message)
        End If
    End Sub

    ''' <summary>
    ''' Starts a call attempt and returns at once; the result comes later as Connected or OnError.
    ''' Status, message, ring count and 401 count are reset first so nothing from a previous call
    ''' carries over.
    ''' </summary>
    Public Sub Connect(ByVal CallTarget As String)
        Call Me.MyTrace("SIPCall.Connect(" + CallTarget + ")")
        Me.pOverallStatus = 0
        Me.pLastStatusMsg = ""
        Me.pRingCount = 0
        Me.p401Count = 0
        Try
            If Me.SipOcx.DialCall(0, CallTarget, -1, -1) = 0 Then
                Me.pOverallStatus = Me.SipOcx.GetVaxObjectError
                Me.pLastStatusMsg = ErrorMessage(Me.pOverallStatus)
                RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
                Return
            End If
            ' Example: the default timeout of 15 gives an interval of 15000 ms. With 0 the timer
            ' is not started, and only the ring limit or a SIP failure ends an unanswered call.
            If Me.pConnectionTimeout <> 0 Then
                Me.ConnectTimer.Interval = Me.pConnectionTimeout * 1000
                Me.ConnectTimer.Start()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' The Trace argument is False when called from the timer, which suppresses only the trace
    ''' line.
    ''' </summary>
    Public Sub Disconnect(Optional ByVal Trace As Boolean = True)
        If Trace Then Call Me.MyTrace("SIPCall.Disconnect")
        Try
            ' Sets both mute flags back to 0, the counterpart of the 1 passed in
            ' OnEstablishedConnection.
            Me.SipOcx.MuteMic(0)
            Me.SipOcx.MuteSpk(0)
            ' Stopped before hanging up so the timeout cannot fire during teardown.
            Me.ConnectTimer.Stop()
            If Me.SipOcx.Disconnect(0) = 0 Then
                Me.pOverallStatus = Me.SipOcx.GetVaxObjectError
                Me.pLastStatusMsg = ErrorMessage(Me.pOverallStatus)
                ' A failed disconnect with SDK error code 0 is not reported.
                If pOverallStatus <> 0 Then
                    RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Function PlayFile(ByVal FilePath As String) As Boolean
        Call Me.MyTrace("SIPCall.PlayFile(" + FilePath + ")")
        Try
            If Me.SipOcx.PlayWaveOpen(0, FilePath) = 0 Then
                Me.pOverallStatus = Me.SipOcx.GetVaxObjectError
                Me.pLastStatusMsg = ErrorMessage(Me.pOverallStatus)
                RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
                Return False
            Else
                If Me.SipOcx.PlayWaveStart(0, 0) = 0 Then
                    Me.pOverallStatus = Me.SipOcx.GetVaxObjectError
                    Me.pLastStatusMsg = ErrorMessage(Me.pOverallStatus)
                    RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
                    Return False
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Call Me.MyTrace("SIPCall.PlayFile-complete")
        Return True
    End Function

    ''' <summary>
    ''' Only traced; no event is raised to the caller.
    ''' </summary>
    Private Sub SipOcx_OnFailToUnRegister() Handles SipOcx.OnFailToUnRegister
        Call Me.MyTrace("SIPCall.OnFailToUnRegsiter")
    End Sub

    ''' <summary>
    ''' The call was answered, so the timer is stopped. The microphone is always muted here; the
    ''' speaker only when MuteSpeaker is set.
    ''' </summary>
    Private Sub OnEstablishedConnection(ByVal Line As Integer, ByVal RTPAddr As String, ByVal RTPPort As Integer) Handles SipOcx.OnEstablishedConnection
        Me.ConnectTimer.Stop()
        Call Me.MyTrace("SIPCall.OnEstablishedConnection(rtpaddr=" + RTPAddr + ";rtpport=" + RTPPort.ToString + ")")
        Me.SipOcx.MuteMic(1)
        If Me.pMuteSpeaker Then Me.SipOcx.MuteSpk(1)
        ' Clearing the status means a later disconnect with no other reason is reported as 489 by
        ' OnDisconnectCall.
        Me.pOverallStatus = 0
        Me.pLastStatusMsg = ""
        RaiseEvent Connected()
    End Sub

    Private Sub OnHoldCall(ByVal LineId As Integer) Handles SipOcx.OnHoldCall
        Call Me.MyTrace("SIPCall.OnHoldCall")
    End Sub

    Private Sub OnPhoneNotify(ByVal Msg As String) Handles SipOcx.OnPhoneNotify
    End Sub

    Private Sub OnPlayFinished(ByVal Line As Integer) Handles SipOcx.OnPlayFinished
        Call Me.MyTrace("SIPCall.OnPlayFinished")
        Me.SipOcx.PlayWaveClose(0)
        RaiseEvent PlayFinished()
    End Sub

    Private Sub OnRegistered() Handles SipOcx.OnRegister
        Call Me.MyTrace("SIPCall.OnRegistered")
        ' An accepted registration answered its challenges, so a refresh starts counting anew.
        p401Count = 0
        RaiseEvent Registered()
    End Sub

    ''' <summary>
    ''' The SIP status and reason are passed straight to OnError without being stored in the status
    ''' fields.
    ''' </summary>
    Private Sub OnRegisterFailed(ByVal StatusCode As Integer, ByVal Reason As String) Handles SipOcx.OnFailToRegister
        Call Me.MyTrace("SIPCall.OnRegisterFail(<" + StatusCode.ToString + ">" + Reason + ")")
        RaiseEvent OnError(StatusCode, Reason)
    End Sub

    ''' <summary>
    ''' Also called directly from SipOcx_OnIncomingDiagnostic with 180 "Ringing" once the ring count
    ''' passes 2.
    ''' </summary>
    Private Sub OnRemoteAlerting(ByVal LineNo As Integer, ByVal StatusCode As Integer, ByVal ReasonPhrase As String) Handles SipOcx.OnRemoteAlerting
        Call Me.MyTrace("SIPCall.OnRemoteAlerting(" + StatusCode.ToString + " " + ReasonPhrase + ")")
        RaiseEvent Alert(StatusCode, ReasonPhrase)
    End Sub

    Private Sub OnToneReceived(ByVal Line As Integer, ByVal Digit As String) Handles SipOcx.OnToneReceived
        ' A digit outside the list, including a lower-case letter, gives -1, because
        ' String.IndexOf ignores Option Compare Text.
        Call Me.MyTrace("SIPCall.OnToneReceived(" + Digit + ")")
        ' Digits give 0 to 9; *, # and A to D give 10 to 15, as in RFC 4733's telephone events.
        RaiseEvent ToneReceived("0123456789*#ABCD".IndexOf(Digit))
    End Sub

    ''' <summary>
    ''' Raises OnError for every disconnect. A status already set, such as 480 from the ring limit
    ''' or timer, is kept and reported; with status 0 the disconnect is reported as 489.
    ''' </summary>
    Private Sub SipOcx_OnDisconnectCall(ByVal LineNo As Integer) Handles SipOcx.OnDisconnectCall
        Call Me.MyTrace("SIPCall.OnDisconnectCall")
        Me.SipOcx.MuteMic(0)
        If Me.pOverallStatus = 0 Then
            Me.pOverallStatus = 489
            Me.pLastStatusMsg = "Unexpected disconnection"
        End If
        RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
    End Sub

    Private Sub SipOcx_OnConnecting(ByVal LineNo As Integer) Handles SipOcx.OnConnecting
        Call Me.MyTrace("SIPCall.OnConnecting")
    End Sub

    ''' <summary>
    ''' Reported with a fixed 408 status, since this event carries no SIP status code.
    ''' </summary>
    Private Sub SipOcx_OnFailToConnect(ByVal LineNo As Integer) Handles SipOcx.OnFailToConnect
        Me.ConnectTimer.Stop()
        Call Me.MyTrace("SIPCall.OnFailToConnect")
        Me.pOverallStatus = 408
        Me.pLastStatusMsg = "Call failed to connect"
        RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
    End Sub

    ''' <summary>
    ''' The SIP status and reason replace any earlier status.
    ''' </summary>
    Private Sub SipOcx_OnGeneralFailureResponse(ByVal LineNo As Integer, ByVal StatusCode As Integer, ByVal ReasonPhrase As String) Handles SipOcx.OnGeneralFailureResponse
        Me.ConnectTimer.Stop()
        Call Me.MyTrace("SIPCall.OnGeneralFailureResponse(<" + StatusCode.ToString + ">" + ReasonPhrase + ")")
        Me.pOverallStatus = StatusCode
        Me.pLastStatusMsg = ReasonPhrase
        RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
    End Sub

    Private Sub SipOcx_OnOutgoingDiagnostic(ByVal MsgSIP As String, ByVal ToIP As String, ByVal ToPort As Integer) Handles SipOcx.OnOutgoingDiagnostic
    End Sub

    ''' <summary>
    ''' Runs for each incoming SIP message and looks only at 401 and 180 responses; all other
    ''' messages pass through without effect.
    ''' </summary>
    Private Sub SipOcx_OnIncomingDiagnostic(ByVal MsgSIP As String, ByVal FromIP As String, ByVal FromPort As Integer) Handles SipOcx.OnIncomingDiagnostic
        ' The status line of the raw SIP text is read for the status code. String.StartsWith is
        ' not affected by Option Compare Text.
        If MsgSIP.StartsWith("SIP/2.0 401 ") Then
            Me.p401Count += 1
            ' Two 401 challenges are tolerated. On the third, authentication fails and the SDK is
            ' shut down. Initialize, Connect and each accepted registration reset this counter.
            If Me.p401Count > 2 Then
                ' The failed call attempt must not also report a timeout later.
                Me.ConnectTimer.Stop()
                Me.pOverallStatus = 401
                Me.pLastStatusMsg = "Authentication failed"
                RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
                ' This shuts down the SDK directly, unlike this class's UnInitialize, so no
                ' unregistration is sent first.
                Me.SipOcx.UnInitialize()
                Return
            End If
        End If
        ' Each 180 response counts as one ring for the current call.
        If MsgSIP.StartsWith("SIP/2.0 180 ") Then
            Me.pRingCount += 1
            ' The first two rings raise no Alert. Example with the default limit of 10: rings 3 to
            ' 11 raise Alert, and the 12th hangs up, since 12 >= 10 + 2.
            If Me.pRingCount > 2 Then
                Me.OnRemoteAlerting(0, 180, "Ringing")
            End If
            If Me.pRingCount >= Me.pMaxRingCount + 2 Then
                ' Status is set before Disconnect so that OnDisconnectCall keeps 480 instead of
                ' reporting 489.
                Me.pOverallStatus = 480
                Me.pLastStatusMsg = "Call not answered (rings)"
                Me.Disconnect()
                Return
            End If
            Return
        End If
    End Sub

    ''' <summary>
    ''' A 487 response leaves the earlier status and message in place, so a reason already recorded,
    ''' such as 480, is what OnError reports again.
    ''' </summary>
    Private Sub SipOcx_OnRequestFailureResponse(ByVal LineNo As Integer, ByVal StatusCode As Integer, ByVal ReasonPhrase As String) Handles SipOcx.OnRequestFailureResponse
        Me.ConnectTimer.Stop()
        Call Me.MyTrace("SIPCall.OnRequestFailureResponse(<" + StatusCode.ToString + ">" + ReasonPhrase + ")")
        If StatusCode <> 487 Then
            Me.pOverallStatus = StatusCode
            Me.pLastStatusMsg = ReasonPhrase
        End If
        RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
    End Sub

    ''' <summary>
    ''' The SIP status and reason replace any earlier status, as in the general failure handler.
    ''' </summary>
    Private Sub SipOcx_OnServerFailureResponse(ByVal LineNo As Integer, ByVal StatusCode As Integer, ByVal ReasonPhrase As String) Handles SipOcx.OnServerFailureResponse
        Me.ConnectTimer.Stop()
        Call Me.MyTrace("SIPCall.OnServerFailureResponse(<" + StatusCode.ToString + ">" + ReasonPhrase + ")")
        Me.pOverallStatus = StatusCode
        Me.pLastStatusMsg = ReasonPhrase
        RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
    End Sub

    ''' <summary>
    ''' Reported with a fixed status of 5 and no SIP code.
    ''' </summary>
    Private Sub SipOcx_OnSessionLostEvent(ByVal LineNo As Integer) Handles SipOcx.OnSessionLostEvent
        Call Me.MyTrace("SIPCall.OnSessionLostEvent")
        Me.pOverallStatus = 5
        Me.pLastStatusMsg = "Session Lost"
        RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
    End Sub

    Private Sub SipOcx_OnTryingToRegister() Handles SipOcx.OnTryingToRegister
        Call Me.MyTrace("SIPCall.OnTryingToRegister")
    End Sub

    Private Sub OnUnRegistered() Handles SipOcx.OnUnRegister
        Call Me.MyTrace("SIPCall.OnUnRgistered")
    End Sub

    ''' <summary>
    ''' This and the following settings are read when Initialize runs; changing them afterwards
    ''' takes effect only when Initialize is called again.
    ''' </summary>
    Public Property SIPPort() As Integer
        Get
            Return Me.pListenPort
        End Get
        Set(ByVal Value As Integer)
            Me.pListenPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Left empty, it is filled in by Initialize with the address the SDK reports.
    ''' </summary>
    Public Property LocalAddress() As String
        Get
            Return Me.pLocalAddress
        End Get
        Set(ByVal Value As String)
            Me.pLocalAddress = Value
        End Set
    End Property

    ''' <summary>
    ''' The local RTP port OpenLine binds for the call's audio.
    ''' </summary>
    Public Property RTPPort() As Integer
        Get
            Return Me.pRTPPort
        End Get
        Set(ByVal Value As Integer)
            Me.pRTPPort = Value
        End Set
    End Property

    Public Property CallerID() As String
        Get
            Return Me.pCallerID
        End Get
        Set(ByVal Value As String)
            Me.pCallerID = Value
        End Set
    End Property

    Public Property UserAgent() As String
        Get
            Return Me.pUserAgent
        End Get
        Set(ByVal Value As String)
            Me.pUserAgent = Value
        End Set
    End Property

    Public Property StunServer() As String
        Get
            Return Me.pStunServer
        End Get
        Set(ByVal Value As String)
            Me.pStunServer = Value
        End Set
    End Property

    Public Property RegDomain() As String
        Get
            Return Me.pRegDomain
        End Get
        Set(ByVal Value As String)
            Me.pRegDomain = Value
        End Set
    End Property

    Public Property RegUser() As String
        Get
            Return Me.pRegUser
        End Get
        Set(ByVal Value As String)
            Me.pRegUser = Value
        End Set
    End Property

    Public Property RegPass() As String
        Get
            Return Me.pRegPass
        End Get
        Set(ByVal Value As String)
            Me.pRegPass = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed unchanged to RegisterToProxy.
    ''' </summary>
    Public Property RegExpire() As Integer
        Get
            Return Me.pRegExpire
        End Get
        Set(ByVal Value As Integer)
            Me.pRegExpire = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets and sets pMaxRingCount, the ring limit, not the rings counted so far. A value of N
    ''' hangs up on the (N + 2)th 180 response.
    ''' </summary>
    Public Property RingCount() As Integer
        Get
            Return Me.pMaxRingCount
        End Get
        Set(ByVal Value As Integer)
            Me.pMaxRingCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Seconds; read by Connect, so a change applies from the next call. 0 turns the timer off.
    ''' </summary>
    Public Property ConnectionTimeout() As Integer
        Get
            Return Me.pConnectionTimeout
        End Get
        Set(ByVal Value As Integer)
            Me.pConnectionTimeout = Value
        End Set
    End Property

    Public Property RegRealm() As String
        Get
            Return Me.pRegRealm
        End Get
        Set(ByVal Value As String)
            Me.pRegRealm = Value
        End Set
    End Property

    Public Property RegAuthId() As String
        Get
            Return Me.pRegAuthId
        End Get
        Set(ByVal Value As String)
            Me.pRegAuthId = Value
        End Set
    End Property

    Public Property ProxyDomain() As String
        Get
            Return Me.pProxyDomain
        End Get
        Set(ByVal Value As String)
            Me.pProxyDomain = Value
        End Set
    End Property

    Public Property ProxyPass() As String
        Get
            Return Me.pProxyPass
        End Get
        Set(ByVal Value As String)
            Me.pProxyPass = Value
        End Set
    End Property

    Public Property ProxyUser() As String
        Get
            Return Me.pProxyUser
        End Get
        Set(ByVal Value As String)
            Me.pProxyUser = Value
        End Set
    End Property

    ''' <summary>
    ''' Controls only whether the Trace event is raised.
    ''' </summary>
    Public Property TraceFlag() As Boolean
        Get
            Return Me.pTraceFlag
        End Get
        Set(ByVal Value As Boolean)
            Me.pTraceFlag = Value
        End Set
    End Property

    ''' <summary>
    ''' Read when the call is established, so it must be set before the remote side answers.
    ''' </summary>
    Public Property MuteSpeaker() As Boolean
        Get
            Return Me.pMuteSpeaker
        End Get
        Set(ByVal Value As Boolean)
            Me.pMuteSpeaker = Value
        End Set
    End Property

    ''' <summary>
    ''' Zero when no error is recorded. Otherwise this holds a SIP status, an SDK error code, or a
    ''' value set here (5, 401, 408, 480, 489).
    ''' </summary>
    Public ReadOnly Property OverallStatus() As Integer
        Get
            Return Me.pOverallStatus
        End Get
    End Property

    ''' <summary>
    ''' Maps SDK error codes 10 to 39 to text for OnError; any other code, including a SIP status,
    ''' gets an empty message.
    ''' </summary>
    Private Function ErrorMessage(ByVal ErrorNumber As Integer) As String
        Select Case ErrorNumber
            Case 10
                Return "You are not Online, please click the 'Online' button first."
            Case 11
                Return "Cann't open local communication port. Another softphone (x-Ten, x-lite or skype etc) is already running. Please close it first."
            Case 12
                Return "License Key is not valid."
            Case 13
                Return "Fail to initialize VaxVoIP task window."
            Case 14
                Return "Cann't access Input/Mic device or device is already in use."
            Case 15
                Return "Cann't access Output/Speaker device or device is already in use."
            Case 16
                Return "Input/Mic device is not open."
            Case 17
                Return "Output/Speaker device is not open."
            Case 18
                Return "Your sound device does not support mic volume."
            Case 19
                Return "Your sound device does not support speaker volume."
            Case 20
                Return "Recording media initialization fail."
            Case 21
                Return "Cann't open the wave file."
            Case 22
                Return "Provided SIP URI is not valid."
            Case 23
                Return "Codec is not supported."
            Case 24
                Return "Error to create SDP (Session Description Protocol) request."
            Case 25
                Return "Error to create CONNECTION request. Please check the provided SIP URI is valid."
            Case 26
                Return "Error to create REGISTER request. Please check the provided SIP URI is valid."
            Case 27
                Return "Error to create UN-REGISTER request. Please check the provided SIP URI is valid."
            Case 28
                Return "Error to create DISCONNECT request."
            Case 29
                Return "Line No is not valid."
            Case 30
                Return "Line is already busy."
            Case 31
                Return "Line is not open."
            Case 32
                Return "Invalid Call-Id."
            Case 33
                Return "Provided value is not valid."
            Case 34
                Return "Selected line is not in voice session."
            Case 35
                Return "Fail to read wave file."
            Case 36
                Return "Fail to write wave file."
            Case 37
                Return "Unsupported wave file format."
            Case 38
                Return "Error to create CANCEL request."
            Case 39
                Return "License limit exceeded."
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread, so this OnError can arrive on a different thread from the
    ''' caller's. The timer is stopped first so it does not fire again, then the call is hung up
    ''' without a trace line.
    ''' </summary>
    Private Sub ConnectTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles ConnectTimer.Elapsed
        Me.ConnectTimer.Stop()
        Me.pOverallStatus = 480
        Me.pLastStatusMsg = "Call not answered (timeout)"
        RaiseEvent OnError(Me.pOverallStatus, Me.pLastStatusMsg)
        Me.Disconnect(False)
    End Sub

    ''' <summary>
    ''' Counts every interface, including those without a unicast address, for which
    ''' GetNetworkInterface returns Nothing.
    ''' </summary>
    Public Function GetNumberOfNetworkInterfaces() As Integer
        Return System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces.Length()
    End Function

    ''' <summary>
    ''' Index is zero-based, in the order returned by GetAllNetworkInterfaces. An out-of-range index,
    ''' or an interface with no unicast address, returns Nothing.
    ''' </summary>
    Public Function GetNetworkInterface(ByVal Index As Integer) As NetworkInterface
        ' The interface list is read again on each call, so an index from
        ' GetNumberOfNetworkInterfaces holds only while the adapters stay the same.
        Dim NetItem As System.Net.NetworkInformation.NetworkInterface
        Try
            NetItem = Global.System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces.GetValue(Index)
        Catch ex As Exception
            Return Nothing
        End Try
        If NetItem.GetIPProperties.UnicastAddresses.Count = 0 Then Return Nothing
        ' Only the first unicast address is returned, whichever address family it has.
        Return New SIPCall.NetworkInterface(NetItem.Name, NetItem.GetIPProperties.UnicastAddresses(0).Address.ToString)
    End Function

    ''' <summary>
    ''' A COM-visible name and address pair built by GetNetworkInterface; ToString formats it as
    ''' Name(Address).
    ''' </summary>
    <ComClass()> _
    Public Class NetworkInterface
        Private pName As String
        Private pAddress As String
        Public Property Name() As String
            Get
                Return Me.pName
            End Get
            Set(ByVal value As String)
                Me.pName = value
            End Set
        End Property
        Public Property Address() As String
            Get
                Return Me.pAddress
            End Get
            Set(ByVal value As String)
                Me.pAddress = value
            End Set
        End Property
        Public Sub New(ByVal Name As String, ByVal Address As String)
            Me.pName = Name
            Me.pAddress = Address
        End Sub
        Public Overrides Function ToString() As String
            Return Me.pName + "(" + Me.pAddress + ")"
        End Function
    End Class
End Class
