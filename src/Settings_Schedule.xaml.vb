' Dialog that collects a task name, one of four recurrence options and an export folder. Each
' option's radio button enables only its own time box and pickers. Time boxes are shaped into
' "H:MM" or "HH:MM" as keys are pressed and checked for parseability when focus leaves. The caller
' reads HasCancelled after the window closes: confirm clears it once a task name is given, and
' every other way of closing leaves it True.
Imports System.Windows
Imports System.Windows.Controls

Public Class Settings_Schedule

#Region "Properties"
    ''' <summary>
    ''' Starts True so closing by the title bar or by CancelLabel counts as cancelled; only
    ''' ConfirmButton_Click sets it False.
    ''' </summary>
    Public Property HasCancelled As Boolean = True
    Public Property ScheduleTime As Date = #1/1/2023 7:30:00 AM#
    ''' <summary>
    ''' Evaluated when the window is constructed, so "tomorrow" is relative to that moment; neither
    ''' date property is assigned anywhere in this class.
    ''' </summary>
    Public Property ScheduleDate As Date = Date.Today.AddDays(1)
#End Region 'Properties

#Region "Methods"

    ''' <summary>
    ''' Filters keys before the text box sees them and inserts the colon itself. For example, typing
    ''' 7, 3, 0 gives "7:" (auto colon), then "7:3" and "7:30"; typing 0, 9, 1, 5 gives "0", "09:",
    ''' "09:1", "09:15".
    ''' </summary>
    Private Sub AddColonPreviewKeyDown(sender As Object, e As Input.KeyEventArgs)
        Dim tb As TextBox = CType(sender, TextBox)

        ' Rejects a second Oem1 (colon) key so the text holds at most one colon.
        If tb.Text.Contains(":") AndAlso e.Key = Input.Key.Oem1 Then
            e.Handled = True
            Return
        End If

        ' Backspace, Delete, arrows, Shift and the colon key skip all filtering below and reach
        ' the box unchanged.
        If (e.Key <> Input.Key.Back And e.Key <> Input.Key.Delete And e.Key <> Input.Key.Left And e.Key <> Input.Key.Right And e.Key <> Input.Key.RightShift And e.Key <> Input.Key.LeftShift And e.Key <> Input.Key.Oem1) Then

            ' Anything other than a top-row or keypad digit, Oem1 or Oem2 is swallowed here.
            If (e.Key < Input.Key.D0 OrElse e.Key > Input.Key.D9) AndAlso
               (e.Key <> Input.Key.Oem2) AndAlso (e.Key <> Input.Key.Oem1) AndAlso
               (e.Key < Input.Key.NumPad0 OrElse e.Key > Input.Key.NumPad9) Then
                e.Handled = True
                Return
            End If

            ' Restrict length to 5 characters
            If tb.Text.Length > 4 Then
                ' Caps typed characters at five ("HH:MM"); editing keys excluded above still work
                ' at full length.
                e.Handled = True
                Return
            End If

            ' Restrict more the 1 space, i.e. no spaces
            If e.Key = Input.Key.Space Then
                e.Handled = True
                Return
            End If

            ' Handle number input without colon
            If e.Key >= Input.Key.D0 AndAlso e.Key <= Input.Key.D9 Then
                ' A first digit of 3 to 9 can only be a one-digit hour, so the colon follows at
                ' once; a second digit after one colon-free character completes a two-digit hour,
                ' e.g. "1" then 2 gives "12:".
                If (e.Key > Input.Key.D2 AndAlso tb.Text.Length = 0) Or (tb.Text.Length = 1 And Not tb.Text.Contains(":")) Then
                    ' Key names are "D0" to "D9", so stripping "D" leaves the digit, e.g. D5
                    ' becomes "5".
                    Dim num As String = e.Key.ToString.Replace("D", "")
                    tb.Text += num
                    tb.Text += ":"
                    tb.CaretIndex = tb.Text.Length
                    e.Handled = True
                    Return
                ElseIf tb.Text.Length = 2 And Not tb.Text.Contains(":") Then
                    ' Reached when two colon-free digits are already present, e.g. after deleting
                    ' the colon from "12:"; the colon goes before the new digit, giving "12:4".
                    Dim num As String = e.Key.ToString.Replace("D", "")
                    tb.Text += ":"
                    tb.Text += num
                    tb.CaretIndex = tb.Text.Length
                    e.Handled = True
                    Return
                End If
            ElseIf e.Key >= Input.Key.NumPad0 AndAlso e.Key <= Input.Key.NumPad9 Then
                ' Keypad version of the same rules; names are "NumPad0" to "NumPad9".
                If (e.Key > Input.Key.NumPad2 AndAlso tb.Text.Length = 0) Or (tb.Text.Length = 1 And Not tb.Text.Contains(":")) Then
                    Dim num As String = e.Key.ToString.Replace("NumPad", "")
                    tb.Text += num
                    tb.Text += ":"
                    tb.CaretIndex = tb.Text.Length
                    e.Handled = True
                    Return
                ElseIf tb.Text.Length = 2 And Not tb.Text.Contains(":") Then
                    Dim num As String = e.Key.ToString.Replace("NumPad", "")
                    tb.Text += ":"
                    tb.Text += num
                    tb.CaretIndex = tb.Text.Length
                    e.Handled = True
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' All four time boxes share the same check in CheckTextboxTime.
    ''' </summary>
    Private Sub TimeTextBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles TimeTextBox.LostFocus
        CheckTextboxTime(sender, e)
    End Sub

    Private Sub TimeTextBox2_LostFocus(sender As Object, e As RoutedEventArgs) Handles TimeTextBox2.LostFocus
        CheckTextboxTime(sender, e)
    End Sub

    Private Sub TimeTextBox3_LostFocus(sender As Object, e As RoutedEventArgs) Handles TimeTextBox3.LostFocus
        CheckTextboxTime(sender, e)
    End Sub

    Private Sub TimeTextBox4_LostFocus(sender As Object, e As RoutedEventArgs) Handles TimeTextBox4.LostFocus
        CheckTextboxTime(sender, e)
    End Sub

    ''' <summary>
    ''' Date.TryParse uses the current culture and accepts full date strings as well as times; empty
    ''' text fails. On failure only a message is shown, and the text and focus are left as they are.
    ''' </summary>
    Private Sub CheckTextboxTime(sender As Object, e As RoutedEventArgs)
        Dim tb As TextBox = CType(sender, TextBox)

        Dim date_ As Date
        Dim isValidTime As Boolean = Date.TryParse(tb.Text, date_)

        If Not isValidTime Then
            MessageBox.Show("Invalid time entered. Please enter a valid time.", "Invalid Time", MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub CancelLabel_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles CancelLabel.MouseUp
        ' Set explicitly as well, in case the property was changed before this point.
        HasCancelled = True
        Close()
    End Sub

    Private Sub ConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles ConfirmButton.Click
        ' form checks
        If TaskNameTextBox.Text = "" Then
            MsgBox("Task Name should not be empty.  Please enter a name for the task.",, "Enter Task Name")
            Return
        End If

        HasCancelled = False
        Close()
    End Sub

    Private Sub TomorrowRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles TomorrowRadioButton.Checked
        ' Checked and Unchecked can fire while the XAML is still loading, before later controls
        ' exist, so each handler tests for Nothing first.
        If TimeTextBox IsNot Nothing Then TimeTextBox.IsEnabled = True
    End Sub

    Private Sub TomorrowRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles TomorrowRadioButton.Unchecked
        If TimeTextBox IsNot Nothing Then TimeTextBox.IsEnabled = False
    End Sub

    Private Sub OneTimeRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles OneTimeRadioButton.Checked
        ' Both controls must exist; otherwise neither one's state is changed.
        If TimeTextBox2 IsNot Nothing And OneTimeDatePicker IsNot Nothing Then
            TimeTextBox2.IsEnabled = True
            OneTimeDatePicker.IsEnabled = True
        End If
    End Sub

    Private Sub OneTimeRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles OneTimeRadioButton.Unchecked
        If TimeTextBox2 IsNot Nothing And OneTimeDatePicker IsNot Nothing Then
            TimeTextBox2.IsEnabled = False
            OneTimeDatePicker.IsEnabled = False
        End If
    End Sub

    Private Sub WeeklyRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles WeeklyRadioButton.Checked
        If WeekdayComboBox IsNot Nothing And TimeTextBox3 IsNot Nothing Then
            WeekdayComboBox.IsEnabled = True
            TimeTextBox3.IsEnabled = True
        End If
    End Sub

    Private Sub WeeklyRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles WeeklyRadioButton.Unchecked
        If WeekdayComboBox IsNot Nothing And TimeTextBox3 IsNot Nothing Then
            WeekdayComboBox.IsEnabled = False
            TimeTextBox3.IsEnabled = False
        End If
    End Sub

    Private Sub DailyRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles DailyRadioButton.Checked
        If TimeTextBox4 IsNot Nothing Then TimeTextBox4.IsEnabled = True
    End Sub

    Private Sub DailyRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles DailyRadioButton.Unchecked
        If TimeTextBox4 IsNot Nothing Then TimeTextBox4.IsEnabled = False
    End Sub

    Private Sub OpenWindowsSchedulerLabel_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles OpenWindowsSchedulerLabel.MouseUp
        ' UseShellExecute is required because an .msc file is opened through its shell
        ' association, not run as an executable.
        Process.Start(New ProcessStartInfo("taskschd.msc", "/s") With {.UseShellExecute = True})
    End Sub

    Private Sub ShowTaskSchedulerInstructionsLabel_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles ShowTaskSchedulerInstructionsLabel.MouseUp
        ' Open Instructions
        Dim instructionsWindow As New TaskSchedulerInstructions
        instructionsWindow.ShowDialog()
    End Sub

    Private Sub SelectSaveLocationButton_Click(sender As Object, e As RoutedEventArgs) Handles SelectSaveLocationButton.Click
        ' Select output location
        Dim exportPath As String = ""
        ' An OpenFileDialog is used as a folder picker: names are not validated and no file needs
        ' to exist, so OK can be pressed with the placeholder name.
        Dim fileDialogOBJ As System.Windows.Forms.OpenFileDialog = New System.Windows.Forms.OpenFileDialog
        With fileDialogOBJ
            .CheckPathExists = True
            .ShowReadOnly = False
            .ReadOnlyChecked = True
            .CheckFileExists = False
            .ValidateNames = False ' Allows selection of folder
            ' The placeholder stays in the name box when the user only browses into a folder,
            ' giving a path whose Directory is the chosen folder.
            .FileName = "[CURRENT FOLDER]"
            ' The pattern matches only a file literally named "Folders", so the list shows little
            ' besides folders.
            .Filter = "Folders Only|Folders"
            .Title = "Choose Export Folder Location"

            ' Check if OK button is clicked or file path is selected (Allows bypass of .validatenames option)
            If fileDialogOBJ.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                ' Use the folder of the selected path
                Dim fileObj As New IO.FileInfo(fileDialogOBJ.FileName)
                ' Selecting folder C:\Out returns "C:\Out\[CURRENT FOLDER]", whose Directory is
                ' C:\Out. If the dialog is cancelled, the text box keeps its contents.
                exportPath = fileObj.Directory.FullName

                ' Convert path to UNC in case of mapped networks
                Dim uncPath As String = FileRoutines.GetUNCPath(exportPath)

                ' Update Save Location TextBox
                SaveLocationTextBox.Text = uncPath
            End If

        End With

    End Sub

#End Region 'Methods

End Class
