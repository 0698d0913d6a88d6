Imports System.Windows

Public Class Settings_Print
    Public Property PDFFilePath As String = ""
    Public Property HasCancelled As Boolean = True

    Public Property OpenDetached As Boolean = False
    Public Property SyncBeforeClose As Boolean = False
    Public Property LeaveOpen As Boolean = False
    Public Property WorksetStatus As String = "[WorksetsOpen]"
    Public Property ModelName As String = ""
    Public Property FunctionParameters As String = ""

    Private Sub CancelLabel_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles CancelLabel.MouseUp
        HasCancelled = True
        Me.Close()
    End Sub

    Private Sub ConfirmButton_Click(sender As Object, e As RoutedEventArgs) Handles ConfirmButton.Click

        If SaveLocationTextBox.Text = "" Then
            MsgBox("Please select a file save location", vbOKOnly, "No Save Location Selected")
            Exit Sub
        End If

        HasCancelled = False

        OpenDetached = OpenDetachedCheckbox.IsChecked
        SyncBeforeClose = SyncAfterActionCheckbox.IsChecked
        LeaveOpen = LeaveOpenCheckbox.IsChecked

        If WorksetsAllClosedRadioButton.IsChecked Then
            WorksetStatus = "[WorksetsClosed]"
        ElseIf WorksetsLastViewedRadioButton.IsChecked Then
            WorksetStatus = "[WorksetsLastViewed]"
        Else
            WorksetStatus = "[WorksetsOpen]"
        End If

        Dim SheetsToPrintString As String = "AllSheets"
        Dim SheetsToPrintCriteria As String = ""
        Dim PrintLinkedSheetsInt As String = "0"
        Dim CreateDatedSubfolderInt As String = "0"
        Dim GroupBySetting As String = "AllSheetsCombined"
        Dim GroupBySettingChars As String = "0"
        Dim SaveLocation As String = ""
        Dim PaperSource As String = "UseSheetSize"
        Dim Scaling As String = "Zoom"
        Dim ZoomPercentage As String = "100"
        Dim AlignmentToPrintingArea As String = "Center"
        Dim DrawingAreaSizeForPrintingArea As String = "Auto"
        Dim RasterQuality As String = RasterQualityComboBox.Text
        Dim Colors As String = ColorsComboBox.Text
        Dim ColorsIfVector As String = "Vector"
        If RasterRadioButton.IsChecked = True Then
            ColorsIfVector = "Raster"
        End If
        Dim LinksInBlue As String = "1"
        If LinksInBlueCheckbox.IsChecked = False Then 'Given inverse logic here, need to process it this way
            LinksInBlue = "0"
        End If
        Dim HideRefPlanes As String = "1"
        If HideRefPlanesCheckbox.IsChecked = False Then 'Given inverse logic here, need to process it this way
            HideRefPlanes = "0"
        End If
        Dim HideUnreferencedViewTags As String = "1"
        If HideUnreferencedViewTagsCheckbox.IsChecked = False Then 'Given inverse logic here, need to process it this way
            HideUnreferencedViewTags = "0"
        End If
        Dim MaskCoincidentLines As String = "0"
        If MaskRegionEdgesCheckbox.IsChecked = True Then
            MaskCoincidentLines = "1"
        End If
        Dim HideScopeBoxes As String = "1"
        If HideScopeBoxesCheckbox.IsChecked = False Then 'Given inverse logic here, need to process it this way
            HideScopeBoxes = "0"
        End If
        Dim HideCropBoundaries As String = "1"
        If HideCropBoundariesCheckbox.IsChecked = False Then 'Given inverse logic here, need to process it this way
            HideCropBoundaries = "0"
        End If
        Dim ReplaceHalftoneWithThinLines As String = "0"
        If ReplaceHalftoneCheckbox.IsChecked = True Then
            ReplaceHalftoneWithThinLines = "1"
        End If
        Dim ColorDepth As String = "DPI600"
        Dim HiddenLineViews As String = "0"
        Dim ReplaceHalftoneWithThinLines2 As String = "0"

        If SheetsAllRadioButton.IsChecked = True Then
            SheetsToPrintString = "AllSheets"
            SheetsToPrintCriteria = ""
        ElseIf SheetsThatStartWithRadioButton.IsChecked = True Then
            SheetsToPrintString = "SheetsThatStartWith"
            SheetsToPrintCriteria = SheetStartCharactersTextBox.Text
        ElseIf PrintSetNamedRadioButton.IsChecked = True Then
            SheetsToPrintString = "PrintSetNamed"
            SheetsToPrintCriteria = SheetSetNameTextBox.Text
        End If
        If PrintLinkedSheetsCheckbox.IsChecked = True Then
            PrintLinkedSheetsInt = "1"
        End If
        If CreateDatedSubfolder.IsChecked = True Then
            CreateDatedSubfolderInt = "1"
        End If
        If SaveAsSingleFileRadioButton.IsChecked = True Then
            GroupBySetting = "AllSheetsCombined"
            GroupBySettingChars = ""
        ElseIf SaveAsIndividualFilesRadioButton.IsChecked = True Then
            GroupBySetting = "IndividualSheets"
            GroupBySettingChars = ""
        ElseIf SaveAsIndividualFilesReverseNameRadioButton.IsChecked = True Then
            GroupBySetting = "IndividualSheetsReverseName"
            GroupBySettingChars = ""
        ElseIf SaveAsIndividualFilesSheetNumOnlyRadioButton.IsChecked = True Then
            GroupBySetting = "IndividualSheetsNumOnly"
            GroupBySettingChars = ""
        ElseIf SaveAsIndividualFilesSheetNumAndNameRadioButton.IsChecked = True Then
            GroupBySetting = "IndividualSheetsNumAndName"
            GroupBySettingChars = ""
        ElseIf GroupSheetsRadioButton.IsChecked = True Then
            GroupBySetting = "GroupSheets"
            GroupBySettingChars = GroupPDFByCharNumTextBox.Text
        ElseIf GroupSheetsReverseNameRadioButton.IsChecked = True Then
            GroupBySetting = "GroupSheetsReverseName"
            GroupBySettingChars = GroupPDFByCharNumTextBox2.Text
        End If
        SaveLocation = SaveLocationTextBox.Text



        FunctionParameters = SheetsToPrintString + ",""" + SheetsToPrintCriteria _
            + """," + PrintLinkedSheetsInt + "," + GroupBySetting + "," + GroupBySettingChars _
            + ",""" + SaveLocation + """," + PaperSource + "," + Scaling + "," + ZoomPercentage + "," + AlignmentToPrintingArea _
            + "," + DrawingAreaSizeForPrintingArea + "," + RasterQuality + "," + Colors + "," + ColorsIfVector _
            + "," + LinksInBlue + "," + HideRefPlanes + "," + HideUnreferencedViewTags + "," + MaskCoincidentLines _
            + "," + HideScopeBoxes + "," + HideCropBoundaries + "," + ReplaceHalftoneWithThinLines + "," + ColorDepth _
            + "," + HiddenLineViews + "," + ReplaceHalftoneWithThinLines2 + "," + CreateDatedSubfolderInt

        Me.Close()
    End Sub

    Private Sub SelectSaveLocationButton_Click(sender As Object, e As RoutedEventArgs) Handles SelectSaveLocationButton.Click
        SaveLocationTextBox.Background = Nothing

        Dim dlg As New Microsoft.Win32.SaveFileDialog
        If SaveLocationTextBox.Text <> "" Then 'Avoid just selecting a folder rather than file
            dlg.FileName = SaveLocationTextBox.Text
        Else
            dlg.FileName = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End If

        If SaveLocationTextBox.Text <> "" Then 'Avoid just selecting a folder rather than file
            Dim strFolder As String = FolderFromFileName(SaveLocationTextBox.Text)
            If System.IO.Directory.Exists(strFolder) = True Then
                dlg.InitialDirectory = strFolder
                Dim strFileName As String = FileNameFromPath(SaveLocationTextBox.Text)
                If strFileName <> "" Then
                    dlg.FileName = strFileName
                End If
            End If
        End If


        dlg.DefaultExt = ".pdf"
        dlg.Filter = "PDF Files|*.pdf"

        Dim result As Nullable(Of Boolean) = dlg.ShowDialog()

        If result = True Then
            Dim filename As String = FileRoutines.GetUNCPath(dlg.FileName)
            SaveLocationTextBox.Text = filename
            PDFFilePath = filename
        End If
    End Sub

    Function FolderFromFileName(ByVal FileFullPath As String) As String
        'returns just the path from a full file name
        Dim i As Integer
        i = FileFullPath.LastIndexOfAny("\") + 1
        Return FileFullPath.Substring(0, i)
    End Function
    Public Function FileNameFromPath(ByVal FileFullPath As String) As String
        'gets the name.extension from a full file path
        Dim i As Integer
        i = FileFullPath.LastIndexOfAny("\") + 1
        Return FileFullPath.Substring(i)
    End Function

    Private Sub Settings_Print_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim myDocPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        If SaveLocationTextBox.Text = "" Then
            SaveLocationTextBox.Text = myDocPath + "\" + ModelName + ".pdf"
        End If

        Dim BradeRiaSettingsPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\BradeRia Files\"
        Dim BradeRiaSettingsFileName = BradeRiaSettingsPath + "GarroFen.ini"

        'Read defaults from .ini if present
        If System.IO.File.Exists(BradeRiaSettingsFileName) Then
            Dim PrintDefaults As String = ""
            Try
                PrintDefaults = FileRoutines.ReadValueFromIni("CyneVanPrintSettings", BradeRiaSettingsFileName)
                If PrintDefaults <> "" Then
                    Dim DefaultsArray() As String = PrintDefaults.Split(vbTab)
                    RasterQualityComboBox.SelectedIndex = Integer.Parse(DefaultsArray(0))
                    ColorsComboBox.SelectedIndex = Integer.Parse(DefaultsArray(1))
                    VectorRadioButton.IsChecked = CBool(DefaultsArray(2))
                    RasterRadioButton.IsChecked = Not VectorRadioButton.IsChecked
                    LinksInBlueCheckbox.IsChecked = CBool(DefaultsArray(3))
                    HideRefPlanesCheckbox.IsChecked = CBool(DefaultsArray(4))
                    HideUnreferencedViewTagsCheckbox.IsChecked = CBool(DefaultsArray(5))
                    MaskRegionEdgesCheckbox.IsChecked = CBool(DefaultsArray(6))
                    HideScopeBoxesCheckbox.IsChecked = CBool(DefaultsArray(7))
                    HideCropBoundariesCheckbox.IsChecked = CBool(DefaultsArray(8))
                    ReplaceHalftoneCheckbox.IsChecked = CBool(DefaultsArray(9))
                End If
            Catch ex As Exception
                MsgBox("Error reading default values from .ini", vbOKOnly, "Error reading file")
            End Try
        End If
    End Sub

    Private Sub SheetsThatStartWithRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles SheetsThatStartWithRadioButton.Checked
        If SheetStartCharactersTextBox IsNot Nothing Then
            SheetStartCharactersTextBox.IsEnabled = True
        End If
    End Sub

    Private Sub SheetsThatStartWithRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles SheetsThatStartWithRadioButton.Unchecked
        If SheetStartCharactersTextBox IsNot Nothing Then
            SheetStartCharactersTextBox.IsEnabled = False
        End If
    End Sub

    Private Sub PrintSetNamedRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles PrintSetNamedRadioButton.Checked
        If SheetSetNameTextBox IsNot Nothing Then
            SheetSetNameTextBox.IsEnabled = True
        End If
    End Sub

    Private Sub PrintSetNamedRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles PrintSetNamedRadioButton.Unchecked
        If SheetSetNameTextBox IsNot Nothing Then
            SheetSetNameTextBox.IsEnabled = False
        End If
    End Sub

    Private Sub GroupSheetsRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles GroupSheetsRadioButton.Checked
        If GroupPDFByCharNumTextBox IsNot Nothing Then
            GroupPDFByCharNumTextBox.IsEnabled = True
        End If
    End Sub

    Private Sub GroupSheetsRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles GroupSheetsRadioButton.Unchecked
        If GroupPDFByCharNumTextBox IsNot Nothing Then
            GroupPDFByCharNumTextBox.IsEnabled = False
        End If
    End Sub

    Private Sub GroupSheetsReverseNameRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles GroupSheetsReverseNameRadioButton.Checked
        If GroupPDFByCharNumTextBox2 IsNot Nothing Then
            GroupPDFByCharNumTextBox2.IsEnabled = True
        End If
    End Sub

    Private Sub GroupSheetsReverseNameRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles GroupSheetsReverseNameRadioButton.Unchecked
        If GroupPDFByCharNumTextBox2 IsNot Nothing Then
            GroupPDFByCharNumTextBox2.IsEnabled = False
        End If
    End Sub

    Private Sub SaveLocationTextBox_GotFocus(sender As Object, e As RoutedEventArgs) Handles SaveLocationTextBox.GotFocus
        SaveLocationTextBox.Background = Nothing
    End Sub

    Private Sub ResetDefaultsLabel_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles ResetDefaultsLabel.MouseUp
        'start by creating folder
        Dim BradeRiaSettingsPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\BradeRia Files\"
        My.Computer.FileSystem.CreateDirectory(BradeRiaSettingsPath)
        Dim BradeRiaSettingsFileName = BradeRiaSettingsPath + "GarroFen.ini"
        Dim IniSectionName = "CyneVanPrintSettings"
        Dim PrintDefaults As String = ""
        FileRoutines.WriteorCreateValueAndIni(BradeRiaSettingsFileName, IniSectionName, PrintDefaults)

        RasterQualityComboBox.SelectedIndex = 2
        ColorsComboBox.SelectedIndex = 0
        VectorRadioButton.IsChecked = True
        LinksInBlueCheckbox.IsChecked = True
        HideRefPlanesCheckbox.IsChecked = True
        HideUnreferencedViewTagsCheckbox.IsChecked = True
        MaskRegionEdgesCheckbox.IsChecked = False
        HideScopeBoxesCheckbox.IsChecked = True
        HideCropBoundariesCheckbox.IsChecked = True
        ReplaceHalftoneCheckbox.IsChecked = False
        MsgBox("Defaults have been reset.", vbOKOnly, "Reset Default Settings")
    End Sub

    Private Sub SaveAsDefaultsButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveAsDefaultsButton.Click
        'start by creating folder if it doesn't exist
        Dim BradeRiaSettingsPath As String = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\BradeRia Files\"
        My.Computer.FileSystem.CreateDirectory(BradeRiaSettingsPath)
        Dim BradeRiaSettingsFileName = BradeRiaSettingsPath + "GarroFen.ini"
        Dim IniSectionName = "CyneVanPrintSettings"
        Dim PrintDefaults As String = RasterQualityComboBox.SelectedIndex & vbTab & ColorsComboBox.SelectedIndex _
            & vbTab & VectorRadioButton.IsChecked & vbTab & LinksInBlueCheckbox.IsChecked _
            & vbTab & HideRefPlanesCheckbox.IsChecked & vbTab & HideUnreferencedViewTagsCheckbox.IsChecked _
            & vbTab & MaskRegionEdgesCheckbox.IsChecked & vbTab & HideScopeBoxesCheckbox.IsChecked _
            & vbTab & HideCropBoundariesCheckbox.IsChecked & vbTab & ReplaceHalftoneCheckbox.IsChecked _
            & vbTab & vbTab & vbTab & vbTab & vbTab

        FileRoutines.WriteorCreateValueAndIni(BradeRiaSettingsFileName, IniSectionName, PrintDefaults)
        MsgBox("Defaults saved to " + BradeRiaSettingsFileName, vbOKOnly, "Write Default Settings")
    End Sub

End Class
