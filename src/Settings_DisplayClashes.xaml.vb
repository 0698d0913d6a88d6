' A WPF dialog that gathers PDF export settings for clash sheets and hands them back through
' public properties, which the caller reads after the window closes. On load, it fills in a
' default save path from the Documents folder and ModelName. The radio-button handlers turn on
' only the text box that belongs to the chosen option, and the save button stores whatever path a
' file dialog returns. Confirm copies checkbox and radio states into the properties and packs the
' sheet and grouping choices into the comma-separated FunctionParameters string. HasCancelled
' starts True, so any close other than a completed Confirm reads as a cancel.
Imports System.Windows

Public Class Settings_DisplayClashes
    Public Property PDFFilePath As String = ""
    Public Property HasCancelled As Boolean = True
    Public Property OpenDetached As Boolean = False
    Public Property SyncBeforeClose As Boolean = False
    Public Property LeaveOpen As Boolean = False
    ''' <summary>
    ''' This default matches the Else branch in Confirm, so it holds whether or not Confirm runs.
    ''' </summary>
    Public Property WorksetStatus As String = "[WorksetsOpen]"
    Public Property ModelName As String = ""

    ''' <summary>
    ''' Remains empty unless Confirm gets past the save-location check.
    ''' </summary>
    Public Property FunctionParameters As String = ""


    '----------------------------'
    ' Handle cancel being pressed'
    '----------------------------'
    Private Sub CancelLabel_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles CancelLabel.MouseUp
        HasCancelled = True
        Me.Close()
    End Sub

    '-----------------------------------------'
    ' Handle when confirm button is clicked   '
    '-----------------------------------------'
    Private Sub ConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles ConfirmButton.Click
        ' On an empty path the window stays open, and HasCancelled and every other property keep
        ' their earlier values.
        If SaveLocationTextBox.Text = "" Then
            MsgBox("Please select a file save location", , "No Save Location Selected")
            Exit Sub
        End If

        'Set information flowing across
        HasCancelled = False
        ' IsChecked is a nullable Boolean and is converted implicitly into these plain Boolean
        ' properties.
        OpenDetached = OpenDetachedCheckbox.IsChecked
        SyncBeforeClose = SyncAfterActionCheckbox.IsChecked
        LeaveOpen = LeaveOpenCheckbox.IsChecked

        ' Comparing with True treats unchecked and Nothing alike, so when neither of the first two
        ' is set the status falls back to open worksets.
        If WorksetsAllClosedRadioButton.IsChecked = True Then
            WorksetStatus = "[WorksetsClosed]"
        ElseIf WorksetsLastViewedRadioButton.IsChecked = True Then
            WorksetStatus = "[WorksetsLastViewed]"
        Else
            WorksetStatus = "[WorksetsOpen]"
        End If

        'Build function parameters
        Dim SheetSet As String = "AllSheets"
        Dim SheetSetName As String = ""
        ' Nothing in this form changes this flag, so it always goes out as "0".
        Dim FilterByHostName As String = "0"
        Dim DatedSubfolder As String = "0"
        Dim SheetExportGrouping As String = "AllSheetsCombined"
        Dim SheetExportGroupingNumChar As String = "0"
        Dim SaveLocation As String = ""
        Dim PrintAllSheets As String = "0"

        ' If none of the three is checked, the AllSheets default and empty name stand.
        If SheetsAllRadioButton.IsChecked = True Then
            SheetSet = "AllSheets"
            SheetSetName = ""
        ElseIf SheetsThatStartWithRadioButton.IsChecked = True Then
            SheetSet = "SheetsThatStartWith"
            SheetSetName = SheetStartCharactersTextBox.Text
        ElseIf PrintSetNamedRadioButton.IsChecked = True Then
            SheetSet = "PrintSetNamed"
            SheetSetName = SheetSetNameTextBox.Text
        End If

        If CreateDatedSubfolder.IsChecked = True Then
            DatedSubfolder = "1"
        End If

        ' The flag is "1" only for this radio button, and "0" for any other choice.
        If PrintAllSheetsRadioButton.IsChecked = True Then
            PrintAllSheets = "1"
        End If


        ' Only the two grouping options carry a character count, each from its own text box. Every
        ' other option blanks it, so the "0" default survives only when no button here is checked.
        ' For example, GroupSheets with "3" typed gives the fields GroupSheets,3.
        If SaveAsSingleFileRadioButton.IsChecked = True Then
            SheetExportGrouping = "AllSheetsCombined"
            SheetExportGroupingNumChar = ""
        ElseIf SaveAsIndividualFilesRadioButton.IsChecked = True Then
            SheetExportGrouping = "IndividualSheets"
            SheetExportGroupingNumChar = ""
        ElseIf SaveAsIndividualFilesReverseNameRadioButton.IsChecked = True Then
            SheetExportGrouping = "IndividualSheetsReverseName"
            SheetExportGroupingNumChar = ""
        ElseIf SaveAsIndividualFilesSheetNumOnlyRadioButton.IsChecked = True Then
            SheetExportGrouping = "IndividualSheetsNumOnly"
            SheetExportGroupingNumChar = ""
        ElseIf SaveAsIndividualFilesSheetNumAndNameRadioButton.IsChecked = True Then
            SheetExportGrouping = "IndividualSheetsNumAndName"
            SheetExportGroupingNumChar = ""
        ElseIf GroupSheetsRadioButton.IsChecked = True Then
            SheetExportGrouping = "GroupSheets"
            SheetExportGroupingNumChar = GroupPDFByCharNumTextBox.Text
        ElseIf GroupSheetsReverseNameRadioButton.IsChecked = True Then
            SheetExportGrouping = "GroupSheetsReverseName"
            SheetExportGroupingNumChar = GroupPDFByCharNumTextBox2.Text
        End If

        ' Read from the text box rather than PDFFilePath, so a typed-in path is used even if the
        ' dialog was never opened.
        SaveLocation = SaveLocationTextBox.Text

        ' Fields are positional: sheet filter, quoted filter text, host-name filter flag, export
        ' grouping, grouping characters, quoted save path, print-all flag, dated-subfolder flag.
        ' With the defaults and a save path of C:\Out\a.pdf this gives
        ' AllSheets,"",0,AllSheetsCombined,,"C:\Out\a.pdf",0,0. Reordering shifts every later
        ' field.
        FunctionParameters = SheetSet & ",""" & SheetSetName & """," & FilterByHostName & "," _
            & SheetExportGrouping & "," & SheetExportGroupingNumChar & ",""" & SaveLocation & """," & PrintAllSheets & "," & DatedSubfolder

        'Close form
        Me.Close()
    End Sub

    '--------------------------------------------------------------'
    ' Handle clicks of button to select file save location        '
    '--------------------------------------------------------------'
    Private Sub SelectSaveLocationButton_Click(sender As Object, e As RoutedEventArgs) Handles SelectSaveLocationButton.Click
        'Changes background of save location textbox to null (this fixes a bug where the box goes red when you type in it)
        SaveLocationTextBox.Background = Nothing

        'initialise SaveFileDialog
        Dim SaveFile As New Microsoft.Win32.SaveFileDialog

        'Set default starting file save location and default file name from text box in form
        If Not SaveLocationTextBox.Text = "" Then
            ' Starts from the current text. If its folder is missing, the block below is skipped
            ' and this full path stays as the file name.
            SaveFile.FileName = SaveLocationTextBox.Text
        Else
            ' With no text, the Documents folder path is offered as the file name.
            SaveFile.FileName = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
        End If

        'Get default folder location and file name from form
        If Not SaveLocationTextBox.Text = "" Then
            ' When the folder exists, the path is split into InitialDirectory and a bare file
            ' name, so the dialog opens in that folder with the name filled in.
            Dim SaveFolder As String = FolderFromFileName(SaveLocationTextBox.Text)
            If IO.Directory.Exists(SaveFolder) Then
                SaveFile.InitialDirectory = SaveFolder
                Dim SaveFileName As String = FileNameFromPath(SaveLocationTextBox.Text)
                If Not SaveFileName = "" Then
                    SaveFile.FileName = SaveFileName
                End If
            End If
        End If

        SaveFile.DefaultExt = ".pdf"
        SaveFile.Filter = "PDF Files|*.pdf"

        ' ShowDialog returns a nullable Boolean. Only an explicit True counts, so cancelling
        ' leaves both the text box and PDFFilePath unchanged.
        If SaveFile.ShowDialog = True Then
            ' The chosen name goes through FileRoutines.GetUNCPath before it is stored in both
            ' places below.
            Dim SaveFilePath As String = FileRoutines.GetUNCPath(SaveFile.FileName)

            'Change save location text box
            SaveLocationTextBox.Text = SaveFilePath

            'Change file path variable
            PDFFilePath = SaveFilePath
        End If
    End Sub

    '---------------------------------------------------------------------'
    '  Get folder from file path (string)
    '---------------------------------------------------------------------'
    Function FolderFromFileName(ByVal FileFullPath As String) As String
        ' The string converts implicitly to a one-character array. For C:\Out\a.pdf the last
        ' backslash is at 6, so i becomes 7 and the result is C:\Out\ with its trailing slash.
        ' With no backslash, -1 becomes 0 and the result is empty.
        Dim i As Integer = FileFullPath.LastIndexOfAny("\")
        i += 1 'move to one character after found slash
        FolderFromFileName = FileFullPath.Substring(0, i)
    End Function

    '---------------------------------------------------------------------'
    '  Get file from file path (string)
    '---------------------------------------------------------------------'
    Function FileNameFromPath(ByVal FileFullPath As String) As String
        ' Uses the same index rule as FolderFromFileName. For C:\Out\a.pdf the result is a.pdf,
        ' and a string with no backslash comes back whole.
        Dim i As Integer = FileFullPath.LastIndexOfAny("\")
        i += 1 'move to one character after found slash
        FileNameFromPath = FileFullPath.Substring(i)
    End Function

    '-----------------------------------'
    '  Handle default file save location'
    '-----------------------------------'
    Private Sub Settings_DisplayClashes_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Personal is the user's Documents folder.
        Dim PathString As String = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)

        ' A path already present is kept. Otherwise ModelName Tower gives
        ' ...\ClashSheets-Tower.pdf, and an empty ModelName gives ClashSheets-.pdf, so ModelName
        ' has to be set before the window loads.
        If SaveLocationTextBox.Text = "" Then
            SaveLocationTextBox.Text = PathString & "\ClashSheets-" & Me.ModelName & ".pdf"
        End If

    End Sub

    '---------------------------------------------------------------------------------------'
    'Handle enable/disable of text box when selecting the sheet and grouping options        '
    '---------------------------------------------------------------------------------------'
    Private Sub SheetsThatStartWithRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles SheetsThatStartWithRadioButton.Checked
        ' The null check covers Checked firing while the XAML is still loading, before the text
        ' box has been created.
        If Not SheetStartCharactersTextBox Is Nothing Then
            SheetStartCharactersTextBox.IsEnabled = True
        End If
    End Sub
    ''' <summary>
    ''' Unchecking disables the box but keeps its text. Confirm ignores that text unless this option
    ''' is chosen.
    ''' </summary>
    Private Sub SheetsThatStartWithRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles SheetsThatStartWithRadioButton.Unchecked
        If Not SheetStartCharactersTextBox Is Nothing Then
            SheetStartCharactersTextBox.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Enables the print set name box that Confirm reads as the sheet set name for this option.
    ''' </summary>
    Private Sub PrintSetNamedRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles PrintSetNamedRadioButton.Checked
        If Not SheetSetNameTextBox Is Nothing Then
            SheetSetNameTextBox.IsEnabled = True
        End If
    End Sub
    Private Sub PrintSetNamedRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles PrintSetNamedRadioButton.Unchecked
        If Not SheetSetNameTextBox Is Nothing Then
            SheetSetNameTextBox.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Enables the first grouping text box, which Confirm reads only for GroupSheets.
    ''' </summary>
    Private Sub GroupSheetsRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles GroupSheetsRadioButton.Checked
        If Not GroupPDFByCharNumTextBox Is Nothing Then
            GroupPDFByCharNumTextBox.IsEnabled = True
        End If
    End Sub
    Private Sub GroupSheetsRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles GroupSheetsRadioButton.Unchecked
        If Not GroupPDFByCharNumTextBox Is Nothing Then
            GroupPDFByCharNumTextBox.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Enables the second grouping text box, which Confirm reads only for GroupSheetsReverseName.
    ''' </summary>
    Private Sub GroupSheetsReverseNameRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles GroupSheetsReverseNameRadioButton.Checked
        If Not GroupPDFByCharNumTextBox2 Is Nothing Then
            GroupPDFByCharNumTextBox2.IsEnabled = True
        End If
    End Sub
    Private Sub GroupSheetsReverseNameRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles GroupSheetsReverseNameRadioButton.Unchecked
        If Not GroupPDFByCharNumTextBox2 Is Nothing Then
            GroupPDFByCharNumTextBox2.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Clears any background colour set elsewhere when the user enters the box, the same reset that
    ''' the save-location button does before its dialog opens.
    ''' </summary>
    Private Sub SaveLocationTextBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles SaveLocationTextBox.GotFocus
        SaveLocationTextBox.Background = Nothing
    End Sub

End Class
