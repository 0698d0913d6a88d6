' Dialog whose checkbox and radio-button choices are copied into public properties only when
' confirmed, for the caller to read after the window closes.
Imports System.Windows

Public Class Settings_Open

    ''' <summary>
    ''' Starts True, so closing the window any way other than the confirm button counts as a cancel.
    ''' </summary>
    Public Property HasCancelled As Boolean = True
    Public Property OpenDetached As Boolean = False
    Public Property SyncBeforeClose As Boolean = False
    Public Property LeaveOpen As Boolean = False
    Public Property WorksetStatus As String = "[WorksetsOpen]"


    Private Sub CancelLabel_MouseUp(sender As Object, e As Input.MouseButtonEventArgs) Handles CancelLabel.MouseUp
        HasCancelled = True
        Close()
    End Sub


    Private Sub ConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles ConfirmButton.Click
        HasCancelled = False
        OpenDetached = OpenDetachedCheckbox.IsChecked
        SyncBeforeClose = SyncAfterActionCheckbox.IsChecked
        LeaveOpen = LeaveOpenCheckbox.IsChecked

        ' The first checked radio button in this order wins; if neither is checked, the status
        ' falls back to the open-worksets tag.
        If WorksetsAllClosedRadioButton.IsChecked Then
            WorksetStatus = "[WorksetsClosed]"
        ElseIf WorksetsLastViewedRadioButton.IsChecked Then
            WorksetStatus = "[WorksetsLastViewed]"
        Else
            WorksetStatus = "[WorksetsOpen]"
        End If

        Close()

    End Sub

End Class
