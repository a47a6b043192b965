Imports Xunit

Public Class TapiCallTests

    <Fact>
    Public Sub InitializeIsRefusedByTheSerialNumberCheckAndLeavesNoDevice()
        Dim tapi As New TapiCall()
        Dim errors As New List(Of String)
        AddHandler tapi.OnError, Sub(code, message) errors.Add(code.ToString() + " " + message)
        ' Initialize reports the refusal through OnError with code 1 and does not throw.
        tapi.Initialize()
        Assert.Equal({"1 Serial number is not valid: YOUR-TAPIEX-SERIAL-NUMBER"}, errors)
        Assert.Equal(0, tapi.NumberOfTapiDevices())
        ' With no devices listed, no name can match, so StartCall2 throws a plain Exception
        ' carrying this message.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() tapi.StartCall2("Modem", "5551234"))
        Assert.Equal("Tapi Device name invalid", ex.Message)
    End Sub

    <Fact>
    Public Sub StartCallOnADeviceIdThatNoLineHasThrows()
        Dim tapi As New TapiCall()
        tapi.Initialize()
        ' StartCall fails with ArgumentException for an id that no line has, unlike the plain
        ' Exception of StartCall2.
        Assert.Throws(Of ArgumentException)(Sub() tapi.StartCall(3, "5551234"))
    End Sub

    <Fact>
    Public Sub TheToneTablesNameTheirCountriesAfterInitialize()
        Dim tapi As New TapiCall()
        tapi.Initialize()
        Assert.Equal(17, tapi.NumberOfCountries())
        ' Index 0 and the last index bound the tables, and the default CountryIndex selects United
        ' States.
        Assert.Equal("Belgium", tapi.GetCountry(0))
        Assert.Equal("Australia", tapi.GetCountry(tapi.NumberOfCountries() - 1))
        Assert.Equal("United States", tapi.GetCountry(tapi.CountryIndex))
        ' Index 17 is one past the last table and gives "Unknown" instead of throwing.
        Assert.Equal("Unknown", tapi.GetCountry(17))
    End Sub

    <Fact>
    Public Sub TheSelectedCountrysBusyAndRingbackTonesAreRecognised()
        Dim tapi As New TapiCall()
        Dim tones As New List(Of Integer)
        AddHandler tapi.OnTone, Sub(tone) tones.Add(tone)
        tapi.Initialize()
        Dim hear = Function(country As Integer, frequency As Double, second As Double, milliseconds As Integer)
                       tapi.CountryIndex = country
                       ' StartRecording runs before the frequency is raised, and the list is
                       ' cleared after it, so only the tones from this detection are returned.
                       Raise(tapi, "StartRecording")
                       tones.Clear()
                       Raise(tapi, "TapiEx_OnFrequencyDetected", Nothing, frequency, second, 0, milliseconds)
                       tapi.DropCall()
                       Return tones.ToArray()
                   End Function
        ' Germany's busy tone has one frequency; South Korea comes after Singapore; Australia is last.
        Assert.Equal({CInt(TapiCall.ToneType.BUSY)}, hear(3, 425, 0, 500))
        ' Two non-zero values, 270 and 320, over 750 ms give BUSY under country 10.
        Assert.Equal({CInt(TapiCall.ToneType.BUSY)}, hear(10, 270, 320, 750))
        Assert.Equal({CInt(TapiCall.ToneType.BUSY)}, hear(16, 400, 0, 400))
        ' Same country and duration as the line above, but a second value of 425 instead of 0
        ' turns BUSY into RINGBACK.
        Assert.Equal({CInt(TapiCall.ToneType.RINGBACK)}, hear(16, 400, 425, 400))
    End Sub

    <Fact>
    Public Sub AssemblyVersionIsTheLibrarysFileVersion()
        ' AssemblyVersion is expected to give the FileVersion stored in the library file at the
        ' assembly's location.
        Assert.Equal(FileVersionInfo.GetVersionInfo(GetType(TapiCall).Assembly.Location).FileVersion, New TapiCall().AssemblyVersion())
    End Sub

End Class
