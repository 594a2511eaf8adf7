' The host's part: creates the driver's Focuser and calls it for each command typed on stdin.
Module Example

    ''' <summary>
    ''' The setup command opens a Windows Forms dialog, and Windows Forms expects to run on a
    ''' single-threaded apartment thread.
    ''' </summary>
    <STAThread>
    Sub Main()
        Console.WriteLine("commands: register, unregister, setup, connect, disconnect, move N, position, moving, halt," &
                          " temperature, tempcomp on|off, blind|bool|string TEXT, info")
        ' One Focuser serves the whole session, so a connection made by one command stays open for
        ' the commands after it until disconnect or the end of input.
        Dim F As New Focuser
        Dim line As String = Console.ReadLine()
        ' ReadLine gives Nothing only at the end of input, so the loop runs until stdin closes.
        Do While line IsNot Nothing
            ' Splitting into at most two parts keeps everything after the first space as one
            ' argument, so "blind A: 1" gives "blind" and "A: 1"; an empty line gives "" and falls
            ' to unknown command.
            Dim words As String() = line.Trim().Split(New Char() {" "c}, 2)
            Dim arg As String = If(words.Length > 1, words(1), "")
            Try
                Select Case words(0)
                    ' Registration is shared and takes the type, so it needs neither an instance
                    ' nor a connection.
                    Case "register" : Focuser.RegisterASCOM(GetType(Focuser)) : Console.WriteLine("registered")
                    Case "unregister" : Focuser.UnregisterASCOM(GetType(Focuser)) : Console.WriteLine("unregistered")
                    Case "setup" : F.SetupDialog() : Console.WriteLine("setup closed")
                    Case "connect" : F.Connected = True : Console.WriteLine("connected: " & F.Connected & ", sensor: " & F.TempCompAvailable)
                    Case "disconnect" : F.Connected = False : Console.WriteLine("connected: " & F.Connected)
                    ' CInt throws on a missing or non-numeric argument, which the Catch prints;
                    ' Move returns while the focuser is still travelling, so use "moving" or
                    ' "position" to follow it.
                    Case "move" : F.Move(CInt(arg)) : Console.WriteLine("moving to " & arg)
                    Case "position" : Console.WriteLine(F.Position)
                    Case "moving" : Console.WriteLine(F.IsMoving)
                    Case "halt" : F.Halt() : Console.WriteLine("halted")
                    Case "temperature" : Console.WriteLine(F.Temperature)
                    ' Only the exact text "on" enables compensation; anything else, "On" included,
                    ' disables it.
                    Case "tempcomp" : F.TempComp = (arg = "on") : Console.WriteLine("tempcomp: " & F.TempComp)
                    Case "blind" : F.CommandBlind(arg) : Console.WriteLine("sent")
                    Case "bool" : Console.WriteLine(F.CommandBool(arg))
                    Case "string" : Console.WriteLine(F.CommandString(arg))
                    Case "info"
                        Console.WriteLine("Name: " & F.Name & vbLf & "Description: " & F.Description & vbLf &
                                          "DriverVersion: " & F.DriverVersion & vbLf & "InterfaceVersion: " & F.InterfaceVersion & vbLf &
                                          "Absolute: " & F.Absolute & vbLf & "SupportedActions: " & F.SupportedActions.Count)
                        Console.WriteLine("MaxStep: " & F.MaxStep & vbLf & "MaxIncrement: " & F.MaxIncrement & vbLf & "StepSize: " & F.StepSize)
                        Console.WriteLine("DriverInfo: " & F.DriverInfo)
                    Case Else : Console.WriteLine("unknown command: " & words(0))
                End Select
            Catch ex As Exception
                ' Driver errors such as NotConnectedException are printed with their type name and
                ' the loop goes on to the next command.
                Console.WriteLine(ex.GetType().Name & ": " & ex.Message)
            End Try
            line = Console.ReadLine()
        Loop
        F.Dispose()
    End Sub

End Module
