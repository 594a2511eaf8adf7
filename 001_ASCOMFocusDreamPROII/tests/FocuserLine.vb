''' <summary>
''' The focuser stand-in on the serial line stand-in (stubs/serial/line.sh), started from the
''' repository. Saw waits for a command that the stand-in answered; Temperature writes the
''' file that the stand-in reads.
''' </summary>
Public Class FocuserLine
    Implements IDisposable

    ''' <summary>
    ''' Taken from the script's first output line, dropping its first five characters.
    ''' </summary>
    Public ReadOnly Port As String
    Private ReadOnly log As New List(Of String)
    Private ReadOnly tempFile As String = Path.GetTempFileName()
    Private ReadOnly proc As Process

    Public Sub New(Optional ByVal sensor As Boolean = True)
        Dim root As String = Path.GetDirectoryName(GetType(FocuserLine).Assembly.Location)
        ' Walks up from the test assembly's folder to the first one containing stubs, which the
        ' script path and working directory are relative to.
        Do Until Directory.Exists(Path.Combine(root, "stubs"))
            root = Path.GetDirectoryName(root)
        Loop
        ' setsid gives the script its own process group, which Dispose signals as a whole; without
        ' a sensor the temperature file is not passed.
        proc = Process.Start(New ProcessStartInfo("setsid", "bash stubs/serial/line.sh focuser " & If(sensor, tempFile, "--no-sensor")) With {.UseShellExecute = False, .RedirectStandardOutput = True, .WorkingDirectory = root})
        Port = proc.StandardOutput.ReadLine().Substring(5)
        ' The background thread logs the first word of every later output line, and being a
        ' background thread it does not keep the test process alive.
        Dim reader As New Thread(Sub()
                                     Dim l As String = proc.StandardOutput.ReadLine()
                                     Do While l IsNot Nothing
                                         SyncLock log
                                             log.Add(l.Split(" "c)(0))
                                         End SyncLock
                                         l = proc.StandardOutput.ReadLine()
                                     Loop
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        ' Points the driver at this line, so a Focuser connected afterwards talks to it.
        My.Settings.CommPort = Port
    End Sub

    Public WriteOnly Property Temperature As Double
        Set(ByVal value As Double)
            ' Invariant culture writes -3.25 with a dot whatever the machine's locale.
            File.WriteAllText(tempFile, value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Set
    End Property

    Public Function Saw(ByVal command As String) As Boolean
        ' Polls 60 times at 50 ms, about 3 s. Matches whole first words only, and the log is never
        ' cleared, so a command seen earlier in the same line still counts.
        For i As Integer = 1 To 60
            SyncLock log
                If log.Contains(command) Then Return True
            End SyncLock
            Thread.Sleep(50)
        Next
        Return False
    End Function

    Public Shared Sub WaitStill(ByVal F As Focuser)
        ' No timeout; this blocks for as long as IsMoving stays true.
        Do While F.IsMoving
            Thread.Sleep(100)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' "-- -id" signals the whole process group started by setsid, then the script itself is
        ' awaited before its temperature file is deleted.
        Process.Start("kill", "-TERM -- -" & proc.Id).WaitForExit()
        proc.WaitForExit()
        File.Delete(tempFile)
    End Sub
End Class
