''' <summary>
''' Asks for a collection name. MainWindow uses it both to save and, with its title and label
''' changed, to load a collection.
''' </summary>
Public Class SaveCollectionWindow

    ''' <summary>
    ''' Starts True so any close other than Confirm reads as a cancel.
    ''' </summary>
    Public Property IsCancelled As Boolean = True

    Private Sub CancelLabel_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles CancelLabel.MouseUp
        IsCancelled = True
        Close()
    End Sub

    Private Sub ConfirmButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles ConfirmButton.Click
        IsCancelled = False
        Close()
    End Sub

End Class
