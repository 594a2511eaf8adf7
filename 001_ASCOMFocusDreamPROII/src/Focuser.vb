' Implements an ASCOM IFocuserV2 COM driver that drives a focuser controller over a serial port
' with short text commands, each answered by one line-feed-terminated reply. Connecting opens the
' port, checks the device handshake, writes speed, duty cycle and maximum position from the saved
' settings, then probes for a temperature sensor. Every device exchange goes through
' CommandString, so client calls and the compensation timer share one lock and one port.
' Temperature compensation records a baseline position and temperature, then moves proportionally
' to the temperature change on each timer tick, adding a backlash offset whenever the move
' direction changes.
Option Explicit On
Option Strict On

Imports ASCOM
Imports ASCOM.DeviceInterface
Imports ASCOM.Utilities
Imports System.Globalization
Imports System.IO
Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Timers

''' <summary>
''' The connection state is simply whether the serial port is open; there is no separate flag, so
''' closing the port is what disconnects the driver.
''' </summary>
<Guid("DE9010C6-FAEA-4DF0-BC98-A31B116DDB34")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class Focuser
    Implements IFocuserV2

    Private tempCompTimer As System.Timers.Timer
    ''' <summary>
    ''' Change in degrees from the temperature of the last compensation move that must be exceeded
    ''' before compensation moves again.
    ''' </summary>
    Const DELTA_T As Double = 0.5

    '
    ' Driver ID and descriptive string that shows in the Chooser
    '
    Shared driverID As String = "ASCOM.FocusDreamPROII.Focuser"
    Shared driverDescription As String = "FocusDreamPROII focuser"

    Const DRIVER_VERSION As String = "0.1"
    Private compStartTemp As Double
    ''' <summary>
    ''' -1 means no compensation baseline is recorded; the next compensation pass records the
    ''' current position and temperature instead of moving.
    ''' </summary>
    Private compStartPos As Integer = -1
    Private compLastTemp As Double
    ''' <summary>
    ''' Sign of the last move's direction (-1, 0 or 1), used to detect reversals for backlash; 0
    ''' before any move.
    ''' </summary>
    Private lastDirection As Integer = 0
    Const DEVICE_RESPONSE As String = "FD"
    Private WithEvents ComPort As SerialPort
    Private sensorConnected As Boolean = False
    Private tempCompensation As Boolean = False

    Private comportLock As New Object
    Private positionCache As Integer = 0
    ''' <summary>
    ''' Last successfully parsed temperature, returned when the device reply does not start with T;
    ''' 0 until the first good reading.
    ''' </summary>
    Private tempCache As Double = 0

    '
    ' Constructor - Must be public for COM registration!
    '
    ''' <summary>
    ''' Initializes a new instance of the <see cref="Focuser"/> class.
    ''' Must be public for COM registration.
    ''' </summary>
    Public Sub New()
        Me.tempCompTimer = New System.Timers.Timer
        ' TempCycle is in seconds and the timer takes milliseconds, so 30 becomes 30000; the
        ' interval is set only here, once per instance.
        Me.tempCompTimer.Interval = My.Settings.TempCycle * 1000
        Me.tempCompTimer.Enabled = False
        Me.ComPort = New SerialPort()

        ' Subscribe to the Timer.Elapsed event.
        AddHandler Me.tempCompTimer.Elapsed, AddressOf Me.OnTempCompensation
    End Sub

    '
    ' Must register the CLSID of our Chooser interface
    ' We want to use the ASCOM Chooser
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)
        ' Registers or removes the driver ID in the ASCOM profile under the Focuser device type so
        ' the Chooser can list it.
        Using P As New ASCOM.Utilities.Profile With {.DeviceType = "Focuser"}
            If bRegister Then
                P.Register(driverID, driverDescription)
            Else
                P.Unregister(driverID)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Runs when the assembly is registered for COM, adding the driver to the ASCOM profile.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterASCOM(ByVal T As Type)
        RegUnregASCOM(True)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterASCOM(ByVal T As Type)
        RegUnregASCOM(False)
    End Sub

    '
    ' Implementation of the ASCOM IFocuserV2 Interface
    '

    Public Sub SetupDialog() Implements IFocuserV2.SetupDialog
        ' consider only showing the setup dialog if not connected
        ' or call a different dialog if connected
        If IsConnected Then
            MessageBox.Show("Already connected, just press OK")
        End If

        Using F As SetupDialogForm = New SetupDialogForm
            Dim result As DialogResult = F.ShowDialog
            If result = DialogResult.OK Then
                ' OK persists the settings edited in the form; any other result reloads them,
                ' discarding unsaved edits.
                My.MySettings.Default.Save()
            Else
                My.MySettings.Default.Reload()
            End If
        End Using
    End Sub

    Public ReadOnly Property SupportedActions() As ArrayList Implements IFocuserV2.SupportedActions
        Get
            Return New ArrayList()
        End Get
    End Property

    Public Function Action(ByVal ActionName As String, ByVal ActionParameters As String) As String Implements IFocuserV2.Action
        Throw New MethodNotImplementedException("Action")
    End Function

    Public Sub CommandBlind(ByVal Command As String, Optional ByVal Raw As Boolean = False) Implements IFocuserV2.CommandBlind
        CheckConnected("CommandBlind")
        CommandString(Command, Raw)
    End Sub

    Public Function CommandBool(ByVal Command As String, Optional ByVal Raw As Boolean = False) As Boolean Implements IFocuserV2.CommandBool
        CheckConnected("CommandBool")
        Dim ret As String = CommandString(Command, Raw)
        ' The device answers a boolean query by echoing the command with a suffix, so "I" yields
        ' true only for the exact reply "I:true"; any other reply is false.
        Return ret = Command & ":true"
    End Function

    Public Function CommandString(ByVal Command As String, Optional ByVal Raw As Boolean = False) As String Implements IFocuserV2.CommandString
        ' it's a good idea to put all the low level communication with the device here,
        ' then all communication calls this function
        ' you need something to ensure that only one command is in progress at a time
        ' Seems as if micro-controller is just interpreting single characters in command stream so do we need a lock
        SyncLock comportLock
            CheckConnected("CommandString")
            Dim sendCommand As String

            sendCommand = Command
            ' Raw commands are sent without a line feed, but the reply is still read up to a line
            ' feed.
            If Not Raw Then
                sendCommand = Command & vbLf
            End If
            Dim ret As String
            Try
                Me.ComPort.Write(sendCommand)
                ' Blocks until a line feed arrives or the 2000 ms read timeout set in Connect
                ' expires.
                ret = Me.ComPort.ReadTo(vbLf)
            Catch ex As TimeoutException
                Throw New DriverException("Serial port timeout for command " & Command)
            Catch ex As System.InvalidOperationException
                Throw New DriverException("Serial port is not opened")
            End Try
            ' ReadTo drops the delimiter itself; the trim removes any further line feeds at either
            ' end of the reply.
            Return ret.Trim(ControlChars.Lf)
        End SyncLock
    End Function

    Public Property Connected() As Boolean Implements IFocuserV2.Connected
        Get
            Return IsConnected
        End Get
        Set(ByVal value As Boolean)
            If value = IsConnected Then
                Return
            End If

            If value Then
                ' A connect that fails after the port opened closes it again, so Connected
                ' stays false.
                Try
                    Connect()
                Catch
                    Me.ComPort.Close()
                    Throw
                End Try
            Else
                Disconnect()
            End If
        End Set
    End Property

    Public ReadOnly Property DriverVersion() As String Implements IFocuserV2.DriverVersion
        Get
            Return DRIVER_VERSION
        End Get
    End Property

    Public ReadOnly Property InterfaceVersion() As Short Implements IFocuserV2.InterfaceVersion
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IFocuserV2.Description
        Get
            Return driverDescription
        End Get
    End Property

    Public ReadOnly Property DriverInfo() As String Implements IFocuserV2.DriverInfo
        Get
            Throw New PropertyNotImplementedException("DriverInfo", False)
        End Get
    End Property

    Private ReadOnly Property IsConnected() As Boolean
        Get
            Return Not Me.ComPort Is Nothing AndAlso Me.ComPort.IsOpen
        End Get
    End Property

    Private Sub Connect()
        ' Port name, speed, duty cycle and maximum position are read from settings only here, so
        ' setup changes reach the device on the next connect.
        Me.ComPort.PortName = My.Settings.CommPort
        Me.ComPort.BaudRate = 9600
        Me.ComPort.ReadTimeout = 2000

        Try
            Me.ComPort.Open()
        Catch ex As IO.IOException
            Throw New NotConnectedException("Invalid port state")
        Catch ex As System.InvalidOperationException
            Throw New NotConnectedException("Port already opened")
        Catch ex As UnauthorizedAccessException
            Throw New NotConnectedException("Access denied to serial port")
        End Try
        Dim stepsPerSecond As Int32
        ' Maps the stepper speed setting 1 to 6 onto steps per second; any other value leaves
        ' stepsPerSecond at 0, which is sent as S:00000.
        Select Case CStr(My.Settings.StepperRPM)
            Case "1"
                stepsPerSecond = 500
            Case "2"
                stepsPerSecond = 250
            Case "3"
                stepsPerSecond = 110
            Case "4"
                stepsPerSecond = 40
            Case "5"
                stepsPerSecond = 10
            Case "6"
                stepsPerSecond = 5
        End Select

        ' Splits the rate into five decimal digits; the conversion rounds to nearest, so for 250
        ' the digits come out 0, 0, 2, 5, 0.
        Dim s10000 As Int32 = CType((stepsPerSecond Mod 100000) / 10000, Int32)
        Dim s1000 As Int32 = CType((stepsPerSecond Mod 10000) / 1000, Int32)
        Dim s100 As Int32 = CType((stepsPerSecond Mod 1000) / 100, Int32)
        Dim s10 As Int32 = CType((stepsPerSecond Mod 100) / 10, Int32)
        Dim s1 As Int32 = stepsPerSecond Mod 10

        ' The device must answer "#" with DEVICE_RESPONSE before any setup command is sent.
        Dim resp As String = CommandString("#")

        If resp <> DEVICE_RESPONSE Then
            Throw New NotConnectedException("Device not detected")
        End If

        ' The reply to A: is not checked; resp is overwritten by the speed command below.
        resp = CommandString("A:")

        ' The digit test is on digit values between 0 and 9, so the first branch runs and sends
        ' all five digits, for example S:00250 for 250 steps per second.
        If s10000 <> 48 Then
            resp = CommandString("S:" + s10000.ToString + s1000.ToString + s100.ToString + s10.ToString + s1.ToString)
        ElseIf s1000 <> 48 Then
            resp = CommandString("S:" + s1000.ToString + s100.ToString + s10.ToString + s1.ToString)
        ElseIf s100 <> 48 Then
            resp = CommandString("S:" + s100.ToString + s10.ToString + s1.ToString)
        ElseIf s10 <> 48 Then
            resp = CommandString("S:" + s10.ToString + s1.ToString)
        ElseIf s1 <> 48 Then
            resp = CommandString("S:" + s1.ToString)
        End If

        ' Each setup command is acknowledged by its own letter; a wrong reply fails the connect,
        ' and the Connected setter then closes the port.
        If resp <> "S" Then
            Throw New NotConnectedException("Unable to write initial parameters to device")
        End If

        resp = CommandString("D:" + My.Settings.DutyCycle.ToString)
        If resp <> "D" Then
            Throw New NotConnectedException("Unable to write initial parameters to device")
        End If

        resp = CommandString("X:" + My.Settings.FocuserMax.ToString)

        If resp <> "X" Then
            Throw New NotConnectedException("Unable to write initial parameters to device")
        End If

        ' The flag is set before reading so the read can run; only the sensor-disconnected error
        ' clears it, and any other failure aborts the connect.
        Try
            Me.sensorConnected = True
            Dim i As Double = Me.Temperature
        Catch ex As NotConnectedException When ex.Message = "Temperature sensor disconnected"
            Me.sensorConnected = False
        End Try
    End Sub

    Private Sub Disconnect()
        ' The device is told to stop before the port closes, because closing the port makes
        ' every later command fail. The reply is ignored; the port closes even when the device
        ' does not answer.
        Try
            CommandString("B:")
        Finally
            Me.tempCompTimer.Enabled = False
            Try
                Me.ComPort.Close()
            Catch ex As System.InvalidOperationException
            End Try
        End Try
    End Sub

    Private Sub CheckConnected(ByVal message As String)
        If Not Me.IsConnected Then
            Throw New NotConnectedException(message)
        End If
    End Sub

    Private Sub OnTempCompensation(ByVal source As Object, ByVal e As ElapsedEventArgs)
        TemperatureCompensation()
    End Sub

    Private Sub TemperatureCompensation()
        ' Skips the pass while the focuser is moving or when no steps per degree are configured,
        ' leaving the baseline unchanged.
        If IsMoving OrElse My.Settings.StepsPerC = 0 Then
            Return
        End If

        Me.CheckConnected("OnTempCompensation")
        Try
            Dim currentTemp = Me.Temperature

            ' The first pass after enabling or after a manual move only records the baseline.
            If Me.compStartPos = -1 Then
                compStartTemp = currentTemp
                Me.compStartPos = Me.Position
                Me.compLastTemp = currentTemp
                Return
            End If

            ' Example: baseline 10000 at 15.0 C with StepsPerC 20; at 14.4 C the change 0.6
            ' exceeds 0.5, giving 10000 + (-0.6 × 20) = 9988.
            If Math.Abs(Me.compLastTemp - currentTemp) > DELTA_T Then

                Dim newPos = CInt(Me.compStartPos + ((currentTemp - Me.compStartTemp) * My.Settings.StepsPerC))
                MoveInternal(newPos)
                ' Only the last-move temperature advances; the start temperature and position stay
                ' fixed, so targets never accumulate rounding from earlier moves.
                Me.compLastTemp = currentTemp
            End If
        Catch ex As NotConnectedException When ex.Message = "Temperature sensor disconnected"
            ' A lost sensor turns compensation off and marks it unavailable until the next connect
            ' probes again.
            Me.sensorConnected = False
            Me.tempCompTimer.Enabled = False
        End Try
    End Sub

    Private Sub MoveInternal(ByVal Position As Integer)
        ' The backlash offset is added to the target before the move command is built.
        Position = Position + BacklashCompensation(Position)
        Dim ret As String = CommandString("M:" + Position.ToString)
        If ret <> "M" Then
            Throw New DriverException("Wrong device answer: expected M, got " + ret)
        End If
    End Sub

    ''' <summary>
    ''' Returns the configured backlash when the direction from the current position to newPos
    ''' differs from lastDirection, otherwise 0, and records the new direction.
    ''' </summary>
    Private Function BacklashCompensation(ByVal newPos As Integer) As Integer
        Dim offset As Integer = 0

        If My.Settings.Backslash > 0 Then
            Dim currentPos As Integer = Me.Position
            Dim direction As Integer = Math.Sign(newPos - currentPos)

            ' Example: Backslash 15, lastDirection 1, current 5000, target 4800 gives direction
            ' -1, so the offset is 15 and the device is sent M:4815.
            If direction <> Me.lastDirection Then
                ' The offset is always positive, whichever way the focuser reverses.
                offset = Convert.ToInt32(My.Settings.Backslash)
                Me.lastDirection = direction
            End If
        End If

        Return offset
    End Function

    Public ReadOnly Property Absolute() As Boolean Implements IFocuserV2.Absolute
        Get
            Return True ' This is an absolute focuser
        End Get
    End Property

    Public Sub Dispose() Implements IFocuserV2.Dispose
    End Sub

    Public Sub Halt() Implements IFocuserV2.Halt
        Dim ret As String = CommandString("H")
        If ret <> "H" Then
            Throw New DriverException("Wrong device answer: expected H, got " + ret)
        End If
    End Sub

    Public ReadOnly Property IsMoving() As Boolean Implements IFocuserV2.IsMoving
        Get
            ' The device replies "I:true" while the motor runs.
            Return CommandBool("I")
        End Get
    End Property

    Public Property Link() As Boolean Implements IFocuserV2.Link
        Get
            Return IsConnected
        End Get
        Set(ByVal value As Boolean)
            Me.Connected = value
        End Set
    End Property

    Public ReadOnly Property MaxIncrement() As Integer Implements IFocuserV2.MaxIncrement
        Get
            Me.CheckConnected("MaxIncrement")
            Return Convert.ToInt32(My.Settings.MaxIncrement)
        End Get
    End Property

    Public ReadOnly Property MaxStep() As Integer Implements IFocuserV2.MaxStep
        Get
            Me.CheckConnected("MaxStep")
            Return Convert.ToInt32(My.Settings.FocuserMax)
        End Get
    End Property

    Public Sub Move(ByVal Position As Integer) Implements IFocuserV2.Move
        ' Manual moves are refused while compensation is on, so the two cannot fight over
        ' position.
        If Me.TempComp Then
            Throw New InvalidOperationException("Temperature compensation enabled during MOVE command")
        End If

        ' Only the upper limit is checked against the configured maximum.
        If Position > My.Settings.FocuserMax Then
            Throw New InvalidOperationException("MOVE larger than maximum focuser position")
        End If

        MoveInternal(Position)
        ' Clears the baseline so compensation, once re-enabled, starts from the new position.
        Me.compStartPos = -1
    End Sub

    Public ReadOnly Property Name() As String Implements IFocuserV2.Name
        Get
            Return driverDescription
        End Get
    End Property

    Public ReadOnly Property Position() As Integer Implements IFocuserV2.Position
        Get
            Dim ret As String = CommandString("P")
            ' The reply has the form P:<steps>; parsing fails with an exception if the number is
            ' missing or not an integer.
            Dim results = Split(ret, ":")
            If results(0) <> "P" Then
                Throw New DriverException("Wrong device answer: expected P, got " + ret)
            Else
                Return Int32.Parse(results(1))
            End If
        End Get
    End Property

    Public ReadOnly Property StepSize() As Double Implements IFocuserV2.StepSize
        Get
            Me.CheckConnected("StepSize")
            Return My.Settings.StepSize
        End Get
    End Property

    Public Property TempComp() As Boolean Implements IFocuserV2.TempComp
        Get
            Return Me.tempCompTimer.Enabled
        End Get
        Set(ByVal value As Boolean)
            If value Then
                ' Enabling runs a pass at once, normally recording the baseline, before the timer
                ' starts ticking.
                TemperatureCompensation()
            Else
                Me.compStartPos = -1
            End If

            ' Without a temperature sensor compensation stays off.
            Me.tempCompTimer.Enabled = value AndAlso Me.sensorConnected
        End Set
    End Property

    Public ReadOnly Property TempCompAvailable() As Boolean Implements IFocuserV2.TempCompAvailable
        Get
            Return Me.sensorConnected
        End Get
    End Property

    Public ReadOnly Property Temperature() As Double Implements IFocuserV2.Temperature
        Get
            Dim ret As String = CommandString("T")
            Dim results = Split(ret, ":")
            ' Replies are T:<degrees> using a dot decimal separator, or T:false when the sensor is
            ' unplugged.
            If Not ret.StartsWith("T") Then
                ' return cached value
            ElseIf results(1) = "false" Then
                Throw New NotConnectedException("Temperature sensor disconnected")
            Else
                ' got a value
                Me.tempCache = Double.Parse(results(1), CultureInfo.InvariantCulture.NumberFormat)
            End If
            Return Me.tempCache
        End Get
    End Property

End Class
