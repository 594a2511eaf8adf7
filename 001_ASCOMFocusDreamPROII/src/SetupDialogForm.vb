''' <summary>
''' Edits the driver's settings in place. Focuser.SetupDialog saves them on OK and reloads them on
''' Cancel, so every box writes straight into My.Settings.
''' </summary>
Public Class SetupDialogForm
    Inherits Form

    Public Sub New()
        Dim table As New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Dock = DockStyle.Fill}
        table.Controls.Add(New PictureBox With {.Image = My.Resources.ASCOM, .SizeMode = PictureBoxSizeMode.AutoSize}, 0, 0)
        ' The picture is the only control so far, so cell (0, 0) finds it to span both columns.
        table.SetColumnSpan(table.GetControlFromPosition(0, 0), 2)

        Dim port As New ComboBox With {.Name = "CommPort"}
        ' The list holds the port names present when the dialog opens; the bound Text still
        ' accepts a typed name that is not in the list.
        port.Items.AddRange(SerialPort.GetPortNames())
        AddRow(table, port)
        ' Each name must be a My.Settings property, because AddRow binds the box to the setting of
        ' the same name and labels it with that name.
        For Each name As String In New String() {"FocuserMax", "MaxIncrement", "TempCycle", "StepperRPM", "Backslash", "DutyCycle", "StepsPerC", "StepSize"}
            AddRow(table, New TextBox With {.Name = name})
        Next

        ' A button with a DialogResult closes the modal form with that result, so no click handler
        ' is needed.
        Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
        Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
        table.Controls.Add(ok)
        table.Controls.Add(cancel)
        Me.AcceptButton = ok
        Me.CancelButton = cancel
        Me.Controls.Add(table)
        Me.AutoSize = True
        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.Text = "FocusDreamPROII Setup"
    End Sub

    Private Shared Sub AddRow(ByVal table As TableLayoutPanel, ByVal box As Control)
        table.Controls.Add(New Label With {.Text = box.Name, .AutoSize = True})
        table.Controls.Add(box)
        ' OnPropertyChanged writes each keystroke into My.Settings, with formatting converting the
        ' text to the setting's type; this is why Cancel must reload.
        box.DataBindings.Add("Text", My.Settings, box.Name, True, DataSourceUpdateMode.OnPropertyChanged)
    End Sub
End Class
