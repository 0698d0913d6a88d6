' A WPF dialog collects export options for a model and its links and exposes them through public
' properties that the caller reads after the window closes. Any close other than the confirm
' button leaves HasCancelled True and every other property at its default. Only
' ConfirmButton_Click copies the control states into those properties and builds
' FunctionParameters. The load handler seeds the save folder, the folder button replaces it with a
' chosen directory, and the NWC checkbox handlers enable or disable the NWC-only options.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class Settings_Export
    ''' <summary>
    ''' Starts True so that closing the window by any route except the confirm button reads as a
    ''' cancel to the caller.
    ''' </summary>
    Property HasCancelled As Boolean = True
    Property OpenDetached As Boolean = False
    Property SyncBeforeClose As Boolean = False
    Property LeaveOpen As Boolean = False
    Property WorksetStatus As String = "[WorksetsOpen]"
    Property FunctionParameters As String = ""

    Private Sub CancelLabel_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles CancelLabel.MouseUp
        HasCancelled = True
        Me.Close()
    End Sub

    Private Sub ConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles ConfirmButton.Click
        HasCancelled = False

        OpenDetached = OpenDetachedCheckbox.IsChecked
        SyncBeforeClose = SyncAfterActionCheckbox.IsChecked
        LeaveOpen = LeaveOpenCheckbox.IsChecked

        'Set up current workset setting
        If WorksetsAllClosedRadioButton.IsChecked Then
            WorksetStatus = "[WorksetsClosed]"
        ElseIf WorksetsLastViewedRadioButton.IsChecked Then
            WorksetStatus = "[WorksetsLastViewed]"
        Else
            WorksetStatus = "[WorksetsOpen]"
        End If

        'Set up default parameters
        Dim ExportType = "1"
        Dim LinkSelection = "[ALL]"
        Dim SaveRVT = "1"
        Dim DeleteCAD = "0"
        Dim UseLinksSubfolder = "1"
        Dim LinksSubfolder = "Linked Files"
        Dim ExportNWC = "0"
        Dim NWCType = "1"
        Dim NWCWholeProject = "1"
        Dim NWCDirectoryStructure = "0"
        ' No control sets this value, so it is always sent as an empty quoted field.
        Dim SetElementIDs = ""
        Dim NWCConvertLinks = "0"
        Dim SaveLocation = ""

        'Change parameters based on checkboxes
        If ExportCurrentModelCheckbox.IsChecked = Not True Then
            ExportType = "0"
        End If

        If ExportAllLinksCheckbox.IsChecked = Not True Then
            LinkSelection = ""
        End If

        If ExportRVTDetachedCheckbox.IsChecked = Not True Then
            SaveRVT = "0"
        End If

        If RemoveAllCADCheckbox.IsChecked = True Then
            DeleteCAD = "1"
        End If

        If PutLinksInSubfolderCheckbox.IsChecked = Not True Then
            UseLinksSubfolder = "0"
        End If

        ' The textbox value is copied as typed, even when the subfolder checkbox is off.
        LinksSubfolder = LinksSubfolderTextbox.Text

        If ExportNWCCheckbox.IsChecked = True Then
            ExportNWC = "1"
        End If

        ' Only the shared-coordinates option gives "1". The internal option, or neither button
        ' being checked, gives "0".
        If CoordinatesSharedRadioButton.IsChecked = Not True Then
            NWCType = "0"
        End If

        If NWCWholeProjectCheckbox.IsChecked = Not True Then
            NWCWholeProject = "0"
        End If

        If NWCDivideIntoLevelsCheckbox.IsChecked = True Then
            NWCDirectoryStructure = "1"
        End If

        If NWCConvertLinksCheckbox.IsChecked = True Then
            NWCConvertLinks = "1"
        End If

        SaveLocation = SaveLocationTextBox.Text

        ' Fields are positional and comma-separated, with LinkSelection, LinksSubfolder,
        ' SetElementIDs and SaveLocation quoted. With the defaults and folder D:\Out this gives
        ' 1,"[ALL]",1,0,1,"Linked Files",0,1,1,0,"",0,"D:\Out".
        FunctionParameters = ExportType & ",""" & LinkSelection & """," & SaveRVT & "," & DeleteCAD & "," & UseLinksSubfolder & ",""" & LinksSubfolder & """," & ExportNWC & "," & NWCType & "," & NWCWholeProject & "," & NWCDirectoryStructure & ",""" & SetElementIDs & """," & NWCConvertLinks & ",""" & SaveLocation & """"


        ' The properties are set before closing, so on a cancel FunctionParameters is still "".
        Me.Close()
    End Sub

    Private Sub Settings_Export_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Personal resolves to the user's Documents folder. It is applied only when the box is
        ' empty, so a value already set before loading survives.
        Dim CurrentFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)


        If SaveLocationTextBox.Text = "" Then

            SaveLocationTextBox.Text = CurrentFolder

        End If

    End Sub

    ''' <summary>
    ''' A file dialog acts as a folder picker. With CheckFileExists and ValidateNames off, the user
    ''' can accept the placeholder name inside a folder, and only the directory of the returned path
    ''' is kept. For example, C:\Proj\[CURRENT FOLDER] yields C:\Proj.
    ''' </summary>
    Private Sub SelectSaveLocationButton_Click(sender As Object, e As RoutedEventArgs) Handles SelectSaveLocationButton.Click
        Dim ExportPath = ""

        Dim dialog As New Forms.OpenFileDialog
        dialog.CheckPathExists = True
        dialog.ShowReadOnly = False
        dialog.ReadOnlyChecked = True
        dialog.CheckFileExists = False
        dialog.ValidateNames = False
        dialog.FileName = "[CURRENT FOLDER]"
        dialog.Filter = "Folders Only|Folders"
        dialog.Title = "Choose Export Folder Location"

        If dialog.ShowDialog() = Forms.DialogResult.OK Then
            Dim SelectedFile As New FileInfo(dialog.FileName)
            ExportPath = SelectedFile.Directory.FullName

            ' The textbox receives whatever FileRoutines.GetUNCPath returns for the chosen folder.
            Dim UNCPath = FileRoutines.GetUNCPath(ExportPath)

            SaveLocationTextBox.Text = UNCPath
        End If
    End Sub

    ''' <summary>
    ''' Both handlers copy the checkbox state onto the NWC-only controls, so checking enables them.
    ''' NWCWholeProjectCheckbox is not touched.
    ''' </summary>
    Private Sub ExportNWCCheckbox_Checked(sender As Object, e As RoutedEventArgs) Handles ExportNWCCheckbox.Checked
        CoordinatesSharedRadioButton.IsEnabled = ExportNWCCheckbox.IsChecked
        CoordinatesInternalRadioButton.IsEnabled = ExportNWCCheckbox.IsChecked

        NWCDivideIntoLevelsCheckbox.IsEnabled = ExportNWCCheckbox.IsChecked

        NWCConvertLinksCheckbox.IsEnabled = ExportNWCCheckbox.IsChecked
    End Sub

    ''' <summary>
    ''' Here IsChecked is False, so the same assignments disable the options.
    ''' </summary>
    Private Sub ExportNWCCheckbox_Unchecked(sender As Object, e As RoutedEventArgs) Handles ExportNWCCheckbox.Unchecked
        CoordinatesSharedRadioButton.IsEnabled = ExportNWCCheckbox.IsChecked
        CoordinatesInternalRadioButton.IsEnabled = ExportNWCCheckbox.IsChecked

        NWCDivideIntoLevelsCheckbox.IsEnabled = ExportNWCCheckbox.IsChecked

        NWCConvertLinksCheckbox.IsEnabled = ExportNWCCheckbox.IsChecked
    End Sub
End Class
