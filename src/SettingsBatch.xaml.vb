''' <summary>
''' Asks for the task name and the folder of the task file that a .bat file passes to the program.
''' </summary>
Public Class SettingsBatch

    ''' <summary>
    ''' Starts True so any close other than Confirm reads as a cancel.
    ''' </summary>
    Public Property HasCancelled As Boolean = True

    Private Sub CancelLabel_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles CancelLabel.MouseUp
        HasCancelled = True
        Close()
    End Sub

    Private Sub ConfirmButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ConfirmButton.Click
        If TaskNameTextBox.Text = "" Then
            MsgBox("Task Name should not be empty.  Please enter a name for the task.",, "Enter Task Name")
            Return
        End If

        HasCancelled = False
        Close()
    End Sub

End Class
