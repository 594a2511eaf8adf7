' Stand-in for the ASCOM Platform's libraries, which are not to be had here: only the types and
' members that Focuser.vb uses. Profile keeps the registrations in the registry (Mono's own
' registry under Linux).
Imports System.Collections
Imports Microsoft.Win32

Namespace ASCOM

    Public Class DriverException
        Inherits Exception
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class NotConnectedException
        Inherits DriverException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class InvalidOperationException
        Inherits DriverException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class MethodNotImplementedException
        Inherits DriverException
        Public Sub New(ByVal method As String)
            MyBase.New(method & " is not implemented in this driver.")
        End Sub
    End Class

    Public Class PropertyNotImplementedException
        Inherits DriverException
        Public Sub New(ByVal propertyName As String, ByVal accessorSet As Boolean)
            MyBase.New("Property " & propertyName & If(accessorSet, " write", " read") & " is not implemented in this driver.")
        End Sub
    End Class

End Namespace

Namespace ASCOM.DeviceInterface

    Public Interface IFocuserV2
        Sub SetupDialog()
        ReadOnly Property SupportedActions() As ArrayList
        Function Action(ByVal ActionName As String, ByVal ActionParameters As String) As String
        Sub CommandBlind(ByVal Command As String, Optional ByVal Raw As Boolean = False)
        Function CommandBool(ByVal Command As String, Optional ByVal Raw As Boolean = False) As Boolean
        Function CommandString(ByVal Command As String, Optional ByVal Raw As Boolean = False) As String
        Property Connected() As Boolean
        ReadOnly Property DriverVersion() As String
        ReadOnly Property InterfaceVersion() As Short
        ReadOnly Property Description() As String
        ReadOnly Property DriverInfo() As String
        ReadOnly Property Absolute() As Boolean
        Sub Halt()
        ReadOnly Property IsMoving() As Boolean
        Property Link() As Boolean
        ReadOnly Property MaxIncrement() As Integer
        ReadOnly Property MaxStep() As Integer
        Sub Move(ByVal Position As Integer)
        ReadOnly Property Name() As String
        ReadOnly Property Position() As Integer
        ReadOnly Property StepSize() As Double
        Property TempComp() As Boolean
        ReadOnly Property TempCompAvailable() As Boolean
        ReadOnly Property Temperature() As Double
        Sub Dispose()
    End Interface

End Namespace

Namespace ASCOM.Utilities

    ''' <summary>Driver registrations, kept under HKCU\Software\ASCOM\&lt;DeviceType&gt; Drivers.</summary>
    Public Class Profile
        Implements IDisposable

        Public Property DeviceType As String

        Private ReadOnly Property KeyName As String
            Get
                ' In the ASCOM Platform, Profile keeps registrations under HKEY_LOCAL_MACHINE;
                ' this stub uses the current user's hive instead, so registering needs no
                ' administrator rights.
                Return "Software\ASCOM\" & DeviceType & " Drivers"
            End Get
        End Property

        Public Sub Register(ByVal DriverID As String, ByVal DescriptiveName As String)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyName & "\" & DriverID)
                key.SetValue("", DescriptiveName)
            End Using
        End Sub

        Public Sub Unregister(ByVal DriverID As String)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyName)
                key.DeleteSubKeyTree(DriverID, False)
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
