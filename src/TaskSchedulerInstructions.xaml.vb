''' <summary>
''' Tells how to find and change a scheduled task in Windows Task Scheduler.
''' </summary>
Public Class TaskSchedulerInstructions

    Private Sub CloseButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles CloseButton.Click
        Close()
    End Sub

End Class
