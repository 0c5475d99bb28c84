' Reads an XInput controller held in xb_Controller and turns its raw readings into calibrated
' values. updateControllerState refreshes the snapshot that every stick, trigger and centering
' routine reads, so xb_Controller must be assigned before any of them runs. Stick values pass from
' the raw axis through a calibration offset and weighedValue, then through a deadzone into a
' percentage. centerSticks sets those offsets; until it runs they are zero. The module also packs
' buttons into a bit mask, writes indented debug lines to log.txt, and lists COM ports bound to
' paired Bluetooth devices through WMI and the registry.
Imports J2i.Net.XInputWrapper
Imports Microsoft.Win32
Imports System.Management
Imports System.Text.RegularExpressions

Module modOne
    ''' <summary>
    ''' At 0, wdb writes only when called with Force set; at 1 it logs every call.
    ''' </summary>
    Private debugMode As Integer = 0
    ''' <summary>
    ''' Current nesting depth for wdb, kept between calls and never below zero.
    ''' </summary>
    Private numToIndent As Integer
    Public logFile As String = Application.StartupPath & "\log.txt"
    Public xb_Controller As XboxController
    ''' <summary>
    ''' Compared with the offset-corrected, reweighted value, so 1000 cuts off about 3% of the 32767
    ''' range on each side.
    ''' </summary>
    Public leftStickDeadzone As Long = 1000
    Public rightStickDeadzone As Long = 1000
    ''' <summary>
    ''' Added to the raw axis reading; centerSticks sets each one to the negated resting reading of
    ''' its axis.
    ''' </summary>
    Public leftStickXoffset As Integer
    Public leftStickYoffset As Integer
    Public rightStickXoffset As Integer
    Public rightStickYoffset As Integer
    Public Sub updateControllerState()
        xb_Controller.UpdateState()
    End Sub
    Public Function leftStickXpercent() As Integer
        Dim lsX As Integer = leftStickXvalue()
        Dim retValue As Integer = 0
        If Math.Abs(lsX) > leftStickDeadzone Then
            ' The comparison is strictly greater, so a value of exactly 1000 still reads 0; 16384
            ' gives 16384/32767*100 = 50.0015, rounded to 50.
            retValue = Math.Round((lsX / 32767) * 100)
        End If
        Return retValue
    End Function
    Public Function leftStickYpercent() As Integer
        Dim lsY As Integer = leftStickYvalue()
        Dim retValue As Integer = 0
        If Math.Abs(lsY) > leftStickDeadzone Then
            retValue = Math.Round((lsY / 32767) * 100)
        End If
        Return retValue
    End Function
    Public Function rightStickXpercent() As Integer
        Dim rsX As Integer = rightStickXvalue()
        Dim retValue As Integer = 0
        If Math.Abs(rsX) > rightStickDeadzone Then
            retValue = Math.Round((rsX / 32767) * 100)
        End If
        Return retValue
    End Function
    Public Function rightStickYpercent() As Integer
        Dim rsY As Integer = rightStickYvalue()
        Dim retValue As Integer = 0
        If Math.Abs(rsY) > rightStickDeadzone Then
            retValue = Math.Round((rsY / 32767) * 100)
        End If
        Return retValue
    End Function
    Public Function leftStickXvalue() As Integer
        ' The sum is held as Integer, so an offset can push it past the 16-bit axis range without
        ' overflowing.
        Dim retValue As Integer = xb_Controller.LeftThumbStick.X + leftStickXoffset
        retValue = weighedValue(retValue, 32767, leftStickXoffset)
        Return retValue
    End Function
    Public Function leftStickYvalue() As Integer
        Dim retValue As Integer = xb_Controller.LeftThumbStick.Y + leftStickYoffset
        retValue = weighedValue(retValue, 32767, leftStickYoffset)
        Return retValue
    End Function
    Public Function rightStickXvalue() As Integer
        Dim retValue As Integer = xb_Controller.RightThumbStick.X + rightStickXoffset
        retValue = weighedValue(retValue, 32767, rightStickXoffset)
        Return retValue
    End Function
    Public Function rightStickYvalue() As Integer
        Dim retValue As Integer = xb_Controller.RightThumbStick.Y + rightStickYoffset
        retValue = weighedValue(retValue, 32767, rightStickYoffset)
        Return retValue
    End Function
    ''' <summary>
    ''' Rescales an offset-shifted value so each side still reaches maxValue. With offset 1000, a
    ''' full push gives 33767, which scales by 32767/33767 back to 32767. On the negative side the
    ''' span is 32767 - 1000 = 31767, so -31768 maps to about -32768.
    ''' </summary>
    Private Function weighedValue(inputValue As Integer, maxValue As Integer, offsetValue As Integer) As Integer
        Dim retValue As Integer = 0
        Dim weighedPercentage As Double = 0
        Dim weighedMax As Integer = 0

        If inputValue < 0 Then
            weighedMax = maxValue - offsetValue
        Else
            weighedMax = maxValue + offsetValue
        End If

        ' weighedMax is zero only when the offset equals plus or minus maxValue; the result is
        ' then 0.
        If weighedMax <> 0 Then
            weighedPercentage = Math.Abs(inputValue) / Math.Abs(weighedMax)
            retValue = Math.Round(maxValue * weighedPercentage)
        End If

        ' The ratio was taken on absolute values, so the sign is restored here.
        If inputValue < 0 Then
            retValue = 0 - retValue
        End If

        Return retValue
    End Function


    ''' <summary>
    ''' Each button adds a distinct power of two in the layout of the XInput gamepad button word, so
    ''' the sum acts as a bitwise OR. For example, A with Start gives 4096 + 16 = 4112.
    ''' </summary>
    Public Function getButtonValue(ByRef thisController As XboxController) As Integer
        Dim retValue As Integer = 0

        If thisController.IsAPressed Then
            retValue += 4096
        End If
        If thisController.IsBPressed Then
            retValue += 8192
        End If
        If thisController.IsXPressed Then
            retValue += 16384
        End If
        If thisController.IsYPressed Then
            retValue += 32768
        End If
        If thisController.IsDPadUpPressed Then
            retValue += 1
        End If
        If thisController.IsDPadDownPressed Then
            retValue += 2
        End If
        If thisController.IsDPadLeftPressed Then
            retValue += 4
        End If
        If thisController.IsDPadRightPressed Then
            retValue += 8
        End If
        If thisController.IsLeftShoulderPressed Then
            retValue += 256
        End If
        If thisController.IsRightShoulderPressed Then
            retValue += 512
        End If
        If thisController.IsLeftStickPressed Then
            retValue += 64
        End If
        If thisController.IsRightStickPressed Then
            retValue += 128
        End If
        If thisController.IsBackPressed Then
            retValue += 32
        End If
        If thisController.IsStartPressed Then
            retValue += 16
        End If

        Return retValue
    End Function
    Public Function leftTriggerPercent() As Integer
        Dim retValue As Integer = 0
        Dim triggerValue As Integer = xb_Controller.LeftTrigger

        ' Triggers run from 0 to 255; 128 gives 50.196, which the Integer assignment rounds to 50.
        retValue = triggerValue / 255 * 100

        Return retValue
    End Function
    Public Function rightTriggerPercent() As Integer
        Dim retValue As Integer = 0
        Dim triggerValue As Integer = xb_Controller.RightTrigger

        retValue = triggerValue / 255 * 100

        Return retValue
    End Function
    ''' <summary>
    ''' A "&gt;&gt;" prefix raises the depth before writing, and that line is indented one level
    ''' less, so it lines up with its parent. A "&lt;&lt;" prefix lowers the depth first, so the
    ''' closing line lines up with its opener. Example: "&gt;&gt;Start" at depth 0 is written with
    ''' no indent, the lines inside get "---", and "&lt;&lt;Start" returns to no indent.
    ''' </summary>
    Public Sub wdb(ByVal Text As String, Optional Force As Boolean = False)
        ' Any error, such as a locked log file, ends the call silently, and the line is lost.
        On Error GoTo ErrGoTo
        Dim Ind As Integer
        Dim IndStr As String
        Dim indChar As String = "---"

        If debugMode = 1 Or Force = True Then
            If Left(Text, 2) = ">>" Then
                numToIndent = numToIndent + 1
            End If
            If Left(Text, 2) = "<<" Then
                numToIndent = numToIndent - 1
            End If

            ' An unmatched "<<" would otherwise drive the depth negative.
            numToIndent = Math.Max(0, numToIndent)

            IndStr = ""
            If Left(Text, 2) <> ">>" Then
                For Ind = 1 To numToIndent
                    IndStr &= indChar
                Next Ind
            Else
                For Ind = 1 To numToIndent - 1
                    IndStr &= indChar
                Next
            End If

            ' Appends to the file, creating it when absent, and reopens it on every call.
            Dim sw As IO.StreamWriter = IO.File.AppendText(logFile)

            sw.WriteLine(Now() & vbTab & IndStr & vbTab & Text)
            sw.Close()
        End If

        Exit Sub
ErrGoTo:
    End Sub
    ''' <summary>
    ''' Returns entries of the form "COMn = device name" for ports whose device ID carries a nonzero
    ''' hex address.
    ''' </summary>
    Public Function GetBluetoothPorts() As String()
        ' Get Bluetooth name
        Dim comPortRegex As Text.RegularExpressions.Regex = New Regex("(COM\d+)")
        Dim ports As List(Of String) = New List(Of String)
        Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher("SELECT * FROM Win32_PnPEntity")
        Dim name As String
        Dim classname As String
        Dim deviceId As String

        Dim results As ManagementObjectCollection = searcher.Get()
        For Each queryObj As ManagementObject In results

            name = TryCast(queryObj("Name"), String)
            classname = TryCast(queryObj("ClassGuid"), String)
            deviceId = TryCast(queryObj("DeviceID"), String)

            ' String.Equals with InvariantCulture is case-sensitive, so the class GUID has to
            ' match in the lower case written here.
            If classname IsNot Nothing AndAlso deviceId IsNot Nothing AndAlso String.Equals(classname, "{4d36e978-e325-11ce-bfc1-08002be10318}", StringComparison.InvariantCulture) Then
                ' The fifth '&'-separated segment of the device ID, up to its first '_', is taken
                ' as the device address; shorter IDs are skipped.
                Dim parts() As String = deviceId.Split("&"c)
                Dim addressParts() As String
                Dim mac As String
                Dim comPortMatch As Match

                If parts.Length >= 5 Then
                    addressParts = parts(4).Split("_"c)
                    mac = addressParts(0)

                    comPortMatch = comPortRegex.Match(name)

                    Dim comPort As String = ""

                    ' When the device name holds no COMn, the entry starts with an empty port, as
                    ' " = name".
                    If comPortMatch.Success Then
                        comPort = comPortMatch.Groups(1).ToString()
                    End If

                    ' An all-zero address is skipped, so only ports that map to a remote device
                    ' are listed. A fifth part that is no hex address, as on a port that is not
                    ' Bluetooth, is skipped too.
                    Dim macValue As ULong
                    If ULong.TryParse(mac, Globalization.NumberStyles.AllowHexSpecifier, Nothing, macValue) AndAlso macValue > 0 Then

                        ' Returns an empty string when the registry holds no entry for this
                        ' address.
                        Dim deviceName As String = GetBluetoothRegistryName(mac)
                        ports.Add(comPort & " = " & deviceName.Trim())
                    End If
                End If
            End If
        Next
        ' Releases the WMI objects once enumeration ends.
        results.Dispose()
        searcher.Dispose()

        Return ports.ToArray()
    End Function
    Private Function GetBluetoothRegistryName(address As String) As String
        Dim retVal As String = ""

        Dim path = "SYSTEM\CurrentControlSet\Services\BTHPORT\Parameters\Devices"
        Dim subkey As String = String.Format("{0}\{1}", path, address)

        ' OpenSubKey gives Nothing for a missing key, and Using closes the key when it is found.
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(subkey)

            If key IsNot Nothing Then
                ' TryCast yields Nothing when Name is absent or not a binary value, leaving the
                ' result empty.
                Dim nameBytes As Byte() = TryCast(key.GetValue("Name"), Byte())

                If nameBytes IsNot Nothing Then
                    ' Decoded as ASCII, so bytes above 127 become '?'.
                    retVal = System.Text.Encoding.ASCII.GetString(nameBytes)
                End If
            End If
        End Using

        Return retVal.Trim
    End Function

    ''' <summary>
    ''' Call this after updateControllerState while both sticks rest, so that the current position
    ''' reads as zero. Example: a left X at rest of -1200 gives an offset of 1200. Negating -32768
    ''' gives 32768, which still fits in Integer.
    ''' </summary>
    Public Sub centerSticks()
        leftStickXoffset = 0 - xb_Controller.LeftThumbStick.X
        leftStickYoffset = 0 - xb_Controller.LeftThumbStick.Y

        rightStickXoffset = 0 - xb_Controller.RightThumbStick.X
        rightStickYoffset = 0 - xb_Controller.RightThumbStick.Y
    End Sub
End Module
