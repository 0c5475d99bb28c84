''' <summary>
''' Shows a game controller's live readings and lists Bluetooth serial ports on a form. On load it
''' takes controller 0 and adds each port to lstPorts and to the forced log between matching
''' &gt;&gt; and &lt;&lt; markers. It then starts tmrController. Each tick refreshes the controller
''' state before the stick, trigger and button readings are put into lblReadings. The center button
''' calls centerSticks.
''' </summary>
Public Class frmMain
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        xb_Controller = XboxController.RetrieveController(0)

        wdb(">>Bluetooth ports", True)
        For Each port As String In GetBluetoothPorts()
            lstPorts.Items.Add(port)
            wdb(port, True)
        Next
        wdb("<<Bluetooth ports", True)

        tmrController.Start()
    End Sub

    Private Sub tmrController_Tick(sender As Object, e As EventArgs) Handles tmrController.Tick
        updateControllerState()

        lblReadings.Text = "Left stick X: " & leftStickXpercent() & "%" & vbCrLf &
            "Left stick Y: " & leftStickYpercent() & "%" & vbCrLf &
            "Right stick X: " & rightStickXpercent() & "%" & vbCrLf &
            "Right stick Y: " & rightStickYpercent() & "%" & vbCrLf &
            "Left trigger: " & leftTriggerPercent() & "%" & vbCrLf &
            "Right trigger: " & rightTriggerPercent() & "%" & vbCrLf &
            "Buttons: " & getButtonValue(xb_Controller)
    End Sub

    Private Sub btnCenterSticks_Click(sender As Object, e As EventArgs) Handles btnCenterSticks.Click
        centerSticks()
    End Sub
End Class
