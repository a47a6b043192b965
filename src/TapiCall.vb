Option Compare Text
Option Explicit On

Imports TAPIEXLib
Imports System.Runtime.InteropServices
Imports System.Timers

''' <summary>
''' COM clients bind to these GUIDs, so changing any of them breaks existing registrations.
''' </summary>
<ComClass(TapiCall.ClassId, TapiCall.InterfaceId, TapiCall.EventsId)>
Public Class TapiCall

    ' public enumerations go here
    ' declare globals here
    Public Const ClassId As String = "5d565b29-032e-4a49-9fe8-823e0e2d673e"
    Public Const InterfaceId As String = "bf2df445-c933-4178-981b-296fe27a010d"
    Public Const EventsId As String = "8c696095-856b-4714-890a-7c812ef5241b"


    ' constants, enums and structures.
    Private Structure TONE_ATTR
        Dim FirstFreq As Integer
        Dim SecondFreq As Integer
        Dim FirstDuration As Single
        Dim SecondDuration As Single
        Dim Silence As Integer
    End Structure

    ''' <summary>
    ''' These values are passed to the host as ToneID in OnTone.
    ''' </summary>
    Public Enum ToneType
        BUSY = 1
        RINGBACK = 2
        ANSWERED = 3
        ANSWERED_TIMER
    End Enum

    ' variables and constants. SOME VARIABLES ARE DECLARED WITH WITHEVENTS
    Private AppPath As String = ".\"
    Private _DeviceId As Integer
    Private _DeviceName As String
    Private _MaxRings As Integer = 15
    Private _NoiseThreshold As Integer = -36
    Private _SilenceThreshold As Integer = -50
    Private _AnswerTimeout As Integer = 7000
    Private _TraceFlag As Boolean
    ''' <summary>
    ''' This index selects the entry from both tone tables at the start of each recording.
    ''' </summary>
    Private _CountryIndex As Integer = 14
    Private _ATCommandMode As Boolean  ' Due to CDX not correctly presenting correct line capability for at-command mode...this flag will not set unless we have ensured the driver caps support it
    Private _HardwareToneDetection As Boolean
    ''' <summary>
    ''' This is the fractional tolerance for tone matching. It is tripled for durations and also
    ''' used to shorten the stored silence lengths.
    ''' </summary>
    Private _Accuracy As Single = 0.1
    Private _TraceFrequencyDB As Boolean
    Private _VoiceDetection As Boolean
    Private CountryMax As Integer
    Private PlayStatus As Boolean
    Private SilenceTime As Integer
    Private TraceFrequencyData As Boolean
    Private _FFTWindow As FFT_WINDOW_TYPE = CType(5, FFT_WINDOW_TYPE)
    Private BusyTones(16) As TONE_ATTR
    Private RingBackTones(16) As TONE_ATTR
    Private BusyTone As TONE_ATTR
    Private RingbackTone As TONE_ATTR
    Private Answered As Boolean
    Private DropInProgress As Boolean
    Private RingBackCount As Integer

    ''' <summary>
    ''' This timer is set to AnswerTimeout in milliseconds when recording starts.
    ''' </summary>
    Private WithEvents AnswerTimer As New Timer        ' The sole purpose for this timer is that on outbound calls that abandon
    ' , some switches continue to send tones (busy,ringbach) after caller hangs up.
    ' This timer helps to set a reasonable duration to look for such tones.
    ' after this timer elapses, it will be assumed the call is answered. If switch 
    ' only sent an answer tone to answered call e.g., spoofing the answer tone, then
    ' callleg will be considered active, then dropped if caller does not speak in some period

    Private WithEvents OnRecordCompleteTimer As New Timer()
    Private WithEvents OnPlayBackCompleteTimer As New Timer()

    Private WithEvents TapiEx As TAPIExCtl
    Private CurrentCall As ITAPICall
    Private CurrentLine As ITAPILine

    ' public events go here
    Public Event OnTrace(ByVal Message As String)
    Public Event OnConnected()
    Public Event OnDisconnected()
    Public Event OnPlayFinished()
    Public Event OnDTMFReceived(ByVal Tone As Integer)
    Public Event OnError(ByVal Code As Integer, ByVal Message As String) ' this gets any tapiex errors
    Public Event OnBusy()
    Public Event OnTone(ByVal ToneID As Integer)
    Public Event OnNoAnswer()
    ' functions and subroutines here...

    Private Sub MyTrace(ByVal Message As String)
        ' Nothing is raised unless tracing is on. Every message is prefixed with the class name.
        If _TraceFlag Then
            RaiseEvent OnTrace("TapiCall." + Message)
        End If
    End Sub

    '*******************************************************************************************************************************
    '* Function:     Initialize()
    '* Parameters:   None
    '* Returns:      Tapi Device properties
    '* Description:  Instantiates TapiEx,TapiCall objects : and setup tone timers
    '*******************************************************************************************************************************
    Public Sub Initialize()
        MyTrace("Initialize(" + AssemblyVersion() + ")")
        Try
            TapiEx = New TAPIExCtlClass()
            ' Trace logging of the control is decided here. Turning TraceFlag on after Initialize
            ' does not enable the TapiEx log file.
            If _TraceFlag Then
                TapiEx.DebugLevel = CType(1, log_level_t)
                TapiEx.LogFile = AppPath + "TAPIEx_log.txt"
                MyTrace("logfile=(" + TapiEx.LogFileMaxSize.ToString + ") " + TapiEx.LogFile)
            End If
            TapiEx.AboutSerialNumber = "YOUR-TAPIEX-SERIAL-NUMBER"

            ' set callbacktimers timers
            OnPlayBackCompleteTimer.Interval = 100
            OnRecordCompleteTimer.Interval = 100

            ' The tone tables are filled before the control initializes, and they use the accuracy
            ' current at this moment.
            FillBusyData()
            FillRingbackData()

            TapiEx.initialize()
            If TraceFlag Then
                Dim id As String = ""
                Dim myTapiLine As ITAPILine
                For Each myTapiLine In TapiEx.Lines()
                    ' Only lines that can place calls are listed in the trace.
                    If (myTapiLine.Caps.Line_Features And TAPIEXLib.LINEFEATURE.LINEFEATURE_MAKECALL) > 0 Then
                        If (myTapiLine.CommDevice Is Nothing) Then
                            id = ""
                        Else
                            id = myTapiLine.CommDevice
                        End If
                        MyTrace(myTapiLine.DeviceName & " (id=" & myTapiLine.DeviceID.ToString() & ";port=" & id & ")")
                        MyTrace("  call=" & myTapiLine.Caps.Call_Features_Str)
                        MyTrace("  line=" & myTapiLine.Caps.Line_Features_Str)
                        MyTrace("  media=" & myTapiLine.Caps.Media_Modes_Str)
                        MyTrace("  supports=" & myTapiLine.Caps.Supports)
                    End If
                Next
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '*******************************************************************************************************************************
    '* Function:     NumberOfTapiDevices()
    '* Parameters:   None
    '* Returns:      Number of tapi devices found
    '* Description:  returns the count of tapidevices found
    '*******************************************************************************************************************************
    Public Function NumberOfTapiDevices() As Integer
        Try
            MyTrace("NumberOfTapiDevices=" & TapiEx.Lines.Count.ToString())
            Return TapiEx.Lines.Count
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '*******************************************************************************************************************************
    '* Function:     GetTapiDevice()
    '* Parameters:   Index (1 based)
    '* Returns:      Tapi Device properties
    '* Description:  Returns a TapiDevice object representing a valid tapidevice
    '*******************************************************************************************************************************
    Public Function GetTapiDevice(ByVal Index As Integer) As TapiDevice
        Dim MyDevice As TapiDevice
        MyDevice = New TapiDevice
        MyTrace("GetTapiDevice=" & Index.ToString())
        Try
            ' The index is passed straight to the control's Lines collection.
            With TapiEx.Lines(Index)
                MyDevice.Name = .DeviceName
                MyDevice.ID = .DeviceID
                MyDevice.Supports = .Caps.Supports
            End With
            Return MyDevice
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '*******************************************************************************************************************************
    '* Function:     DropCall()
    '* Parameters:   None
    '* Returns:      Nothing
    '* Description:  Disconnects the current call object and clears it
    '*******************************************************************************************************************************
    Public Sub DropCall()
        MyTrace("DropCall")
        ' The timer is stopped first so that it cannot fire mid-drop and mark the call answered.
        AnswerTimer.Enabled = False
        ' This flag must be set before StopRecord and Drop. The record-complete and disconnect
        ' handlers read it to tell a local hang-up from a remote one. Without it, they would raise
        ' OnNoAnswer or "Unexpected disconnect" for a drop this class started.
        DropInProgress = True
        Try
            If Not (CurrentCall Is Nothing) Then
                CurrentCall.StopRecord()
                CurrentCall.StopPlayBack()
                CurrentCall.Drop()
                CurrentCall = Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '*******************************************************************************************************************************
    '* Function:     StartCall2()
    '* Parameters:   DeviceName (string): name of the tapi device
    '*               PhoneNumber (string): number to dial
    '* Returns:      Nothing
    '* Description:  Makes a call using the Tapi device with the given name
    '*******************************************************************************************************************************
    Public Sub StartCall2(ByVal DeviceName As String, ByVal PhoneNumber As String)
        MyTrace("StartCall2(" + DeviceName + "," + PhoneNumber + ")")
        Dim i As Integer
        For i = 1 To NumberOfTapiDevices()
            Dim TapiDev As TapiDevice
            TapiDev = GetTapiDevice(i)
            ' if the device name matches, start the call on it
            If TapiDev.Name.Equals(DeviceName, StringComparison.InvariantCultureIgnoreCase) Then
                StartCall(TapiDev.ID, PhoneNumber)
                Exit Sub
            End If
        Next
        Throw New Exception("Tapi Device name invalid")
    End Sub

    Public Sub StartCall(ByVal DeviceId As Integer, ByVal PhoneNumber As String)
        MyTrace("StartCall(" + DeviceId.ToString() + "," + PhoneNumber + ")")
        ' The per-call state is reset before dialing, so events from the new call are not judged
        ' against the flags of the previous one.
        Answered = False
        DropInProgress = False
        RingBackCount = 0
        PlayStatus = False
        Try
            CurrentLine = TapiEx.GetLineFromDeviceID(DeviceId)
            ' set at-command if flag set
            CurrentLine.ATCommandMode = _ATCommandMode
            ' A line left open by an earlier call is closed so that Open starts from a clean
            ' state.
            If CurrentLine.Opened Then
                CurrentLine.Close()
            End If

            If CurrentLine.Open() Then
                CurrentCall = CurrentLine.MakeCall(PhoneNumber)
            Else
                ' A failed Open is reported as an event, not an exception. The device id and name
                ' below are still recorded.
                RaiseEvent OnError(TapiEx.ErrCode, TapiEx.ErrString)
            End If
            _DeviceId = DeviceId
            _DeviceName = CurrentLine.Name
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    '*******************************************************************************************************************************
    '* Function:     StartRecording()
    '* Parameters:   None
    '* Returns:      Nothing
    '* Description:  Records the stream to test for tones
    '*******************************************************************************************************************************
    Private Sub StartRecording()
        Dim Filename As String
        MyTrace("StartRecording")
        Try
            ' Load countrydata into Usertones()
            BusyTone = BusyTones(CountryIndex)
            RingbackTone = RingBackTones(CountryIndex)

            ' The whole ring cycle is allowed as record time: max rings times the answer timeout
            ' in seconds, plus 2. With the defaults this is 15 * 7 + 2 = 107. When recording ends
            ' without an answer, OnRecordComplete reports no answer.
            TapiEx.RecordTimeOut = _MaxRings * (_AnswerTimeout / 1000) + 2
            MyTrace("   recordtimeout=" & TapiEx.RecordTimeOut.ToString() + ";maxrings=" & _MaxRings.ToString() + ";ansto=" & (_AnswerTimeout / 1000).ToString())
            MyTrace("    busy tone f1=" & BusyTone.FirstFreq.ToString() & ";f2=" & BusyTone.SecondFreq.ToString() & ";d1=" & BusyTone.FirstDuration.ToString() + ";d2=" & BusyTone.SecondDuration.ToString())
            MyTrace("ringback tone f1=" & RingbackTone.FirstFreq.ToString() & ";f2=" & RingbackTone.SecondFreq.ToString() & ";d1=" & RingbackTone.FirstDuration.ToString() + ";d2=" & RingbackTone.SecondDuration.ToString())

            AnswerTimer.Interval = _AnswerTimeout
            MyTrace("   answertimeout=" & _AnswerTimeout.ToString)
            MyTrace("  noisethreshold=" & _NoiseThreshold.ToString())
            MyTrace("silencethreshold=" & _SilenceThreshold.ToString())
            MyTrace("        accuracy=" & _Accuracy.ToString())
            MyTrace("  voicedetection=" & _VoiceDetection.ToString())


            CurrentCall.WaveAnalysis.SilenceThreshold = _SilenceThreshold
            CurrentCall.WaveAnalysis.AmplitudeThreshold = _NoiseThreshold
            CurrentCall.WaveAnalysis.ReportFrequencyData = True

            CurrentCall.WaveAnalysis.FFT_Window = _FFTWindow

            SilenceTime = 0

            If _TraceFlag Then
                ' While tracing, each call gets a timestamped file so recordings are kept.
                ' Otherwise every call overwrites the same Message.wav.
                Filename = "Message." + Now.ToString("MMddyyHHmmss") + ".wav"
            Else
                Filename = "Message.wav"
            End If
            If CurrentCall.Record(AppPath + Filename & "|MONITOR:SIGNAL") Then
                MyTrace("Recording tones")
            Else
                MyTrace("Tone recording failed to start")
                ' If tone monitoring cannot start, there is no way to detect busy, ringback or
                ' answer, so the call is dropped.
                DropCall() ' if this fails to start then unclear in recording tones, failed to, so kill the cal
            End If
        Catch ex As Exception
            MyTrace(ex.ToString())
            RaiseEvent OnError(-1, "Exception in TapiCall.StartRecording...call failed.")
        End Try
    End Sub

    '*******************************************************************************************************************************
    '* Function:     PlayFile()
    '* Parameters:   Filepath
    '* Returns:      Event
    '* Description:  Plays a file through the stream
    '*******************************************************************************************************************************
    Public Function PlayFile(ByVal FilePath) As Boolean
        MyTrace("PlayFile(" + FilePath + ")-1")
        Try
            ' A failed start is retried once. The result is kept in PlayStatus so that the
            ' completion handler knows a playback was pending.
            PlayStatus = CurrentCall.PlaybackFile(FilePath)
            If Not PlayStatus Then
                MyTrace("PlayFile(" + FilePath + ")-2")
                PlayStatus = CurrentCall.PlaybackFile(FilePath)
            End If
            Return PlayStatus
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    '*******************************************************************************************************************************
    '* Function:     SendDTMF()
    '* Parameters:   String
    '* Returns:      Boolean
    '* Description:  sends dtmf tones
    '*******************************************************************************************************************************
    Public Function SendDTMF(ByVal Key As String) As Boolean
        MyTrace("SendDTMF(" + Key + ")")

        ' With no current call nothing is sent, and the function returns False by default.
        If Not CurrentCall Is Nothing Then
            Return CurrentCall.GenerateDTMF(Key, CType(2, TAPIEXLib.TAPI_DIGITMODE))
        End If
    End Function

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnBusy()
    '* Parameters:   ITAPICall
    '*               LINEBUSYMODE
    '* Returns:      Boolean
    '* Description:  detects busy tone after dialing leg and hangs up
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnBusy(ByVal m_Call As ITAPICall, ByVal BusyMode As LINEBUSYMODE) Handles TapiEx.OnBusy
        MyTrace("Busy tone detected [Hardware-" + [Enum].GetName(GetType(LINEBUSYMODE), BusyMode) + "]")
        ' The call is dropped before OnBusy is raised, so a handler that starts a new call finds
        ' this one already gone.
        DropCall() ' if the busy tone is created by the remote end of the call, drop it
        RaiseEvent OnBusy()
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnConnected
    '*               start mediastream device accord. to automation mode
    '* Parameters:   ITAPICall
    '*               LINECONNECTEDMODE
    '* Returns:      Nothing 
    '* Description:  starts tone monitor/fax tx/fax rx accord. to setting
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnConnected(ByVal m_Call As ITAPICall, ByVal ConnectedMode As LINECONNECTEDMODE) Handles TapiEx.OnConnected
        MyTrace("TapiEx_OnConnected (mode=<" & ConnectedMode.ToString + ">" + [Enum].GetName(GetType(LINECONNECTEDMODE), ConnectedMode) + ";com=" + CurrentCall.CommDevice)
        StartRecording()
    End Sub

    Private Sub TapiEx_OnDebug(ByVal msg As String) Handles TapiEx.OnDebug
        MyTrace("TapiEx_OnDebug: " + msg)
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnDialTone()
    '* Parameters:   ITAPICall
    '*               LINEDIALTONEMODE
    '* Returns:      Boolean
    '* Description:  Dial tone is only trapped and
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnDialTone(ByVal m_Call As ITAPICall, ByVal DialtoneMode As LINEDIALTONEMODE) Handles TapiEx.OnDialTone
        MyTrace("Dial tone detected [Hardware]")
        ' Do nothing, DialToneMode is undefined!
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnDisConnected
    '* Parameters:   ITAPICall
    '*               LINEDISCONNECTMODE
    '* Returns:      Boolean
    '* Description:  .
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnDisConnected(ByVal m_Call As ITAPICall, ByVal DisconnectedMode As LINEDISCONNECTMODE) Handles TapiEx.OnDisConnected
        MyTrace("TapiEx_OnDisconnected=" + DisconnectedMode.ToString())

        ' translate errors
        If DisconnectedMode = LINEDISCONNECTMODE.LINEDISCONNECTMODE_NORMAL Then
            ' On a normal disconnect, three cases are told apart. Answered and locally dropped is
            ' an ordinary hang-up. Answered but not dropped by this class means the far end hung
            ' up. Never answered means nobody picked up.
            If Answered Then
                If DropInProgress Then
                    Answered = False
                    DropInProgress = False
                    RaiseEvent OnDisconnected()
                Else
                    RaiseEvent OnError(DisconnectedMode, "Unexpected disconnect")
                    DropCall()
                End If
            Else
                If Not DropInProgress Then
                    RaiseEvent OnNoAnswer()
                    DropCall()
                End If
            End If
            ' the reason call was dropped is not important, close the line to start a new call
            CloseLine()
        Else
            Select Case DisconnectedMode
                Case LINEDISCONNECTMODE.LINEDISCONNECTMODE_NODIALTONE
                    RaiseEvent OnError(DisconnectedMode, "No Dial Tone")
                Case Else
                    RaiseEvent OnError(DisconnectedMode, DisconnectedMode.ToString())
            End Select
        End If
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnDTMF
    '* Parameters:   ITAPICall
    '*               Integer
    '*               TAPI_DIGITMODE
    '* Returns:      Boolean
    '* Description:  .
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnDTMF(ByVal m_Call As ITAPICall, ByVal KeyCode As Integer, ByVal DigitMode As TAPI_DIGITMODE, ByVal TickCount As Integer) Handles TapiEx.OnDTMF
        MyTrace("TapiEx_OnDTMF(" + KeyCode.ToString() + ")")
        RaiseEvent OnDTMFReceived(KeyCode)
        ' Any received digit proves someone is on the line, so it marks the call answered even
        ' when no answer tone or ringback was seen.
        If Not Answered Then CallAnswered(ToneType.ANSWERED) ' if an dtmf tone was received, then the called party answered...this is typicaly how you can tell on a remote card with no answer signaling detection.
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnEndCall()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  .
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnEndCall(ByVal m_Line As ITAPILine) Handles TapiEx.OnEndCall
        MyTrace("TapiEx_OnEndCall")
        CloseLine()
    End Sub

    Private Sub CloseLine()
        MyTrace("CloseLine")
        If Not CurrentLine Is Nothing Then
            If CurrentLine.Opened Then
                MyTrace("closing line...")
                CurrentLine.Close()
            End If
        End If
        ' Both references are cleared even when the line was already closed, so the next StartCall
        ' always fetches a fresh line. DropInProgress is reset so the next call starts with it
        ' false.
        CurrentLine = Nothing ' line returned to be wrong cast
        CurrentCall = Nothing  ' call object must be cleared
        DropInProgress = False
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnError()
    '* Parameters:   ErrCode and Message
    '* Returns:      program-defined
    '* Description:  this sub traps all Tapi-exerror messages and kills of the call and active application
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnError(ByVal ErrCode As Integer, ByVal ErrString As String) Handles TapiEx.OnError
        Dim msg As String
        MyTrace("TapiEx.OnError (" + ErrCode.ToString() + "): (" + TapiEx.ErrCode.ToString() + ") " + TapiEx.ErrString)
        ' The message is the LINEERR name of the control's current error code. It is empty or
        ' Nothing when the code has no enum name, which is why it is only appended when present.
        msg = [Enum].GetName(GetType(LINEERR), TapiEx.ErrCode)
        ' The answer timer is stopped for every error code, including the codes that return early
        ' without raising OnError.
        AnswerTimer.Enabled = False
        Select Case ErrCode
            Case 0
                ' Code 0 with this text is returned from silently because the recording still
                ' completes.
                If ErrString.Contains("errorcode=7") Then     ' address already invoked...not sure reason, but the recording completes so do nothing
                    Exit Sub
                End If
                If ErrString.Contains("errorcode=4") Then    ' in current call
                    CloseLine()
                End If
            Case 119
                Exit Sub       ' unable to makecall..appears only when driver initiates error -- will ignore
            Case 122
                ErrString = "Device unavailable"
                If Not String.IsNullOrEmpty(msg) Then
                    ErrString = ErrString + " (" + msg + ")"
                End If
                CloseLine()
            Case 126
                CloseLine()
            Case 1447
                CloseLine()
        End Select
        RaiseEvent OnError(ErrCode, ErrString)
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnIdle()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  .
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnIdle(ByVal m_Call As ITAPICall) Handles TapiEx.OnIdle
        MyTrace("TapiEx_OnIdle")
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnPlayBackComplete()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  .
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnPlayBackComplete(ByVal m_Call As ITAPICall) Handles TapiEx.OnPlayBackComplete
        MyTrace("TapiEx_OnPlayBackComplete")

        ' under certain conditions (ie. calls that ring repeatedly) apparently records complete is being sent. Added playstatus flag to detect if playback was in progress
        If PlayStatus And Not DropInProgress Then
            OnPlayBackCompleteTimer.Enabled = True
        End If
        PlayStatus = False
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnRecordComplete()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  .
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnRecordComplete(ByVal m_Call As ITAPICall) Handles TapiEx.OnRecordComplete
        MyTrace("TapiEx_OnRecordComplete")
        ' CallAnswered stops recording, and that is what normally produces this event once a call
        ' is answered. OnConnected is therefore raised only after answer detection, not when TAPI
        ' reports the line connected.
        If Answered Then
            ' The host event is raised from a 100 ms timer instead of directly inside the TapiEx
            ' callback.
            OnRecordCompleteTimer.Enabled = True
        Else
            ' A recording that ends with no answer and no local drop has reached its time limit,
            ' which is treated as no answer.
            If Not DropInProgress Then
                RaiseEvent OnNoAnswer()
                DropCall()
            End If
        End If
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnRing()
    '*                 set ringcount as global number of rings
    '* Parameters:   ITAPICall
    '*               ringcount
    '* Returns:      Nothing 
    '* Description:  if ringcount>1 call will be picked up but all tone detections in 
    '*               this event will not fire
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnRing(ByVal m_Call As ITAPICall, ByVal RingCount As Integer) Handles TapiEx.OnRing
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnSilence()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  .
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnSilence(ByVal m_Call As ITAPICall) Handles TapiEx.OnSilence
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnSilenceEnd()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  .
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnSilenceEnd(ByVal m_Call As ITAPICall, ByVal endtime As Integer, ByVal Duration As Integer) Handles TapiEx.OnSilenceEnd
        MyTrace("TapiEx_OnSilenceEnd(" + Duration.ToString() + "ms;sd=" + RingbackTone.Silence.ToString() + ")")
        ' This re-arms the frequency trace, so at most one peak is logged per silence end.
        TraceFrequencyData = True
        ' trap any silence detections of less than ringback tone  if voice detection is eneberd, then process as answered
        If _VoiceDetection And (RingBackCount > 0 And Duration < RingbackTone.Silence) Then
            TapiEx_OnToneDetected(m_Call, ToneType.ANSWERED)
        End If
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnSilenceStart()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  .
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnSilenceStart(ByVal m_Call As ITAPICall, ByVal starttime As Integer) Handles TapiEx.OnSilenceStart
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnFrequencyData()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  .
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnFrequencyData(ByVal m_Call As ITAPICall) Handles TapiEx.OnFrequencyData
        Dim afrequencies As Object = Nothing ' create an array of frequencies
        Dim nFrequencies As Integer
        Dim idx As Integer
        Dim dbtempvalue As Integer
        Dim dbvalue As Integer
        Dim freq As Integer
        Dim freq1 As Integer
        If _TraceFrequencyDB And TraceFrequencyData Then
            ' retrieve the amplitude and frequencies in db form for all frequencies detected
            ' data will be retuned as array of the power of the signal amplitude in db (-db value to Fsample/2)
            ' frequency values are indexed into this array in a generic way i.e., the index* (Fsample/2/arraysize-uses 2000 for this case)
            ' so to get the frequency of an index of this array, I use (idx/(array_size-1))*(self F_Sample/2) where
            ' the array size count includes both 0 and Fsample/2 because an array of two size can represent 8000 hz (fsample/2)
            nFrequencies = m_Call.WaveAnalysis.GetFreqDBArray(afrequencies)
            For idx = 0 To nFrequencies - 1
                ' freq has half the data rate ss based upon the sampling rate selected set in frequencyscale property (default 8000hz)
                freq = Fix(idx * (4000 / (nFrequencies - 1)))
                dbtempvalue = Fix(afrequencies(idx))
                ' The peak search starts from the first value; after that only strictly higher
                ' values replace the peak and its frequency.
                If dbvalue = 0 Then
                    ' set the first data observed as min or max depending on the greater point
                    dbvalue = dbtempvalue
                    freq1 = freq
                Else
                    If dbtempvalue > dbvalue Then
                        ' if succeding freqs are higher, then set to the new highest value  as the max
                        dbvalue = dbtempvalue
                        freq1 = freq
                    End If
                End If

            Next
            MyTrace("TapiEx_OnFrequencyData(" + freq1.ToString() + "hz=" + dbvalue.ToString + "db)")
            TraceFrequencyData = False
        End If
    End Sub

    '*******************************************************************************************************************************
    '* Function:     MatchValues
    '* Parameters:   two floating point numbers to test for ruffy state matching...the first value is compared to the second
    ' to see if it is within a floating point accuracy range of the 2nd number...if it is the function returns true
    ' accepts an optional error percentage (0-1.0) to be applied to both target values...if set to
    '  more than one, then it is assumed you are measuring duration (in seconds) and the returned
    '  comparison will be whether the first value is within the accuary percentage difference of -1.
    '
    '* Returns:      boolean
    '* Description:  used by other modules to preform ruffy testing such as tone detections.
    '*******************************************************************************************************************************
    Private Function MatchValues(ByVal Value1 As Single, ByVal Value2 As Single, Optional ByRef IslessAccy As Boolean = False) As Boolean
        Dim Accuracy As Single

        MyTrace("  measuredvalue=" + Value1.ToString() + ";targetvalue=" + Value2.ToString())
        ' A zero on either side matches only a zero, so a table entry whose second frequency is 0
        ' matches a tone reported with no second frequency. A measured value of exactly -1 always
        ' matches a non-zero target.
        If Value1 = 0 Or Value2 = 0 Then
            MatchValues = (Value1 = Value2)
        ElseIf (Value1 = -1) Then
            ' anything with  number and -1 (which forces the next highest number when calculating the error)
            ' anything and -1 is assumed to be a duration to be compared to -1
            MatchValues = True
        Else
            Accuracy = _Accuracy
            If IslessAccy Then
                ' Duration tests pass True here, which triples the tolerance. With the default
                ' 0.1, a 0.5 s target accepts 0.35 to 0.65 s, while a 480 Hz frequency at the
                ' normal tolerance accepts 432 to 528 Hz.
                Accuracy *= 3
            End If
            MyTrace("  " + Value1.ToString + " <= " + ((1 + Accuracy) * Value2).ToString + "    " + Value1.ToString + " >= " + ((1 - Accuracy) * Value2).ToString)
            MatchValues = (Value1 <= (1 + Accuracy) * Value2) And (Value1 >= (1 - Accuracy) * Value2)
        End If
        MyTrace("  result=" + MatchValues.ToString())
    End Function

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnFrequencyDetected()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  This is were most of the system will be replaced.
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnFrequencyDetected(ByVal m_Call As ITAPICall, ByVal Frequency As Double, ByVal SecondFrequency As Double, ByVal StartTime As Integer, ByVal Duration As Integer) Handles TapiEx.OnFrequencyDetected
        If _TraceFrequencyDB Then
            MyTrace("TapiEx_OnFrequencyDetected(freq1-db=" + Fix(m_Call.WaveAnalysis.GetfrequencyDB(Frequency)).ToString() + " freq2-db=" + Fix(m_Call.WaveAnalysis.GetfrequencyDB(SecondFrequency)).ToString() + " dur=" + Duration.ToString() + "ms)")
        End If
        ' Test if Busytone 
        MyTrace("  test Busy")
        ' Durations arrive in milliseconds and the tables hold seconds, hence the division by
        ' 1000. Busy is tested first. Ringback accepts either its on or its off duration.
        If (MatchValues(Frequency, BusyTone.FirstFreq) And MatchValues(SecondFrequency, BusyTone.SecondFreq) And MatchValues(Duration / 1000, BusyTone.FirstDuration, True)) Then
            TapiEx_OnToneDetected(m_Call, ToneType.BUSY)
        Else
            MyTrace("  test ringback")
            If (MatchValues(Frequency, RingbackTone.FirstFreq) And MatchValues(SecondFrequency, RingbackTone.SecondFreq) And (MatchValues(Duration / 1000, RingbackTone.FirstDuration, True) Or MatchValues(Duration / 1000, RingbackTone.SecondDuration, True))) Then
                TapiEx_OnToneDetected(m_Call, ToneType.RINGBACK)
            End If
        End If
    End Sub

    '*******************************************************************************************************************************
    '* Function:     TapiEx_OnToneDetected()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  .
    '*******************************************************************************************************************************
    Private Sub TapiEx_OnToneDetected(ByVal m_Call As ITAPICall, ByVal AppSpecific As Integer) Handles TapiEx.OnToneDetected
        ' This handler receives the control's own tone events and is also called directly with
        ' ToneType values by the frequency and silence handlers. AppSpecific is therefore read as
        ' a ToneType.
        MyTrace("TapiEx_OnToneDetected(" + [Enum].GetName(GetType(ToneType), AppSpecific) + ")")
        Try
            RaiseEvent OnTone(AppSpecific)
            Select Case AppSpecific
                Case ToneType.BUSY
                    MyTrace("Busy tone detected")
                    RaiseEvent OnBusy()
                    DropCall()
                Case ToneType.RINGBACK
                    ' if the call not answered then increase the ringback count and retest the ringbacks timer
                    RingBackCount += 1
                    ' Turning the timer off and on restarts the full interval. Each ringback
                    ' therefore pushes the answer-by-timeout decision out by another
                    ' AnswerTimeout. This is the only place the timer is started, so the timer can
                    ' only declare a call answered after at least one ringback.
                    AnswerTimer.Enabled = False   ' reset the answered timer to give ample room for the next ringback 
                    AnswerTimer.Enabled = True
                    MyTrace("Ring-back tone detected")
                Case ToneType.ANSWERED
                    ' The answered tone is currently only sent if dialtone is not detected e.g., only certain switches/dialtone equipment support conducteding
                    If RingBackCount > 0 Then
                        MyTrace("Answered tone detected")
                        CallAnswered(ToneType.ANSWERED)
                    End If
            End Select

            ' This check runs after every tone, including calls made from the silence and
            ' frequency handlers. With MaxRings 15 the call is dropped as unanswered on the 16th
            ' ringback.
            If RingBackCount > _MaxRings Then
                MyTrace("Max rings exceeded")
                RaiseEvent OnNoAnswer()
                DropCall()
            End If

        Catch ex As Exception
            MyTrace(ex.ToString())
            RaiseEvent OnError(-1, "Exception in TapiCall.OnToneDetected...call failed.")
        End Try
    End Sub

    '*******************************************************************************************************************************
    '* Function:     CallAnswered()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  if DTMF is received or if the AnswerTimer elapses, then the call is considered answered. At this point stop recording and dial timer
    '*******************************************************************************************************************************
    Private Sub CallAnswered(ByVal Reason As ToneType)
        MyTrace("CallAnswered(" + [Enum].GetName(GetType(ToneType), Reason) + ")")
        AnswerTimer.Enabled = False
        Answered = True
        CurrentCall.StopRecord()
    End Sub

    '*******************************************************************************************************************************
    '* Function:     AnswerTimer_Elapsed()
    '* Parameters:   Call object
    '* Returns:      Boolean
    '* Description:  If
    '*******************************************************************************************************************************
    Private Sub AnswerTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles AnswerTimer.Elapsed
        ' System.Timers.Timer repeats by default, so it is disabled first to get a single firing.
        ' Elapsed runs on a thread-pool thread, so the host events raised from these handlers do
        ' not arrive on the caller's thread.
        AnswerTimer.Enabled = False

        MyTrace("AnswerTimer_Elapsed(The call is likely answered)")
        CallAnswered(ToneType.ANSWERED_TIMER)
    End Sub

    Private Sub OnPlayBackCompleteTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles OnPlayBackCompleteTimer.Elapsed
        ' This is a one-shot timer, so the host is notified once per playback.
        OnPlayBackCompleteTimer.Enabled = False
        RaiseEvent OnPlayFinished()
    End Sub

    Private Sub OnRecordCompleteTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles OnRecordCompleteTimer.Elapsed
        ' This is a one-shot timer, so OnConnected is raised once per recording stop.
        OnRecordCompleteTimer.Enabled = False
        RaiseEvent OnConnected()
    End Sub

    ''' <summary>
    ''' Converts a silence length in seconds to milliseconds and shortens it by the accuracy
    ''' fraction. With Silence 4 and the default accuracy 0.1 this gives 4000 - 400 = 3600 ms, and
    ''' 3.35 gives 3350 - 335 = 3015 ms. The tables are filled during Initialize, so a later change
    ''' to Accuracy does not alter the stored silences until Initialize runs again.
    ''' </summary>
    Private Function MakeToneAttr(ByVal freq1 As Short, ByVal Duration1 As Single, Optional ByVal Freq2 As Short = 0, Optional ByVal Duration2 As Single = 0, Optional ByVal Silence As Single = 0) As TONE_ATTR
        Silence *= 1000
        Silence -= Silence * _Accuracy

        Return New TONE_ATTR() With {.FirstFreq = freq1, .SecondFreq = Freq2, .FirstDuration = Duration1, .SecondDuration = Duration2, .Silence = Silence}

    End Function

    ''' <summary>
    ''' Each entry fills the next slot, and the final count becomes CountryMax.
    ''' </summary>
    Private Sub FillRingbackData()
        Dim i As Short

        RingBackTones(i) = MakeToneAttr(450, 1, 0, 0, 3) : i += 1             ' Belgium   0
        RingBackTones(i) = MakeToneAttr(450, 1, 0, 0, 4) : i += 1   ' China 2
        RingBackTones(i) = MakeToneAttr(400, 1.65, 0, 0, 3.35) : i += 1  ' France 3
        RingBackTones(i) = MakeToneAttr(425, 1, 0, 0, 4) : i += 1       ' Germany 4
        RingBackTones(i) = MakeToneAttr(400, 1, 450, 0, 3) : i += 1 ' Israel  5
        RingBackTones(i) = MakeToneAttr(425, 1, 0, 0, 4) : i += 1 ' Italy 7
        RingBackTones(i) = MakeToneAttr(384, 1, 416, 0, 2) : i += 1 ' Japan    383 + 415 Hz O
        RingBackTones(i) = MakeToneAttr(425, 1, 0, 0, 4) : i += 1     ' Netherlands 9
        RingBackTones(i) = MakeToneAttr(425, 1, 0, 0, 4) : i += 1     ' Norway 10
        RingBackTones(i) = MakeToneAttr(400, 0.4, 0, 0.2, 0.4) : i += 1 ' Singapore 12
        RingBackTones(i) = MakeToneAttr(440, 1, 480, 0, 2) : i += 1  ' Korea    20 ms on; 40 ms off
        RingBackTones(i) = MakeToneAttr(425, 1, 0, 0, 4) : i += 1       ' Sweden 16
        RingBackTones(i) = MakeToneAttr(425, 1, 0, 0, 4) : i += 1       ' Switzerland 17
        RingBackTones(i) = MakeToneAttr(440, 1, 480, 0, 2) : i += 1     ' Taiwan 18
        RingBackTones(i) = MakeToneAttr(440, 2, 480, 0, 4) : i += 1     ' USA 19
        RingBackTones(i) = MakeToneAttr(400, 0.4, 450, 0, 0.2) : i += 1 ' UK
        RingBackTones(i) = MakeToneAttr(400, 0.4, 425, 0, 0.2) : i += 1 ' australia 21
        CountryMax = i
    End Sub

    ''' <summary>
    ''' Busy entries give only the first frequency and on-duration unless a second frequency is
    ''' listed. Missing values default to 0.
    ''' </summary>
    Private Sub FillBusyData()
        Dim i As Short
        BusyTones(i) = MakeToneAttr(450, 0.15) : i += 1           ' Belgium '0
        BusyTones(i) = MakeToneAttr(450, 0.35) : i += 1              'China 1
        BusyTones(i) = MakeToneAttr(440, 0.5) : i += 1               ' France 2
        BusyTones(i) = MakeToneAttr(425, 0.5) : i += 1               ' Germany 3
        BusyTones(i) = MakeToneAttr(400, 0.5) : i += 1               ' Israel 4
        BusyTones(i) = MakeToneAttr(425, 0.5) : i += 1               ' Italy  5
        BusyTones(i) = MakeToneAttr(400, 0.5) : i += 1               ' Japan  6
        BusyTones(i) = MakeToneAttr(425, 0.5) : i += 1               ' Netherlands  7
        BusyTones(i) = MakeToneAttr(425, 0.5) : i += 1               ' Norway 8
        BusyTones(i) = MakeToneAttr(425, 0.75) : i += 1              ' Singapore 9
        BusyTones(i) = MakeToneAttr(270, 0.75, 320) : i += 1      ' South Korea  0.5 secs on; 0.5 off
        BusyTones(i) = MakeToneAttr(480, 0.5, 620) : i += 1       ' Sweden
        BusyTones(i) = MakeToneAttr(425, 0.25) : i += 1             ' Switzerland (504Hz)
        BusyTones(i) = MakeToneAttr(425, 0.5) : i += 1             ' Taiwan
        BusyTones(i) = MakeToneAttr(480, 0.5, 620) : i += 1      ' USA
        BusyTones(i) = MakeToneAttr(480, 0.5, 620) : i += 1        'UnitedKingdom
        BusyTones(i) = MakeToneAttr(400, 0.4) : i += 1               ' "Australia"
    End Sub

    Public Function NumberOfCountries() As Integer
        Try
            MyTrace("NumberOfCountries=" & CountryMax.ToString())
            Return CountryMax
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' This returns a display name for an index. Any index outside 0 to 16 gives "Unknown".
    ''' </summary>
    Public Function GetCountry(ByVal Index As Integer) As String
        Dim Country As String
        Try
            Select Case Index
                Case 0        ' 400
                    Country = "Belgium"
                Case 1
                    Country = "China"
                Case 2        ' 400
                    Country = "France"
                Case 3        ' 400
                    Country = "Germany"
                Case 4        ' 400
                    Country = "Israel"
                Case 5        ' 425
                    Country = "Italy"
                Case 6        ' 400
                    Country = "Japan"
                Case 7        ' 425
                    Country = "Netherlands"
                Case 8        ' 425 0.75
                    Country = "Norway"
                Case 9        ' 400
                    Country = "Singapore"
                Case 10        ' 425
                    Country = "South Korea"
                Case 11       ' 480+620
                    Country = "Sweden"
                Case 12        ' 425
                    Country = "Switzerland"
                Case 13     ' 440
                    Country = "Taiwan"
                Case 14     '425 
                    Country = "United States"
                Case 15        ' 425
                    Country = "United Kingdom"
                Case 16   ' 400
                    Country = "Australia"
                Case Else
                    Country = "Unknown"
            End Select
            MyTrace("GetCountry(" & Index.ToString & ")=" & Country)
            Return Country
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Property TraceFlag() As Boolean
        Get
            Return _TraceFlag
        End Get
        Set(ByVal Value As Boolean)
            _TraceFlag = Value
        End Set
    End Property

    Public Property ATCommandMode() As Boolean
        Get
            Return _ATCommandMode
        End Get
        Set(ByVal Value As Boolean)
            _ATCommandMode = Value
        End Set
    End Property

    Public Property VoiceDetection() As Boolean
        Get
            Return _VoiceDetection
        End Get
        Set(ByVal Value As Boolean)
            _VoiceDetection = Value
        End Set
    End Property

    Public Property HardwareToneDetection() As Boolean
        Get
            Return _HardwareToneDetection
        End Get
        Set(ByVal Value As Boolean)
            _HardwareToneDetection = Value
        End Set
    End Property

    Public Property DeviceId() As Integer
        Get
            Return _DeviceId
        End Get
        Set(ByVal Value As Integer)
            _DeviceId = Value
        End Set
    End Property

    Public Property DeviceName() As String
        Get
            Return _DeviceName
        End Get
        Set(ByVal Value As String)
            _DeviceName = Value
        End Set
    End Property

    Public Property ApplicationPath() As String
        Get
            Return AppPath
        End Get
        Set(ByVal Value As String)
            ' AppPath is joined to file names by plain concatenation, so a trailing backslash is
            ' enforced. An empty value becomes "\", and Nothing throws.
            If Value.EndsWith("\") Then
                AppPath = Value
            Else
                AppPath = Value + "\"
            End If
        End Set
    End Property

    Public Property MaxRings() As Integer
        Get
            Return _MaxRings
        End Get
        Set(ByVal Value As Integer)
            _MaxRings = Value
        End Set
    End Property

    Public Property NoiseThreshold() As Integer
        Get
            Return _NoiseThreshold
        End Get
        Set(ByVal Value As Integer)
            _NoiseThreshold = Value

        End Set
    End Property

    Public Property SilenceThreshold() As Integer
        Get
            Return _SilenceThreshold
        End Get
        Set(ByVal Value As Integer)
            _SilenceThreshold = Value
        End Set
    End Property

    ''' <summary>
    ''' The property works in seconds while the field holds milliseconds. Setting 7 stores 7000.
    ''' Reading converts back by dividing by 1000.
    ''' </summary>
    Public Property AnswerTimeout() As Integer
        Get
            Return _AnswerTimeout / 1000
        End Get
        Set(ByVal Value As Integer)
            _AnswerTimeout = Value * 1000
        End Set
    End Property

    Public Property CountryIndex() As Integer
        Get
            Return _CountryIndex
        End Get
        Set(ByVal Value As Integer)
            _CountryIndex = Value
        End Set
    End Property

    Public Property Accuracy() As Single
        Get
            Return _Accuracy
        End Get
        Set(ByVal Value As Single)
            _Accuracy = Value
        End Set
    End Property

    Public Property TraceFrequencyDB() As Boolean
        Get
            Return _TraceFrequencyDB
        End Get
        Set(ByVal Value As Boolean)
            _TraceFrequencyDB = Value
        End Set
    End Property


    Public Function AssemblyVersion() As String

        Dim oAttributes() As System.Reflection.AssemblyFileVersionAttribute
        Dim oAssembly = System.Reflection.Assembly.GetExecutingAssembly()
        oAttributes = oAssembly.GetCustomAttributes(GetType(System.Reflection.AssemblyFileVersionAttribute), True)
        ' This assumes the assembly carries an AssemblyFileVersion attribute; without one,
        ' indexing the empty array throws. Initialize calls this first.
        Return (oAttributes(0).Version)

    End Function

    Private Sub TapiEx_OnCallInfoChanged(ByVal m_Call As ITAPICall, ByVal CallInfoState As LINECALLINFOSTATE) Handles TapiEx.OnCallInfoChanged

    End Sub

    <ComClass()>
    Public Class TapiDevice
        Public Property Name() As String
        Public Property Supports() As String
        Public Property ID() As Integer

        ''' <summary>
        ''' This returns the device name so that lists bound to these objects show readable entries.
        ''' </summary>
        Public Overrides Function ToString() As String
            ToString = _Name
        End Function

    End Class
End Class
