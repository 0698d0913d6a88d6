' A WPF dialog that collects a C# file path, three checkbox options and a workset mode, then
' exposes them as properties for the caller to read after the window closes.
Imports System.Windows

Partial Public Class Settings_CSharp
    Inherits Window

    Property CSFilePath As String = ""
    ''' <summary>
    ''' Defaults to True, so closing the window by any route other than a successful Confirm reads
    ''' as a cancel.
    ''' </summary>
    Property HasCancelled As Boolean = True
    Property OpenDetached As Boolean = False
    Property SyncBeforeClose As Boolean = False
    Property LeaveOpen As Boolean = False
    ''' <summary>
    ''' Holds one of three bracketed tokens, set in ConfirmButton_Click.
    ''' </summary>
    Property WorksetStatus As String = "[WorksetsOpen]"

    Private Sub SelectSaveLocationButton_Click(sender As Object, e As RoutedEventArgs) Handles SelectSaveLocationButton.Click


        Dim dialog As New Microsoft.Win32.OpenFileDialog

        If SaveLocationTextBox.Text <> "" Then
            dialog.FileName = SaveLocationTextBox.Text
        Else
            dialog.FileName = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End If

        dialog.DefaultExt = ".cs"
        dialog.Filter = "C# Files|*.cs|Text Files|*.txt"

        ' ShowDialog returns a nullable Boolean; Nothing or False leaves the path unchanged.
        If dialog.ShowDialog Then
            ' The chosen path is converted to UNC form before it is stored in both the text box
            ' and CSFilePath.
            Dim UNCPath As String = FileRoutines.GetUNCPath(dialog.FileName)
            SaveLocationTextBox.Text = UNCPath
            CSFilePath = UNCPath
        End If

    End Sub

    Private Sub CancelLabel_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles CancelLabel.MouseUp
        HasCancelled = True
        Close()
    End Sub

    Private Sub ConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles ConfirmButton.Click
        ' Confirm is refused while the box is empty, so HasCancelled stays True.
        If SaveLocationTextBox.Text = "" Then
            MsgBox("Please select a C# (.cs) file.", , "No File Selected")
            Return
        End If
        HasCancelled = False
        CSFilePath = SaveLocationTextBox.Text
        OpenDetached = OpenDetachedCheckbox.IsChecked
        SyncBeforeClose = SyncAfterActionCheckbox.IsChecked
        LeaveOpen = LeaveOpenCheckbox.IsChecked
        ' If neither of these radio buttons is checked, Open is used.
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
