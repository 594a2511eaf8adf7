''' <summary>Focuser against the focuser stand-in: each feature, then the rules it rests on.</summary>
Public Class FocuserTests

    Public Sub New()
        ' xUnit builds a new instance for each test, so every test starts from default settings.
        My.Settings.Reset()
    End Sub

    Private Shared Function Connected() As Focuser
        Dim F As New Focuser
        F.Connected = True
        Return F
    End Function

    <Fact>
    Public Sub RegisterAndUnregisterRecordTheDriver()
        ' The stub Profile writes under the current user's hive, so the test reads the same key
        ' and checks its default value.
        Const key As String = "Software\ASCOM\Focuser Drivers\ASCOM.FocusDreamPROII.Focuser"
        Focuser.RegisterASCOM(GetType(Focuser))
        Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(key)
            Assert.Equal("FocusDreamPROII focuser", k.GetValue(""))
        End Using
        Focuser.UnregisterASCOM(GetType(Focuser))
        ' OpenSubKey gives Nothing once the driver's subkey tree is deleted.
        Assert.Null(Registry.CurrentUser.OpenSubKey(key))
    End Sub

    ''' <summary>Types into the open dialog's box and closes it with the given button.</summary>
    Private Shared Sub SetupWith(ByVal box As String, ByVal text As String, ByVal button As String)
        ' A Forms timer ticks on this thread's message loop, which keeps running inside the modal
        ' dialog, so the handler can reach the dialog while SetupDialog blocks.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   For Each form As Form In Application.OpenForms
                                       If TypeOf form Is SetupDialogForm Then
                                           ' Stopped first so that no later tick acts again while
                                           ' the form closes.
                                           timer.Stop()
                                           ' The search is recursive because the boxes sit inside
                                           ' the TableLayoutPanel.
                                           form.Controls.Find(box, True)(0).Text = text
                                           CType(If(button = "OK", form.AcceptButton, form.CancelButton), Button).PerformClick()
                                           Exit For
                                       End If
                                   Next
                               End Sub
        timer.Start()
        Call New Focuser().SetupDialog()
        timer.Dispose()
    End Sub

    <Fact>
    Public Sub SetupDialogOkSavesAndCancelReloads()
        SetupWith("TempCycle", "7", "OK")
        ' Reload rereads the saved store, so 7 proves that OK persisted the value and did not only
        ' keep it in memory.
        My.Settings.Reload()
        Assert.Equal(7D, My.Settings.TempCycle)
        SetupWith("TempCycle", "9", "Cancel")
        ' The binding had already written 9, and Cancel's reload brought back the saved 7.
        Assert.Equal(7D, My.Settings.TempCycle)
        My.Settings.Reset()
    End Sub

    <Fact>
    Public Sub ConnectHandshakesAndDisconnectStopsTheDevice()
        Using line As New FocuserLine()
            Dim F As Focuser = Connected()
            Assert.True(F.Link)
            ' Defaults are in force here: X:10000 matches FocuserMax 10000, the same value MaxStep
            ' reports later.
            For Each command As String In {"#", "A:", "S:00010", "D:0", "X:10000", "T"}
                Assert.True(line.Saw(command), command)
            Next
            ' Link works as Connected does; clearing it sends B: to the device.
            F.Link = False
            Assert.True(line.Saw("B:"))
            Assert.False(F.Connected)
            ' A device that stops answering fails the disconnect and the next connect; both close the port.
            F.Connected = True
            ' SIGSTOP freezes the device script, so it stops answering while the port stays open;
            ' the Finally resumes it, so Dispose and later tests find it running.
            Process.Start("pkill", "-STOP -f focuser.py").WaitForExit()
            Try
                Assert.Throws(Of DriverException)(Sub() F.Connected = False)
                Assert.False(F.Connected)
                Assert.Throws(Of DriverException)(Sub() F.Connected = True)
                Assert.False(F.Connected)
            Finally
                Process.Start("pkill", "-CONT -f focuser.py").WaitForExit()
            End Try
            DirectCast(F, DeviceInterface.IFocuserV2).Dispose()
        End Using
        My.Settings.CommPort = "/dev/ttyUSB-none"
        ' With a port name that does not exist, the connect fails with NotConnectedException.
        Assert.Throws(Of NotConnectedException)(Sub() Connected())
    End Sub

    <Fact>
    Public Sub MoveAddsBacklashOnlyWhenTheDirectionChanges()
        ' Backlash of 20: the first move is sent as M:1020, the move on to 2000 goes unpadded, the
        ' reversal to 1500 is sent as M:1520, and Position then reports 1520.
        My.Settings.Backslash = 20
        Using line As New FocuserLine()
            Dim F As Focuser = Connected()
            For Each target As Integer In {1000, 2000, 1500}
                F.Move(target)
                FocuserLine.WaitStill(F)
            Next
            Assert.True(line.Saw("M:1020"))
            Assert.True(line.Saw("M:2000"))
            Assert.True(line.Saw("M:1520"))
            Assert.Equal(1520, F.Position)
        End Using
    End Sub

    <Fact>
    Public Sub MoveIsRefusedAboveFocuserMaxAndDuringCompensation()
        Using line As New FocuserLine()
            Dim F As Focuser = Connected()
            ' 10001 is one step past the default FocuserMax of 10000.
            Assert.Throws(Of InvalidOperationException)(Sub() F.Move(10001))
            My.Settings.StepsPerC = 1
            F.TempComp = True
            Assert.Throws(Of InvalidOperationException)(Sub() F.Move(100))
            ' Confirms the refused move never reached the device.
            Assert.False(line.Saw("M:100"))
        End Using
    End Sub

    <Fact>
    Public Sub HaltStopsTheTravel()
        Using line As New FocuserLine()
            Dim F As Focuser = Connected()
            F.Move(8000)
            ' Moving to 8000 is long enough to still be in progress after 300 ms; the second
            ' reading 300 ms after Halt proves the position no longer changes.
            Thread.Sleep(300)
            Assert.True(F.IsMoving)
            F.Halt()
            Assert.False(F.IsMoving)
            Dim stopped As Integer = F.Position
            Assert.InRange(stopped, 1, 7999)
            Thread.Sleep(300)
            Assert.Equal(stopped, F.Position)
        End Using
    End Sub

    <Fact>
    Public Sub TemperatureIsReadAndMissingSensorIsReported()
        Using line As New FocuserLine()
            ' Written before connecting, so the first reading sees the value.
            line.Temperature = -3.25
            Dim F As Focuser = Connected()
            Assert.True(F.TempCompAvailable)
            Assert.Equal(-3.25, F.Temperature)
        End Using
        Using line As New FocuserLine(sensor:=False)
            Dim F As Focuser = Connected()
            Assert.False(F.TempCompAvailable)
            Assert.Throws(Of NotConnectedException)(Function() F.Temperature)
        End Using
    End Sub

    <Fact>
    Public Sub CompensationMovesFromTheBaselineEveryTempCycle()
        ' Baseline 10 at enabling and -30 steps per degree: 10.3 gives -9 steps and no move; 11.2
        ' gives -36, so 5000 becomes 4964; 12.3 gives -69, so 4931, measured from 5000 and not
        ' from 4964.
        My.Settings.TempCycle = 1
        My.Settings.StepsPerC = -30
        Using line As New FocuserLine()
            line.Temperature = 10
            Dim F As Focuser = Connected()
            F.Move(5000)
            FocuserLine.WaitStill(F)
            F.TempComp = True
            line.Temperature = 10.3
            Thread.Sleep(1500)
            Assert.Equal(5000, F.Position)
            line.Temperature = 11.2
            Assert.True(line.Saw("M:4964"))
            line.Temperature = 12.3
            Thread.Sleep(1500)
            Assert.True(line.Saw("M:4931"))
            F.TempComp = False
            line.Temperature = 20
            Thread.Sleep(1500)
            ' With compensation off, 20 would have given -300 steps (M:4700), which must not
            ' appear.
            Assert.False(line.Saw("M:4700"))
        End Using
    End Sub

    <Fact>
    Public Sub RawCommandsReachTheDevice()
        Using line As New FocuserLine()
            Dim F As Focuser = Connected()
            ' The raw reply comes back unchanged; P:0 is the position right after connect.
            Assert.Equal("P:0", F.CommandString("P"))
            Assert.False(F.CommandBool("I"))
            F.CommandBlind("A:")
            Assert.True(line.Saw("A:"))
            F.Connected = False
            ' Raw commands are refused once disconnected.
            Assert.Throws(Of NotConnectedException)(Sub() F.CommandBlind("A:"))
        End Using
    End Sub

    <Fact>
    Public Sub DriverFactsComeFromTheSettings()
        My.Settings.MaxIncrement = 250
        My.Settings.StepSize = 4.5
        Using line As New FocuserLine()
            Dim F As Focuser = Connected()
            Assert.Equal({"FocusDreamPROII focuser", "FocusDreamPROII focuser", "0.1"}, {F.Name, F.Description, F.DriverVersion})
            Assert.Equal(2S, F.InterfaceVersion)
            Assert.True(F.Absolute)
            Assert.Empty(F.SupportedActions)
            Assert.Equal(10000, F.MaxStep)
            Assert.Equal(250, F.MaxIncrement)
            Assert.Equal(4.5, F.StepSize)
            ' DriverInfo and Action throw even while connected, which fits the empty
            ' SupportedActions.
            Assert.Throws(Of PropertyNotImplementedException)(Function() F.DriverInfo)
            Assert.Throws(Of MethodNotImplementedException)(Function() F.Action("a", ""))
        End Using
    End Sub

    <Theory>
    <InlineData(2, "S:00250")>
    <InlineData(7, "S:00000")>
    Public Sub StepperRpmSetsTheStepRate(ByVal rpm As Integer, ByVal sent As String)
        ' StepperRPM becomes the S: value sent during the handshake: 2 sends S:00250 and 7 sends
        ' S:00000.
        My.Settings.StepperRPM = rpm
        Using line As New FocuserLine()
            Connected()
            Assert.True(line.Saw(sent))
        End Using
    End Sub
End Class
