' All tests stay in this one class, so xunit runs them one after another: the environment
' variables that the stand-ins read are shared by the whole process.
Public Class modOneTests
    Implements IDisposable

    ''' <summary>
    ''' xunit builds a new instance for every test, so each test gets its own folder, and Dispose
    ''' removes the state, log, registry and WMI files together.
    ''' </summary>
    Private ReadOnly tempFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())

    Public Sub New()
        IO.Directory.CreateDirectory(tempFolder)
        Environment.SetEnvironmentVariable("XINPUT_STATE", IO.Path.Combine(tempFolder, "state.txt"))
        xb_Controller = XboxController.RetrieveController(0)
        ' Clears any offsets left by a centerSticks call in an earlier test, so that each test
        ' starts from raw readings.
        leftStickXoffset = 0
        leftStickYoffset = 0
        rightStickXoffset = 0
        rightStickYoffset = 0
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(tempFolder, True)
    End Sub

    Private Sub setState(buttons As Integer, leftTrigger As Integer, rightTrigger As Integer, lsX As Integer, lsY As Integer, rsX As Integer, rsY As Integer)
        ' Refreshes right after writing, so the reading functions called next see this state and
        ' not the previous one.
        IO.File.WriteAllText(IO.Path.Combine(tempFolder, "state.txt"), String.Join(" ", buttons, leftTrigger, rightTrigger, lsX, lsY, rsX, rsY))
        updateControllerState()
    End Sub

    <Fact>
    Public Sub stickPercentagesHonourDeadzoneAndScale()
        ' The test expects 500 to read 0%, 16384 (just over half of 32767) to read 50%, and -32767
        ' to read -100%. The second call expects ±999 to read 0%.
        setState(0, 0, 0, 500, -500, 16384, -32767)
        Assert.Equal({0, 0, 50, -100}, {leftStickXpercent(), leftStickYpercent(), rightStickXpercent(), rightStickYpercent()})

        setState(0, 0, 0, 16384, 32767, -999, 999)
        Assert.Equal({50, 100, 0, 0}, {leftStickXpercent(), leftStickYpercent(), rightStickXpercent(), rightStickYpercent()})
    End Sub

    <Fact>
    Public Sub centerSticksMapsRestToZeroAndKeepsFullDeflection()
        ' The test expects this resting position to read zero on every axis while full deflection
        ' still reads ±32767. So a reading is not the raw value minus the offset: 32767 - 2000
        ' would give 30767.
        setState(0, 0, 0, 2000, -3000, 1500, -500)
        centerSticks()
        Assert.Equal({0, 0, 0, 0}, {leftStickXvalue(), leftStickYvalue(), rightStickXvalue(), rightStickYvalue()})

        setState(0, 0, 0, 32767, -32767, -32767, 32767)
        Assert.Equal({32767, -32767, -32767, 32767}, {leftStickXvalue(), leftStickYvalue(), rightStickXvalue(), rightStickYvalue()})
    End Sub

    <Fact>
    Public Sub triggerPercentages()
        ' 128/255 is about 50.2 and is expected as 50.
        setState(0, 128, 255, 0, 0, 0, 0)
        Assert.Equal(50, leftTriggerPercent())
        Assert.Equal(100, rightTriggerPercent())
    End Sub

    <Fact>
    Public Sub buttonValueIsTheSumOfHeldButtons()
        setState(&H1000 Or &H10 Or &H2, 0, 0, 0, 0, 0, 0)
        Assert.Equal(4096 + 16 + 2, getButtonValue(xb_Controller))

        ' &HF3FF sets every bit the stub gives a button property for, leaving out only &H400 and
        ' &H800, so the sum is 62463.
        setState(&HF3FF, 0, 0, 0, 0, 0, 0)
        Assert.Equal(62463, getButtonValue(xb_Controller))

        setState(0, 0, 0, 0, 0, 0, 0)
        Assert.Equal(0, getButtonValue(xb_Controller))
    End Sub

    <Fact>
    Public Sub wdbWritesOnlyWhenForcedAndIndentsBetweenMarkers()
        logFile = IO.Path.Combine(tempFolder, "log.txt")
        wdb("not forced")
        Assert.False(IO.File.Exists(logFile))

        ' The indent is the second tab field of each line. A >> line is written before indenting
        ' and a << line after unindenting. An unmatched << is expected to leave the indent at
        ' zero.
        For Each text As String In {">>Block", "inside", "<<Block", "<<Unmatched", ">>Next", "inside", "<<Next"}
            wdb(text, True)
        Next
        Dim indents = IO.File.ReadAllLines(logFile).Select(Function(line) line.Split(vbTab(0))(1))
        Assert.Equal({"", "---", "", "", "", "---", ""}, indents)
    End Sub

    <Fact>
    Public Sub bluetoothPortsAreNamedFromTheRegistry()
        ' Under Mono, MONO_REGISTRY_PATH keeps the emulated registry in files, so the key below
        ' lands in the temp folder.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", IO.Path.Combine(tempFolder, "registry"))
        Environment.SetEnvironmentVariable("WMI_DATA", tempFolder)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\BTHPORT\Parameters\Devices\001122334455")
            key.SetValue("Name", Text.Encoding.ASCII.GetBytes("Headset"), RegistryValueKind.Binary)
        End Using

        Dim ports As String = "{4d36e978-e325-11ce-bfc1-08002be10318}"
        Dim serial As String = "BTHENUM\{00001101-0000-1000-8000-00805f9b34fb}_LOCALMFG&0002\7&1A2B3C4D&0&"
        IO.File.WriteAllLines(IO.Path.Combine(tempFolder, "Win32_PnPEntity.txt"), {
            "Name" & vbTab & "ClassGuid" & vbTab & "DeviceID",
            "Serial over Bluetooth (COM5)" & vbTab & ports & vbTab & serial & "001122334455_C00000000",
            "Serial over Bluetooth (COM6)" & vbTab & ports & vbTab & serial & "000000000000_00000000",
            "Headset" & vbTab & "{e0cbf06c-cd8b-4647-bb8a-263b43f0f974}" & vbTab & serial & "001122334455_C00000000",
            "Communications Port (COM1)" & vbTab & ports & vbTab & "ACPI\PNP0501\1",
            "USB Serial Port (COM3)" & vbTab & ports & vbTab & "FTDIBUS\VID_0403&PID_6001&SER_A50285BI&MI_00&PORT_B\0000",
            "Serial over Bluetooth (COM7)" & vbTab & ports & vbTab & serial & "AABBCCDDEEFF_C00000000",
            "Serial over Bluetooth" & vbTab & ports & vbTab & serial & "001122334455_C00000001"})

        ' COM5's address has a registry key, so it is named Headset. COM7's address has none, so
        ' its name is empty. The last row has no (COMn), so its port is empty. COM6, the rows
        ' outside BTHENUM, and the row whose ClassGuid differs from ports are expected to be
        ' dropped.
        Assert.Equal({"COM5 = Headset", "COM7 = ", " = Headset"}, GetBluetoothPorts())
    End Sub
End Class
