' Stand-in for the TAPIEx ActiveX control's COM interop library (TAPIEXLib), a licensed Windows
' telephony control for modems and voice boards that cannot be had here. It holds only what
' TapiCall uses. Its serial-number check always refuses, so no TAPI line is ever listed and no
' call is ever made.

Namespace TAPIEXLib

    Public Enum log_level_t
        log_level_none = 0
    End Enum

    Public Enum FFT_WINDOW_TYPE
        FFT_WINDOW_NONE = 0
    End Enum

    Public Enum TAPI_DIGITMODE
        TAPI_DIGITMODE_DTMF = 2
    End Enum

    ' The LINE* values are those of the Windows TAPI header, tapi.h.
    Public Enum LINEFEATURE
        LINEFEATURE_MAKECALL = &H8
    End Enum

    Public Enum LINEDISCONNECTMODE
        LINEDISCONNECTMODE_NORMAL = &H1
        LINEDISCONNECTMODE_NODIALTONE = &H1000
    End Enum

    Public Enum LINEBUSYMODE
        LINEBUSYMODE_STATION = &H1
    End Enum

    Public Enum LINECONNECTEDMODE
        LINECONNECTEDMODE_ACTIVE = &H1
    End Enum

    Public Enum LINEDIALTONEMODE
        LINEDIALTONEMODE_NORMAL = &H1
    End Enum

    Public Enum LINECALLINFOSTATE
        LINECALLINFOSTATE_OTHER = &H1
    End Enum

    Public Enum LINEERR
        LINEERR_ALLOCATED = &H80000001
    End Enum

    Public Interface ITAPILineCaps
        ReadOnly Property Line_Features() As Integer
        ReadOnly Property Line_Features_Str() As String
        ReadOnly Property Call_Features_Str() As String
        ReadOnly Property Media_Modes_Str() As String
        ReadOnly Property Supports() As String
    End Interface

    Public Interface ITAPIWaveAnalysis
        Property SilenceThreshold() As Integer
        Property AmplitudeThreshold() As Integer
        Property ReportFrequencyData() As Boolean
        Property FFT_Window() As FFT_WINDOW_TYPE
        Function GetFreqDBArray(ByRef Frequencies As Object) As Integer
        Function GetfrequencyDB(ByVal Frequency As Double) As Double
    End Interface

    Public Interface ITAPICall
        ReadOnly Property CommDevice() As String
        ReadOnly Property WaveAnalysis() As ITAPIWaveAnalysis
        Function Record(ByVal FileName As String) As Boolean
        Function PlaybackFile(ByVal FileName As String) As Boolean
        Function GenerateDTMF(ByVal Digits As String, ByVal DigitMode As TAPI_DIGITMODE) As Boolean
        Sub StopRecord()
        Sub StopPlayBack()
        Sub Drop()
    End Interface

    Public Interface ITAPILine
        ReadOnly Property Name() As String
        ReadOnly Property DeviceName() As String
        ReadOnly Property DeviceID() As Integer
        ReadOnly Property CommDevice() As String
        ReadOnly Property Caps() As ITAPILineCaps
        ReadOnly Property Opened() As Boolean
        Property ATCommandMode() As Boolean
        Function Open() As Boolean
        Sub Close()
        Function MakeCall(ByVal PhoneNumber As String) As ITAPICall
    End Interface

    Public Class TAPIExCtl

        ' Not one of the codes TapiCall's OnError handler treats specially.
        Private Const ERROR_SERIAL_NUMBER As Integer = 1

        Public Property DebugLevel() As log_level_t
        Public Property LogFile() As String = ""
        Public Property LogFileMaxSize() As Integer
        Public Property AboutSerialNumber() As String = ""
        Public Property RecordTimeOut() As Integer
        Public ReadOnly Property ErrCode() As Integer
        Public ReadOnly Property ErrString() As String = ""
        ''' <summary>
        ''' The TAPI lines found by initialize, indexed from 1 as TapiCall reads them. It stays
        ''' empty, since initialize always refuses.
        ''' </summary>
        Public ReadOnly Property Lines() As New Collection

        Public Event OnCallInfoChanged(ByVal m_Call As ITAPICall, ByVal CallInfoState As LINECALLINFOSTATE)
        Public Event OnBusy(ByVal m_Call As ITAPICall, ByVal BusyMode As LINEBUSYMODE)
        Public Event OnConnected(ByVal m_Call As ITAPICall, ByVal ConnectedMode As LINECONNECTEDMODE)
        Public Event OnDebug(ByVal msg As String)
        Public Event OnDialTone(ByVal m_Call As ITAPICall, ByVal DialtoneMode As LINEDIALTONEMODE)
        Public Event OnDisConnected(ByVal m_Call As ITAPICall, ByVal DisconnectedMode As LINEDISCONNECTMODE)
        Public Event OnDTMF(ByVal m_Call As ITAPICall, ByVal KeyCode As Integer, ByVal DigitMode As TAPI_DIGITMODE, ByVal TickCount As Integer)
        Public Event OnEndCall(ByVal m_Line As ITAPILine)
        Public Event OnError(ByVal ErrCode As Integer, ByVal ErrString As String)
        Public Event OnIdle(ByVal m_Call As ITAPICall)
        Public Event OnPlayBackComplete(ByVal m_Call As ITAPICall)
        Public Event OnRecordComplete(ByVal m_Call As ITAPICall)
        Public Event OnRing(ByVal m_Call As ITAPICall, ByVal RingCount As Integer)
        Public Event OnSilence(ByVal m_Call As ITAPICall)
        Public Event OnSilenceEnd(ByVal m_Call As ITAPICall, ByVal endtime As Integer, ByVal Duration As Integer)
        Public Event OnSilenceStart(ByVal m_Call As ITAPICall, ByVal starttime As Integer)
        Public Event OnFrequencyData(ByVal m_Call As ITAPICall)
        Public Event OnFrequencyDetected(ByVal m_Call As ITAPICall, ByVal Frequency As Double, ByVal SecondFrequency As Double, ByVal StartTime As Integer, ByVal Duration As Integer)
        Public Event OnToneDetected(ByVal m_Call As ITAPICall, ByVal AppSpecific As Integer)

        ''' <summary>
        ''' The serial-number check. No serial number is valid in this stand-in, so it always
        ''' refuses through ErrCode, ErrString and OnError, and lists no line.
        ''' </summary>
        Public Sub initialize()
            _ErrCode = ERROR_SERIAL_NUMBER
            _ErrString = "Serial number is not valid: " + AboutSerialNumber
            RaiseEvent OnError(_ErrCode, _ErrString)
        End Sub

        Public Function GetLineFromDeviceID(ByVal DeviceID As Integer) As ITAPILine
            For Each line As ITAPILine In Lines
                If line.DeviceID = DeviceID Then Return line
            Next
            Throw New ArgumentException("No TAPI line has device id " + DeviceID.ToString())
        End Function

    End Class

    Public Class TAPIExCtlClass
        Inherits TAPIExCtl
    End Class

End Namespace
