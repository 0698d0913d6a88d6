Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading

Class MainWindow
    ''' <summary>
    ''' Root for the RFTools Files tree, which holds the shared task queue, presets, collections,
    ''' model history, default schedule folder and monthly logs.
    ''' </summary>
    Private MyDocsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    Private ProgMax As Integer
    Private ProgCurrent As Integer
    Dim LabelMessage As String
    Dim ProgressMessage As String
    Private CancelDisable As Boolean
    Private UpdateCancelled As Boolean
    ''' <summary>
    ''' Master list of deduplicated model history entries. The search box filters into separate
    ''' lists and binds those, so this list keeps the full set and is bound again when the search
    ''' text is cleared.
    ''' </summary>
    Private AllModelListboxItems As New List(Of ModelListItem)
    ''' <summary>
    ''' The automation queue shown in AutomationListBox. Run Now, Schedule, Create .bat and Save As
    ''' Collection all read from it. It is a plain List that raises no change notifications, so
    ''' edits here are followed by rebinding or AutomationListBox.Items.Refresh.
    ''' </summary>
    Private AllAutomationListboxItems As New List(Of TaskPreset)
    ''' <summary>
    ''' Presets loaded from RFAutomationPresets.txt and bound to PresetsListBox; deletes and renames
    ''' change this list first and then rewrite the whole file from it with WriteAllPresetsToText.
    ''' </summary>
    Private ListOfAllPresets As New List(Of TaskPreset)

    ''' <summary>
    ''' Ends with a backslash, so the paths below are built by plain concatenation without adding a
    ''' separator.
    ''' </summary>
    Private RFToolsFilesPath As String = MyDocsPath & "\RFTools Files\"
    ''' <summary>
    ''' The shared task queue file: one tab-separated task per line, read by
    ''' OpenRevitVersionsForCurrentTaskFile and by the duplicate checks, and appended to or
    ''' rewritten by the write routines and the open link.
    ''' </summary>
    Private RFAutomationTasksPath = RFToolsFilesPath & "RFAutomation\RFAutomationTaskList.txt"
    ''' <summary>
    ''' Path of the assembly holding this window; the task scheduler library is placed in its
    ''' folder, and it is the program that scheduled tasks and .bat files run with an input file.
    ''' </summary>
    Private MyRFAutomatorExePath As String = GetType(MainWindow).Assembly.Location
    ''' <summary>
    ''' Set when a .txt argument names an existing file; error reporting then goes to the log file
    ''' instead of message boxes.
    ''' </summary>
    Private RunningSilently As Boolean = False
    Private RFAutomationLogsFolder As String = MyDocsPath & "\RFTools Files\RFAutomation\Logs\"
    ''' <summary>
    ''' One log file per calendar month. The month is not zero-padded, so the third month gives a
    ''' name ending in -3_RFAutomationLog.txt.
    ''' </summary>
    Private RFAutomationLogPath As String = RFAutomationLogsFolder & DateTime.Now.Year.ToString & "-" & DateTime.Now.Month.ToString & "_RFAutomationLog.txt"
    ''' <summary>
    ''' Action templates bound to ActionsListBox. FillActionItemListbox builds the first five;
    ''' RecentModelsListBox_MouseUp removes and re-adds the Print Sheets and Display Clashes entries
    ''' depending on the years of the selected models.
    ''' </summary>
    Private ListOfAllActions As New List(Of TaskPreset)
    ''' <summary>
    ''' Debounce for the model search box: each keystroke restarts it, and its Tick runs the search
    ''' once, half a second after the last keystroke.
    ''' </summary>
    Private WithEvents _searchTimer As New DispatcherTimer With {
        .Interval = TimeSpan.FromSeconds(0.5)
    }

    Private Delegate Sub UpdateUIDelegate()

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        RotateStory()

        Try
            ' The log folder is created before any argument handling, because the error paths
            ' below append to a log file inside it. A failure here is ignored and the window keeps
            ' loading.
            My.Computer.FileSystem.CreateDirectory(RFAutomationLogsFolder)
        Catch ex As Exception

        End Try
        ' Element 0 is this program's own path, which does not end in .txt, so only user-supplied
        ' arguments can start the scheduled-run path. Scheduled tasks and .bat files made by this
        ' window pass one quoted input file path here.
        Dim strArgs() = Environment.GetCommandLineArgs()
        Dim AutomateTaskFromStart As Boolean = False
        For Each arg In strArgs
            ' A length above 4 ensures at least one character before the extension; the extension
            ' test is case-insensitive, so .TXT also qualifies.
            If arg.Length > 4 AndAlso arg.ToLower.EndsWith(".txt") Then
                If File.Exists(arg) Then
                    RunningSilently = True
                    ' Merges the input file's task lines into the shared queue file before
                    ' anything is launched, so the queue file already holds them when the versions
                    ' are read from it below.
                    TransferInputFileToCurrentRevitTasksFile(arg)
                    AutomateTaskFromStart = True
                Else
                    Try
                        ' A missing input file is logged with a timestamp, the log is opened in
                        ' its default viewer through the shell, and the window is asked to close;
                        ' failures in these steps are ignored.
                        File.AppendAllText(RFAutomationLogPath, DateTime.Now.ToString & vbTab & "[SCHEDULED TASK ERROR]" & vbTab & "File not found: " & arg & vbNewLine, System.Text.Encoding.Unicode)
                        Process.Start(New ProcessStartInfo With {.UseShellExecute = True, .FileName = RFAutomationLogPath})
                        Me.Close()
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next

        ' Runs after every argument has been handled, so several input files are merged into the
        ' queue before any Revit version is started.
        If AutomateTaskFromStart Then
            Try
                File.AppendAllText(RFAutomationLogPath, DateTime.Now.ToString & vbTab & "[SCHEDULED TASK STARTING]" & vbTab & "RFAutomator has been started from a scheduled task." & vbNewLine, System.Text.Encoding.Unicode)
                ' Reads the distinct versions from the merged queue file and starts each one; an
                ' exception here, such as a failed process start, is written to the log as a
                ' scheduled task error rather than shown.
                OpenRevitVersionsForCurrentTaskFile()
                Me.Close()
            Catch ex As Exception
                File.AppendAllText(RFAutomationLogPath, DateTime.Now.ToString & vbTab & "[SCHEDULED TASK ERROR]" & vbTab & "Error starting Revit: " & ex.Message & vbNewLine, System.Text.Encoding.Unicode)
            End Try

        End If

        ' These loads run after the command-line merge, so GetQueueCount's count already includes
        ' any lines merged from an input file.
        ReadTaskPresetsToListbox()
        ReadModelOpenHistoryToListbox(False)
        FillActionItemListbox()
        GetQueueCount()

        ' FolderFromFileName keeps the trailing backslash, so the library file name can be
        ' appended directly.
        Dim PathToTaskSchedulerFile As String = FolderFromFileName(MyRFAutomatorExePath) & "Microsoft.Win32.TaskScheduler.dll"
        ' The embedded library is written next to the program when absent; when present it is
        ' rewritten only if FileRoutines.FileInUse reports it free, so a file reported in use is
        ' left as it is. Write failures are shown with the target path.
        If Not File.Exists(PathToTaskSchedulerFile) Then
            Try
                File.WriteAllBytes(PathToTaskSchedulerFile, My.Resources.Microsoft_Win32_TaskScheduler)
            Catch ex As Exception
                MsgBox("Unable to write Task Scheduler .dll file at location: " & PathToTaskSchedulerFile & vbNewLine & vbNewLine & ex.Message)
            End Try

        Else
            If Not FileRoutines.FileInUse(PathToTaskSchedulerFile) Then
                Try
                    File.WriteAllBytes(PathToTaskSchedulerFile, My.Resources.Microsoft_Win32_TaskScheduler)
                Catch ex As Exception
                    MsgBox("Unable to write Task Scheduler .dll file at location: " & PathToTaskSchedulerFile & vbNewLine & vbNewLine & ex.Message)
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the five action templates shown in ActionsListBox. Each starts with empty model
    ''' fields; ProcessModelAndTaskSelection later copies the tool, RFFunction, parameters, C# path
    ''' and Creator from the chosen template into one queued task per selected model.
    ''' </summary>
    Private Sub FillActionItemListbox()

        ' Clearing first keeps a repeated call from duplicating the templates in the bound list.
        ListOfAllActions.Clear()
        Dim MyUsername As String = ""
        Try
            ' The user name goes into each template's Creator and from there into the Creator
            ' column of queued tasks; it stays empty if it cannot be read.
            MyUsername = System.Environment.UserName
        Catch ex As Exception

        End Try

        Dim ActionToAdd As New TaskPreset
        ActionToAdd.Tool = "Open"
        ' This text is shown with the tool name in the action list; the Export template gets a
        ' different hint, the others none.
        ActionToAdd.CustomizeDescription = "(Default Settings)"
        ActionToAdd.PresetName = ""
        ActionToAdd.ModelName = ""
        ActionToAdd.CentralPath = ""
        ActionToAdd.RevitVersion = ""
        ActionToAdd.ProjectGUID = ""
        ActionToAdd.ModelGUID = ""
        ActionToAdd.BIM360CloudRegion = ""
        ActionToAdd.RFFunction = ""
        ActionToAdd.FunctionParameters = ""
        ActionToAdd.CSFilePath = ""
        ActionToAdd.Creator = MyUsername
        ActionToAdd.OpenDetached = False
        ActionToAdd.SyncBeforeClose = False
        ' Only the Open template leaves the model open by default; the settings dialog supplies
        ' the final value when a task is built.
        ActionToAdd.LeaveOpen = True
        ListOfAllActions.Add(ActionToAdd)

        Dim SecondActionToAdd As New TaskPreset
        SecondActionToAdd.Tool = "RVT/NWC Export"
        SecondActionToAdd.CustomizeDescription = "(Click to Customize!)"
        SecondActionToAdd.PresetName = ""
        SecondActionToAdd.ModelName = ""
        SecondActionToAdd.CentralPath = ""
        SecondActionToAdd.RevitVersion = ""
        SecondActionToAdd.ProjectGUID = ""
        SecondActionToAdd.ModelGUID = ""
        SecondActionToAdd.BIM360CloudRegion = ""
        ' RFFunction is the command name a task carries in column 6 of the queue file;
        ' ProcessModelAndTaskSelection appends a workset marker such as [WorksetsOpen] to it.
        SecondActionToAdd.RFFunction = "AutomatedExport"
        Dim DefaultParameters As String = ""
        Dim ExportCurrentModel As String = "1"
        Dim LinksToExport As String = "[ALL]"
        Dim ExportRvtDetached As String = "1"
        Dim RemoveAllCADLinks As String = "0"
        Dim PutLinksInSubfolder As String = "1"
        Dim LinksSubFolderName As String = "Linked Files"
        Dim ExportNWC As String = "0"
        Dim CoordinateSystem As String = "1"
        Dim NWCDivideIntoLevels As String = "1"
        Dim NWCConvertLinks As String = "0"
        Dim NWCWholeProject As String = ""
        Dim NWCExportView As String = "0"
        Dim SaveLocation As String = ""
        SaveLocation = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        ' Produces thirteen comma-separated fields with the link list and the NWC whole-project
        ' value in quotes, for example 1,"[ALL]",1,0,1,Linked Files,0,1,1,0,"",0,<Documents path>.
        ' EditTaskSettings parses such strings back with TextFieldParser and reads nothing from a
        ' row of twelve or fewer fields.
        DefaultParameters = ExportCurrentModel & "," & """" & LinksToExport & """" & "," & ExportRvtDetached & "," & RemoveAllCADLinks & "," & PutLinksInSubfolder & "," & LinksSubFolderName &
                         "," & ExportNWC & "," & CoordinateSystem & "," & NWCDivideIntoLevels & "," & NWCConvertLinks & "," & """" & NWCWholeProject & """" & "," & NWCExportView & "," & SaveLocation
        SecondActionToAdd.FunctionParameters = DefaultParameters
        SecondActionToAdd.CSFilePath = ""
        SecondActionToAdd.Creator = MyUsername
        SecondActionToAdd.OpenDetached = False
        SecondActionToAdd.SyncBeforeClose = False
        SecondActionToAdd.LeaveOpen = False
        ListOfAllActions.Add(SecondActionToAdd)

        Dim ThirdActionToAdd As New TaskPreset
        ThirdActionToAdd.Tool = "Run C# Code"
        ThirdActionToAdd.CustomizeDescription = ""
        ThirdActionToAdd.PresetName = ""
        ThirdActionToAdd.ModelName = ""
        ThirdActionToAdd.CentralPath = ""
        ThirdActionToAdd.RevitVersion = ""
        ThirdActionToAdd.ProjectGUID = ""
        ThirdActionToAdd.ModelGUID = ""
        ThirdActionToAdd.BIM360CloudRegion = ""
        ThirdActionToAdd.RFFunction = ""
        ThirdActionToAdd.FunctionParameters = ""
        ThirdActionToAdd.CSFilePath = ""
        ThirdActionToAdd.Creator = MyUsername
        ThirdActionToAdd.OpenDetached = False
        ThirdActionToAdd.SyncBeforeClose = False
        ThirdActionToAdd.LeaveOpen = False
        ListOfAllActions.Add(ThirdActionToAdd)

        Dim FourthActionToAdd As New TaskPreset
        FourthActionToAdd.Tool = "Print Sheets"
        FourthActionToAdd.CustomizeDescription = ""
        FourthActionToAdd.PresetName = ""
        FourthActionToAdd.ModelName = ""
        FourthActionToAdd.CentralPath = ""
        FourthActionToAdd.RevitVersion = ""
        FourthActionToAdd.ProjectGUID = ""
        FourthActionToAdd.ModelGUID = ""
        FourthActionToAdd.BIM360CloudRegion = ""
        FourthActionToAdd.RFFunction = "PrintSheets"
        FourthActionToAdd.FunctionParameters = ""
        FourthActionToAdd.CSFilePath = ""
        FourthActionToAdd.Creator = MyUsername
        FourthActionToAdd.OpenDetached = False
        FourthActionToAdd.SyncBeforeClose = False
        FourthActionToAdd.LeaveOpen = False
        ListOfAllActions.Add(FourthActionToAdd)


        Dim FifthActionToAdd As New TaskPreset
        FifthActionToAdd.Tool = "Display Clashes"
        FifthActionToAdd.CustomizeDescription = ""
        FifthActionToAdd.PresetName = ""
        FifthActionToAdd.ModelName = ""
        FifthActionToAdd.CentralPath = ""
        FifthActionToAdd.RevitVersion = ""
        FifthActionToAdd.ProjectGUID = ""
        FifthActionToAdd.ModelGUID = ""
        FifthActionToAdd.BIM360CloudRegion = ""
        FifthActionToAdd.RFFunction = "DisplayClashes"
        FifthActionToAdd.FunctionParameters = ""
        FifthActionToAdd.CSFilePath = ""
        FifthActionToAdd.Creator = MyUsername
        FifthActionToAdd.OpenDetached = False
        FifthActionToAdd.SyncBeforeClose = False
        FifthActionToAdd.LeaveOpen = False
        ListOfAllActions.Add(FifthActionToAdd)

        ' ListOfAllActions is bound directly, so later Add or Remove calls on it need
        ' ActionsListBox.Items.Refresh before the box shows them.
        ActionsListBox.ItemsSource = ListOfAllActions

    End Sub

    ''' <summary>
    ''' Starts one Revit process per distinct version found in column 2 of the shared queue file,
    ''' where the write routines put RevitVersion.
    ''' </summary>
    Private Sub OpenRevitVersionsForCurrentTaskFile()

        Dim ListOfRevitVersions As New List(Of String)
        If File.Exists(RFAutomationTasksPath) Then
            ' ReadAllLines picks up the UTF-16 byte order mark that the writers in this class put
            ' on the file, so the tab split works on the decoded text.
            For Each line In File.ReadAllLines(RFAutomationTasksPath)
                Dim splitString() = line.Split(vbTab)
                Dim thisRevitVersion = ""
                Try
                    ' Blank lines and lines with fewer than three fields are skipped. Versions are
                    ' kept in first-seen order without repeats, so lines listing V1, V1 and V2
                    ' start two processes, V1 first.
                    If splitString.Length > 2 Then
                        thisRevitVersion = splitString(2)
                        If Not ListOfRevitVersions.Contains(thisRevitVersion) Then
                            ListOfRevitVersions.Add(thisRevitVersion)
                        End If
                    End If
                Catch ex As Exception

                End Try
            Next
        End If

        For Each Ver In ListOfRevitVersions

            ' The ProgramFiles folder with " (x86)" removed, so a 32-bit process that resolves
            ' Program Files (x86) still looks in Program Files; for version V the path ends in
            ' Revit V\Revit.exe.
            Dim RevitInstallDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles).Replace(" (x86)", "") & "\Autodesk\Revit " & Ver & "\Revit.exe"
            Dim RevitProcess As New Process
            If File.Exists(RevitInstallDir) Then
                File.AppendAllText(RFAutomationLogPath, DateTime.Now.ToString & vbTab & "[SCHEDULED TASK STARTING]" & vbTab & "RFAutomator is starting Revit " & Ver & vbNewLine, System.Text.Encoding.Unicode)
                Dim processToStartRevit As New ProcessStartInfo With {
                   .FileName = RevitInstallDir
                       }
                RevitProcess.StartInfo = processToStartRevit
                ' No arguments are passed to the executable; the task details stay in the queue
                ' file written before this call.
                RevitProcess.Start()
            Else
                ' In a silent run the missing executable is logged; otherwise a message box names
                ' the path that was tried. Either way the loop goes on to the next version.
                If RunningSilently Then
                    File.AppendAllText(RFAutomationLogPath, DateTime.Now.ToString & vbTab & "[SCHEDULED TASK ERROR]" & vbTab & "Unable to find Revit in the standard install location: " & RevitInstallDir & vbNewLine, System.Text.Encoding.Unicode)
                Else
                    MsgBox("Unable to find Revit in the standard install location: " & RevitInstallDir,, "Revit is Missing")
                End If


            End If
        Next

    End Sub

    ''' <summary>
    ''' Appends each non-blank line of an input file to the shared queue file unless an identical
    ''' line is already there, creating the RFAutomation folders first if needed.
    ''' </summary>
    Private Sub TransferInputFileToCurrentRevitTasksFile(ReceivedInputFile As String)

        Try
            ' CreateDirectory does nothing when the folder exists, so these calls are harmless on
            ' later runs.
            My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath)
            My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath & "RFAutomation\")
            If File.Exists(ReceivedInputFile) Then
                ' Read as UTF-16, the encoding the Schedule and Create .bat paths use when writing
                ' input files.
                Dim AllLines() As String = File.ReadAllLines(ReceivedInputFile, System.Text.Encoding.Unicode)
                For Each line In AllLines
                    ' Blank lines are skipped; input files written by this window begin with blank
                    ' lines because of how they are created and appended to.
                    If Not line = "" Then
                        Dim DuplicateOfExisting As Boolean = False
                        ' The queue file is re-read for every input line, so a line that appears
                        ' twice in the input is appended once: after the first copy is appended,
                        ' the second matches it.
                        If File.Exists(RFAutomationTasksPath) Then
                            Dim ExistingLines() As String = File.ReadAllLines(RFAutomationTasksPath)
                            For Each exline In ExistingLines
                                If exline = line Then
                                    DuplicateOfExisting = True
                                    Exit For
                                End If
                            Next
                        End If
                        If Not DuplicateOfExisting Then
                            ' The newline goes before the text, so a file built this way never
                            ' ends with a line break and a new file starts with a blank first
                            ' line, which the readers here skip.
                            File.AppendAllText(RFAutomationTasksPath, vbNewLine & line, System.Text.Encoding.Unicode)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors are logged in a silent run and shown in a message box otherwise; nothing is
            ' rethrown, so the caller continues with whatever lines were appended.
            If RunningSilently Then
                File.AppendAllText(RFAutomationLogPath, DateTime.Now.ToString & vbTab & "[INPUT FILE ERROR]" & vbTab & ex.Message & vbNewLine, System.Text.Encoding.Unicode)
            Else
                MsgBox("Error Reading Input File: " & ReceivedInputFile & vbNewLine & ex.Message)
            End If


        End Try
    End Sub

    ''' <summary>
    ''' Serialises one queued task to a tab-separated line and appends it to the shared queue file
    ''' unless that exact line already exists there; a null task writes nothing.
    ''' </summary>
    Private Sub WriteTaskToCurrentRevitTasksFile(ReceivedTask As TaskPreset)
        Try
            My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath)
            My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath & "RFAutomation\")
            If ReceivedTask IsNot Nothing Then
                Dim OpenDetached As String = "0"
                Dim SyncBeforeClose As String = "0"
                Dim LeaveOpen As String = "0"
                ' Booleans are written as 1 or 0; the readers in this class accept 1 or True.
                If ReceivedTask.OpenDetached = True Then
                    OpenDetached = "1"
                End If
                If ReceivedTask.SyncBeforeClose = True Then
                    SyncBeforeClose = "1"
                End If
                If ReceivedTask.LeaveOpen = True Then
                    LeaveOpen = "1"
                End If
                ' Column order is ModelName, CentralPath, RevitVersion, ProjectGUID, ModelGUID,
                ' Tool, RFFunction, FunctionParameters, CSFilePath, Creator, OpenDetached,
                ' BIM360CloudRegion, SyncBeforeClose, LeaveOpen, then two empty columns from the
                ' trailing tabs, sixteen in all. ModelListOpenLink_Click builds the same layout,
                ' which its duplicate test depends on.
                Dim OutputFileContents As String = ReceivedTask.ModelName & vbTab & ReceivedTask.CentralPath & vbTab & ReceivedTask.RevitVersion & vbTab & ReceivedTask.ProjectGUID & vbTab &
                ReceivedTask.ModelGUID & vbTab & ReceivedTask.Tool & vbTab & ReceivedTask.RFFunction & vbTab & ReceivedTask.FunctionParameters & vbTab & ReceivedTask.CSFilePath & vbTab & ReceivedTask.Creator & vbTab & OpenDetached &
                vbTab & ReceivedTask.BIM360CloudRegion & vbTab & SyncBeforeClose & vbTab & LeaveOpen & vbTab & vbTab
                If File.Exists(RFAutomationTasksPath) Then
                    Dim ExistingLines() As String = File.ReadAllLines(RFAutomationTasksPath)
                    For Each ExistingLine In ExistingLines
                        ' The duplicate test is an exact match on the whole line, so a task
                        ' differing in any column, even only the workset marker inside RFFunction,
                        ' counts as new.
                        If ExistingLine = OutputFileContents Then
                            MsgBox("Duplicate task entry has been skipped: " & ReceivedTask.Tool, vbOKOnly, "Duplicate Task")
                            Exit Sub
                        End If
                    Next
                End If
                ' Same leading-newline append as TransferInputFileToCurrentRevitTasksFile, so the
                ' last line carries no line break.
                File.AppendAllText(RFAutomationTasksPath, vbNewLine & OutputFileContents, System.Text.Encoding.Unicode)
            End If
        Catch ex As Exception
            MsgBox("Error Reading Task: " & ReceivedTask.Tool & vbNewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the same sixteen-column line as WriteTaskToCurrentRevitTasksFile, but to the given
    ''' schedule input file and without a duplicate check; the callers create or truncate that file
    ''' first and then call this once per queued task, in queue order.
    ''' </summary>
    Private Sub WriteTaskToNewScheduleTasksFile(ReceivedTask As TaskPreset, FilePathToWrite As String)
        Try
            My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath)
            My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath & "RFAutomation\")
            ' The default schedule folder is created even when FilePathToWrite points to another
            ' folder.
            My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath & "RFAutomation\Scheduled Tasks\")
            If ReceivedTask IsNot Nothing Then
                Dim OpenDetached As String = "0"
                Dim SyncBeforeClose As String = "0"
                Dim LeaveOpen As String = "0"
                If ReceivedTask.OpenDetached = True Then
                    OpenDetached = "1"
                End If
                If ReceivedTask.SyncBeforeClose = True Then
                    SyncBeforeClose = "1"
                End If
                If ReceivedTask.LeaveOpen = True Then
                    LeaveOpen = "1"
                End If
                Dim OutputFileContents As String = ReceivedTask.ModelName & vbTab & ReceivedTask.CentralPath & vbTab & ReceivedTask.RevitVersion & vbTab & ReceivedTask.ProjectGUID & vbTab &
                ReceivedTask.ModelGUID & vbTab & ReceivedTask.Tool & vbTab & ReceivedTask.RFFunction & vbTab & ReceivedTask.FunctionParameters & vbTab & ReceivedTask.CSFilePath & vbTab & ReceivedTask.Creator & vbTab & OpenDetached &
                vbTab & ReceivedTask.BIM360CloudRegion & vbTab & SyncBeforeClose & vbTab & LeaveOpen & vbTab & vbTab

                ' The leading newline puts the first task after the blank line the caller wrote
                ' when creating the file.
                File.AppendAllText(FilePathToWrite, vbNewLine & OutputFileContents, System.Text.Encoding.Unicode)
            End If
        Catch ex As Exception
            MsgBox("Error Reading Task: " & ReceivedTask.Tool & vbNewLine & ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds ListOfAllPresets from RFAutomationPresets.txt and binds it to PresetsListBox sorted
    ''' by PresetName. A preset line holds PresetName first, then the sixteen queue-file columns.
    ''' </summary>
    Private Sub ReadTaskPresetsToListbox()

        Dim FilePathToRead As String = MyDocsPath & "\RFTools Files\RFAutomation\RFAutomationPresets.txt"
        Try
            ListOfAllPresets.Clear()
            If File.Exists(FilePathToRead) Then
                For Each line In File.ReadAllLines(FilePathToRead)
                    Dim NewPreset As New TaskPreset
                    Dim splitString() = line.Split(vbTab)
                    ' Every field is reset first, so a line with fewer columns leaves the missing
                    ' ones empty or False rather than Nothing.
                    NewPreset.PresetName = ""
                    NewPreset.ModelName = ""
                    NewPreset.CentralPath = ""
                    NewPreset.RevitVersion = ""
                    NewPreset.ProjectGUID = ""
                    NewPreset.ModelGUID = ""
                    NewPreset.Tool = ""
                    NewPreset.RFFunction = ""
                    NewPreset.FunctionParameters = ""
                    NewPreset.CSFilePath = ""
                    NewPreset.Creator = ""
                    NewPreset.OpenDetached = False
                    NewPreset.BIM360CloudRegion = ""
                    NewPreset.SyncBeforeClose = False
                    NewPreset.LeaveOpen = False
                    Try
                        ' Split returns at least one element, so column 0 is present even on a
                        ' blank line; the later length checks let short lines load with the
                        ' defaults above.
                        If splitString.Length > 0 Then   '' Preset Name
                            NewPreset.PresetName = splitString(0)
                        End If
                        If splitString.Length > 1 Then   '' ModelName
                            NewPreset.ModelName = splitString(1)
                        End If
                        If splitString.Length > 2 Then   '' CentralPath 
                            NewPreset.CentralPath = splitString(2)
                        End If
                        If splitString.Length > 3 Then   '' VersionYear 
                            NewPreset.RevitVersion = splitString(3)
                        End If
                        If splitString.Length > 4 Then   '' ProjectGUID
                            NewPreset.ProjectGUID = splitString(4)
                        End If
                        If splitString.Length > 5 Then   '' ModelGUID
                            NewPreset.ModelGUID = splitString(5)
                        End If
                        If splitString.Length > 6 Then   '' Tool 
                            NewPreset.Tool = splitString(6)
                        End If
                        If splitString.Length > 7 Then
                            NewPreset.RFFunction = splitString(7)
                        End If
                        If splitString.Length > 8 Then
                            NewPreset.FunctionParameters = splitString(8)
                        End If
                        If splitString.Length > 9 Then
                            NewPreset.CSFilePath = splitString(9)
                        End If
                        If splitString.Length > 10 Then
                            NewPreset.Creator = splitString(10)
                        End If
                        If splitString.Length > 11 Then
                            Dim ReadBool As String = splitString(11)
                            ' Accepts 1 or True; any other value, including an empty column,
                            ' leaves the flag False.
                            If ReadBool = "1" Or ReadBool = "True" Then
                                NewPreset.OpenDetached = True
                            End If
                        End If
                        If splitString.Length > 12 Then
                            NewPreset.BIM360CloudRegion = splitString(12)
                        End If
                        If splitString.Length > 13 Then
                            Dim ReadBool As String = splitString(13)
                            If ReadBool = "1" Or ReadBool = "True" Then
                                NewPreset.SyncBeforeClose = True
                            End If
                        End If
                        If splitString.Length > 14 Then
                            Dim ReadBool As String = splitString(14)
                            If ReadBool = "1" Or ReadBool = "True" Then
                                NewPreset.LeaveOpen = True
                            End If
                        End If
                        ' Skips a header row whose ModelName column reads ModelName.
                        If Not NewPreset.ModelName = "ModelName" Then
                            ListOfAllPresets.Add(NewPreset)
                        End If
                    Catch ex As Exception
                    End Try
                Next

            End If
        Catch ex As Exception
            MsgBox("Error Reading Task Presets File: " & FilePathToRead & vbNewLine & ex.Message)
        End Try
        ' The list is bound even when the file is absent or failed to read, so the box shows
        ' whatever was loaded before the failure.
        Me.PresetsListBox.ItemsSource = ListOfAllPresets
        PresetsListBox.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("PresetName", System.ComponentModel.ListSortDirection.Ascending))
    End Sub

    ''' <summary>
    ''' Overwrites RFAutomationPresets.txt from ListOfAllPresets in UTF-16, one line per preset, in
    ''' the column order ReadTaskPresetsToListbox reads back.
    ''' </summary>
    Private Sub WriteAllPresetsToText()

        Dim FilePathToWrite As String = MyDocsPath & "\RFTools Files\RFAutomation\RFAutomationPresets.txt"
        Try
            ' FileMode.Create truncates an existing file; the stream is closed when the
            ' StreamWriter in the Using block is disposed.
            Dim fs As FileStream = New FileStream(FilePathToWrite, FileMode.Create, FileAccess.Write)
            Using sw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.Unicode)
                For Each Preset In ListOfAllPresets
                    Dim OpenDetached As String = "0"
                    Dim SyncBeforeClose As String = "0"
                    Dim LeaveOpen As String = "0"
                    If Preset.OpenDetached = True Then
                        OpenDetached = "1"
                    End If
                    If Preset.SyncBeforeClose = True Then
                        SyncBeforeClose = "1"
                    End If
                    If Preset.LeaveOpen = True Then
                        LeaveOpen = "1"
                    End If
                    ' Seventeen columns: PresetName plus the sixteen queue columns, ending with
                    ' two empty ones from the trailing tabs.
                    sw.WriteLine(Preset.PresetName & vbTab & Preset.ModelName & vbTab & Preset.CentralPath & vbTab & Preset.RevitVersion & vbTab & Preset.ProjectGUID & vbTab &
                                 Preset.ModelGUID & vbTab & Preset.Tool & vbTab & Preset.RFFunction & vbTab & Preset.FunctionParameters & vbTab & Preset.CSFilePath & vbTab & Preset.Creator & vbTab &
                                 OpenDetached & vbTab & Preset.BIM360CloudRegion & vbTab & SyncBeforeClose & vbTab & LeaveOpen & vbTab & vbTab)
                Next
            End Using
        Catch ex As Exception
            MsgBox("Errror in writing presets file." & vbNewLine & ex.Message,, "File Write Error")
        End Try


    End Sub

    ''' <summary>
    ''' Reads RFAutomationCollectionsList.txt into TaskPreset objects; each line is one task tagged
    ''' with its collection name in column 0, followed by PresetName and the sixteen queue columns.
    ''' The outer Try swallows errors, so an absent or unreadable file yields an empty list and the
    ''' caller gets no exception.
    ''' </summary>
    Private Function ReadCollectionTextToList(RFCollectionsPath As String) As List(Of TaskPreset)
        Dim CollectionList As New List(Of TaskPreset)
        Try
            CollectionList.Clear()
            If File.Exists(RFCollectionsPath) Then
                For Each line In File.ReadAllLines(RFCollectionsPath)
                    Dim NewPreset As New TaskPreset
                    Dim splitString() = line.Split(vbTab)
                    NewPreset.PresetName = ""
                    NewPreset.ModelName = ""
                    NewPreset.CentralPath = ""
                    NewPreset.RevitVersion = ""
                    NewPreset.ProjectGUID = ""
                    NewPreset.ModelGUID = ""
                    NewPreset.Tool = ""
                    NewPreset.RFFunction = ""
                    NewPreset.FunctionParameters = ""
                    NewPreset.CSFilePath = ""
                    NewPreset.Creator = ""
                    NewPreset.OpenDetached = False
                    NewPreset.BIM360CloudRegion = ""
                    NewPreset.SyncBeforeClose = False
                    NewPreset.LeaveOpen = False
                    Try
                        ' CollectionName is set only here; since Split supplies column 0, each
                        ' loaded task gets a collection name, possibly empty.
                        If splitString.Length > 0 Then   '' Collection Name
                            NewPreset.CollectionName = splitString(0)
                        End If
                        If splitString.Length > 1 Then   '' Preset Name
                            NewPreset.PresetName = splitString(1)
                        End If
                        If splitString.Length > 2 Then   '' ModelName
                            NewPreset.ModelName = splitString(2)
                        End If
                        If splitString.Length > 3 Then   '' CentralPath 
                            NewPreset.CentralPath = splitString(3)
                        End If
                        If splitString.Length > 4 Then   '' VersionYear 
                            NewPreset.RevitVersion = splitString(4)
                        End If
                        If splitString.Length > 5 Then   '' ProjectGUID
                            NewPreset.ProjectGUID = splitString(5)
                        End If
                        If splitString.Length > 6 Then   '' ModelGUID
                            NewPreset.ModelGUID = splitString(6)
                        End If
                        If splitString.Length > 7 Then   '' Tool 
                            NewPreset.Tool = splitString(7)
                        End If
                        If splitString.Length > 8 Then
                            NewPreset.RFFunction = splitString(8)
                        End If
                        If splitString.Length > 9 Then
                            NewPreset.FunctionParameters = splitString(9)
                        End If
                        If splitString.Length > 10 Then
                            NewPreset.CSFilePath = splitString(10)
                        End If
                        If splitString.Length > 11 Then
                            NewPreset.Creator = splitString(11)
                        End If
                        If splitString.Length > 12 Then
                            Dim ReadBool As String = splitString(12)
                            If ReadBool = "1" Or ReadBool = "True" Then
                                NewPreset.OpenDetached = True
                            End If
                        End If
                        If splitString.Length > 13 Then
                            NewPreset.BIM360CloudRegion = splitString(13)
                        End If
                        If splitString.Length > 14 Then
                            Dim ReadBool As String = splitString(14)
                            If ReadBool = "1" Or ReadBool = "True" Then
                                NewPreset.SyncBeforeClose = True
                            End If
                        End If
                        If splitString.Length > 15 Then
                            Dim ReadBool As String = splitString(15)
                            If ReadBool = "1" Or ReadBool = "True" Then
                                NewPreset.LeaveOpen = True
                            End If
                        End If
                        ' Same header-row skip as the presets reader, on the ModelName column that
                        ' sits one place further right here.
                        If Not NewPreset.ModelName = "ModelName" Then
                            CollectionList.Add(NewPreset)
                        End If
                    Catch ex As Exception
                    End Try
                Next

            End If
        Catch ex As Exception
        End Try
        Return CollectionList

    End Function

    ''' <summary>
    ''' Overwrites the collections file with every entry of MyCollectionsList in the column order
    ''' ReadCollectionTextToList expects. It has no Try of its own; SaveAsCollectionButton_Click
    ''' catches its exceptions and reports them.
    ''' </summary>
    Private Sub TransferAllCollectionsToText(RFCollectionsPath As String, MyCollectionsList As List(Of TaskPreset))

        Dim fs As FileStream = New FileStream(RFCollectionsPath, FileMode.Create, FileAccess.Write)
        Using sw As StreamWriter = New StreamWriter(fs, System.Text.Encoding.Unicode)
            For Each Preset In MyCollectionsList
                Dim OpenDetached As String = "0"
                Dim SyncBeforeClose As String = "0"
                Dim LeaveOpen As String = "0"
                If Preset.OpenDetached = True Then
                    OpenDetached = "1"
                End If
                If Preset.SyncBeforeClose = True Then
                    SyncBeforeClose = "1"
                End If
                If Preset.LeaveOpen = True Then
                    LeaveOpen = "1"
                End If
                ' CollectionName leads, so each line is a preset line with one extra column at the
                ' front.
                sw.WriteLine(Preset.CollectionName & vbTab & Preset.PresetName & vbTab & Preset.ModelName & vbTab & Preset.CentralPath & vbTab & Preset.RevitVersion & vbTab & Preset.ProjectGUID & vbTab &
                                 Preset.ModelGUID & vbTab & Preset.Tool & vbTab & Preset.RFFunction & vbTab & Preset.FunctionParameters & vbTab & Preset.CSFilePath & vbTab & Preset.Creator & vbTab &
                                 OpenDetached & vbTab & Preset.BIM360CloudRegion & vbTab & SyncBeforeClose & vbTab & LeaveOpen & vbTab & vbTab)
            Next
        End Using

    End Sub

    ''' <summary>
    ''' Loads ModelOpenHistory.txt into AllModelListboxItems last line first, keeping one entry per
    ''' distinct model, and binds RecentModelsListBox, sorted by file name when SortAlphabetically
    ''' is True.
    ''' </summary>
    Private Sub ReadModelOpenHistoryToListbox(SortAlphabetically As Boolean)
        AllModelListboxItems.Clear()
        Dim FilePath As String = MyDocsPath & "\RFTools Files\RFAutomation\ModelOpenHistory.txt"
        Try
            Dim ModelKeys As New List(Of String)
            If File.Exists(FilePath) Then
                Dim allLines = File.ReadAllLines(FilePath)
                ' The walk runs from the last line to the first, so with no sort applied the most
                ' recently written lines appear at the top.
                Dim StringCounter As Integer = allLines.Length - 1
                Dim LoopCounter As Integer = 0
                For i = StringCounter To 0 Step -1
                    Dim NewModelListItem As New ModelListItem
                    Dim splitString() = allLines(i).Split(vbTab)
                    NewModelListItem.ModelFileName = ""
                    NewModelListItem.CentralPath = ""
                    NewModelListItem.Year = ""
                    NewModelListItem.MyDocProjectGUID = ""
                    NewModelListItem.MyDocModelGUID = ""
                    NewModelListItem.MyDocBIM360Region = ""
                    NewModelListItem.VersionBuild = ""
                    NewModelListItem.Computer = ""
                    NewModelListItem.Login = ""
                    NewModelListItem.Username = ""

                    Try
                        ' Time is not reset with the other fields; it always takes column 0, which
                        ' Split supplies.
                        If splitString.Length > 0 Then   '' Time
                            NewModelListItem.Time = splitString(0)
                        End If
                        If splitString.Length > 1 Then   '' ModelFileName
                            NewModelListItem.ModelFileName = splitString(1)
                        End If
                        If splitString.Length > 2 Then   '' CentralPath
                            NewModelListItem.CentralPath = splitString(2)
                        End If
                        If splitString.Length > 3 Then   '' VersionYear 
                            NewModelListItem.Year = splitString(3)
                        End If
                        If splitString.Length > 4 Then   '' MyDocProjectGUID
                            NewModelListItem.MyDocProjectGUID = splitString(4)
                        End If
                        If splitString.Length > 5 Then   '' MyDocModelGUID 
                            NewModelListItem.MyDocModelGUID = splitString(5)
                        End If
                        If splitString.Length > 6 Then   '' MyDocBIM360Region  
                            NewModelListItem.MyDocBIM360Region = splitString(6)
                        End If
                        If splitString.Length > 7 Then   '' VersionBuild 
                            NewModelListItem.VersionBuild = splitString(7)
                        End If
                        If splitString.Length > 8 Then   '' Computer
                            NewModelListItem.Computer = splitString(8)
                        End If
                        If splitString.Length > 9 Then   '' Login
                            NewModelListItem.Login = splitString(9)
                        End If
                        If splitString.Length > 10 Then   '' Username
                            NewModelListItem.Username = splitString(10)
                        End If
                        If Not NewModelListItem.ModelFileName = "ModelName" Then
                            ' A model is identified by file name, central path, model GUID and
                            ' project GUID joined together. Because the walk runs backwards, the
                            ' first line seen for a key is the last one in the file, so when a
                            ' model appears on an earlier and a later line, only the later line's
                            ' entry, with its Time, Year and build, is kept.
                            Dim NewModelKey As String = NewModelListItem.ModelFileName & NewModelListItem.CentralPath & NewModelListItem.MyDocModelGUID & NewModelListItem.MyDocProjectGUID
                            ' Entries with an empty file name, such as those from blank lines, are
                            ' dropped.
                            If Not ModelKeys.Contains(NewModelKey) AndAlso Not NewModelListItem.ModelFileName = "" Then
                                AllModelListboxItems.Add(NewModelListItem)
                                ModelKeys.Add(NewModelKey)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
            MsgBox("Error Reading Model Open History File: " & FilePath & vbNewLine & ex.Message)
        End Try
        ' Clearing the search box makes the shown list match the unfiltered source bound below; if
        ' the text actually changes, the debounce timer also fires and binds the full list again.
        Me.ModelSearchTextBox.Text = ""
        ' Sort descriptions are cleared first, so switching back to recent order removes an
        ' earlier alphabetical sort.
        RecentModelsListBox.Items.SortDescriptions.Clear()
        RecentModelsListBox.ItemsSource = AllModelListboxItems
        If SortAlphabetically Then
            RecentModelsListBox.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("ModelFileName", System.ComponentModel.ListSortDirection.Ascending))
        End If


    End Sub

    ''' <summary>
    ''' Counts non-blank lines in the shared queue file and shows the count, in red bold with a Note
    ''' prefix when the queue already holds tasks and in plain black when it is empty or absent. A
    ''' file with a blank first line and three tasks gives 3.
    ''' </summary>
    Private Sub GetQueueCount()

        Dim TaskListFilePath As String = MyDocsPath & "\RFTools Files\RFAutomation\RFAutomationTaskList.txt"
        Dim StringCount As Integer = 0
        Try
            If File.Exists(TaskListFilePath) Then
                Dim allLines = File.ReadAllLines(TaskListFilePath)
                Dim FileLines As Integer = allLines.Length - 1

                ' The backwards walk has no effect on the total; blank lines, such as the first
                ' line left by the leading-newline appends, are not counted.
                For i = FileLines To 0 Step -1
                    If Not allLines(i) = "" Then
                        StringCount = StringCount + 1
                    End If
                Next

            End If
        Catch ex As Exception

        End Try
        If StringCount > 0 Then
            Me.CountCurrentTaskQueueLabel.Content = "Note: " & StringCount & " Tasks Already In Queue"
            Me.CountCurrentTaskQueueLabel.Foreground = Brushes.Red
            Me.CountCurrentTaskQueueLabel.FontWeight = FontWeights.Bold
        Else
            Me.CountCurrentTaskQueueLabel.Content = StringCount & " Tasks Already In Queue"
            Me.CountCurrentTaskQueueLabel.Foreground = Brushes.Black
            Me.CountCurrentTaskQueueLabel.FontWeight = FontWeights.Normal
        End If

    End Sub

    ''' <summary>
    ''' Spins each ModelVisual3D in MainViewport3D around the vertical axis, one full turn every ten
    ''' seconds, repeating forever.
    ''' </summary>
    Private Sub RotateStory()
        ' myAngleRotation is shared, so every matched visual gets a transform over the same
        ' rotation object and all of them turn in step.
        Dim myAxisAngleRotation3d As AxisAngleRotation3D = Me.myAngleRotation
        For Each visual In Me.MainViewport3D.Children
            ' Only apply to the ModelVisual3D objects in the scene
            If visual.[GetType]() Is GetType(ModelVisual3D) Then
                ' The type test above is exact, so subclasses of ModelVisual3D are not animated.
                Dim modelVisual As ModelVisual3D = CType(visual, ModelVisual3D)
                ' Axis (0, 1, 0) is the Y axis, so the models turn about the vertical.
                myAxisAngleRotation3d.Axis = New Vector3D(0, 1, 0)
                Dim myRotateTransform3D As New RotateTransform3D
                myRotateTransform3D.Rotation = myAxisAngleRotation3d
                modelVisual.Transform = myRotateTransform3D

                Dim myDoubleAnimation As New DoubleAnimation
                ' From sits 360 degrees above To, so the angle counts down a full turn each cycle;
                ' with Angle 0 it runs from 360 to 0 over ten seconds and then restarts.
                myDoubleAnimation.From = myAxisAngleRotation3d.Angle + 360
                myDoubleAnimation.[To] = myAxisAngleRotation3d.Angle
                myDoubleAnimation.AutoReverse = False
                myDoubleAnimation.RepeatBehavior = RepeatBehavior.Forever
                myDoubleAnimation.Duration = New Duration(TimeSpan.FromSeconds(10))
                Dim myStoryboard As New Storyboard()
                myStoryboard.Children.Add(myDoubleAnimation)
                ' The animation targets the rotation by name; Begin(Me) resolves myAngleRotation
                ' in this window's name scope, so that name has to stay registered in the window's
                ' XAML.
                Storyboard.SetTargetName(myDoubleAnimation, "myAngleRotation")
                Storyboard.SetTargetProperty(myDoubleAnimation, New PropertyPath(AxisAngleRotation3D.AngleProperty))
                myStoryboard.Begin(Me)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Click handler for the open link inside each recent-model item. It adds an Open task with
    ''' LeaveOpen set for that model to the queue file, or finds it already there, and then starts
    ''' the Revit version named by the model's Year.
    ''' </summary>
    Private Sub ModelListOpenLink_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Get the source Hyperlink.
        Dim link As Hyperlink = DirectCast(sender, Hyperlink)

        ' Get the Framework object containing the link.
        Dim item As ContentPresenter = TryCast(link.TemplatedParent, ContentPresenter)
        ' If the link's TemplatedParent is not a ContentPresenter, or its content is not a
        ' ModelListItem, nothing is written and the click is only marked handled.
        If item IsNot Nothing Then

            ' Get the ModelItem object displayed by that Framework object.
            Dim model_item As ModelListItem = TryCast(item.Content, ModelListItem)
            If model_item IsNot Nothing Then

                Try
                    ' Builds the same sixteen-column layout as WriteTaskToCurrentRevitTasksFile
                    ' with Tool Open, empty RFFunction, parameters and C# path, OpenDetached 0,
                    ' SyncBeforeClose 0, LeaveOpen 1 and the model's Username as Creator, so an
                    ' identical line written earlier by this handler is caught as a duplicate
                    ' below.
                    Dim OutputText As String = model_item.ModelFileName & vbTab & model_item.CentralPath & vbTab & model_item.Year & vbTab & model_item.MyDocProjectGUID & vbTab & model_item.MyDocModelGUID &
                        vbTab & "Open" & vbTab & "" & vbTab & "" & vbTab & "" & vbTab & model_item.Username & vbTab & "0" & vbTab & model_item.MyDocBIM360Region & vbTab & "0" & vbTab & "1" & vbTab & "" & vbTab & ""

                    My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath)
                    My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath & "RFAutomation\")

                    If File.Exists(RFAutomationTasksPath) Then
                        Dim allLines() = File.ReadAllLines(RFAutomationTasksPath)
                        Dim ListOfStrings As New List(Of String)
                        ListOfStrings.AddRange(allLines)
                        ' The array is cleared once its lines are copied; the list is the working
                        ' copy from here on.
                        Array.Clear(allLines, 0, allLines.Length)

                        For i = 0 To ListOfStrings.Count - 1
                            ' Exact match on the whole line; a match skips the write and jumps
                            ' straight to starting Revit.
                            If ListOfStrings(i) = OutputText Then
                                MsgBox("Note: This model is already in the queue to open.  Will now attempt to open Revit.", vbOKOnly, "Already in Queue")
                                GoTo OpenRevit
                            End If
                        Next

                        ' Inserting at Count appends. The whole file is then rewritten with
                        ' WriteAllLines, which, unlike the append routines, ends the file with a
                        ' line break and adds no leading blank line.
                        ListOfStrings.Insert(ListOfStrings.Count, OutputText)
                        allLines = ListOfStrings.ToArray
                        File.WriteAllLines(RFAutomationTasksPath, allLines, System.Text.Encoding.Unicode)
                    Else
                        ' An absent queue file is created holding just this task.
                        Dim allLines() As String = {OutputText}
                        File.WriteAllLines(RFAutomationTasksPath, allLines, System.Text.Encoding.Unicode)
                    End If
OpenRevit:
                    ' Same install-path rule as OpenRevitVersionsForCurrentTaskFile, using the
                    ' model's Year as the version.
                    Dim RevitInstallDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles).Replace(" (x86)", "") & "\Autodesk\Revit " & model_item.Year & "\Revit.exe"
                    Dim RevitProcess As New Process With {.StartInfo = New ProcessStartInfo With {.FileName = RevitInstallDir}}
                    If File.Exists(RevitInstallDir) Then
                        RevitProcess.Start()
                        MsgBox("Sent request to Revit using Revit install path: " & RevitInstallDir & vbNewLine & vbNewLine & "Please wait for Revit to load.  If model does not open, ensure that LorvoVex are installed and the Revit install path shown is correct.", vbOKOnly, "Open Model")
                    Else
                        MsgBox("Unable to find Revit in the standard install location: " & RevitInstallDir,, "Revit is Missing")
                    End If
                Catch ex As Exception
                    MsgBox(ex.Message,, "Error")
                End Try
            End If
        End If

        ' Marks the routed click handled so it does not bubble on to the list box or other
        ' ancestors.
        e.Handled = True
    End Sub

    Private Sub SortRecentLabel_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles SortRecentLabel.MouseDown
        ' Reloads from the file in last-line-first order; this also clears the search text.
        ReadModelOpenHistoryToListbox(False)
    End Sub

    Private Sub SortAlphabeticalLabel_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles SortAlphabeticalLabel.MouseDown
        ' Reloads from the file and sorts by ModelFileName.
        ReadModelOpenHistoryToListbox(True)
    End Sub

    Private Sub ModelSearchTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles ModelSearchTextBox.TextChanged
        ' Stop then Start restarts the interval, so typing faster than every half second keeps
        ' delaying the search until typing pauses.
        _searchTimer.Stop()
        _searchTimer.Start()
    End Sub

    Private Sub SearchTimer_Tick(sender As Object, e As EventArgs) Handles _searchTimer.Tick
        ' Stopped first so the search runs once per pause instead of every half second.
        _searchTimer.Stop()
        Dim SearchText As String = Me.ModelSearchTextBox.Text.ToLower
        ' An empty search binds the master list again.
        If SearchText = "" Then
            Me.RecentModelsListBox.ItemsSource = AllModelListboxItems
        Else
            Dim ListOfValues As New List(Of ModelListItem)
            For Each model_item As ModelListItem In AllModelListboxItems
                ' Case-insensitive substring match on file name, Year or central path, since both
                ' sides are lowered; typing OW matches Tower.rvt. VB Or evaluates all three tests.
                If model_item.ModelFileName.ToLower.Contains(SearchText) Or model_item.Year.ToLower.Contains(SearchText) Or model_item.CentralPath.ToLower.Contains(SearchText) Then
                    ListOfValues.Add(model_item)
                End If
            Next
            ' A new list is bound each time; AllModelListboxItems itself is never filtered.
            Me.RecentModelsListBox.ItemsSource = ListOfValues
        End If

    End Sub

    ''' <summary>
    ''' Adds to the queue from whichever tab is active: on tab index 1 the selected presets are
    ''' queued as they are, otherwise one task per selected model is built from the selected action.
    ''' </summary>
    Private Sub AddToAutomationListButton_Click(sender As Object, e As RoutedEventArgs) Handles AddToAutomationListButton.Click

        If Me.tabControl1.SelectedIndex = 1 Then
            If PresetsListBox.SelectedItems.Count = 0 Then
                MsgBox("Please select a Preset to add or use the 'Model + Action' tab to select a model.")
            Else
                For Each Item In PresetsListBox.SelectedItems
                    Dim PresetToAdd As TaskPreset = DirectCast(Item, TaskPreset)
                    ' The preset objects themselves are queued, so later edits to a queued item
                    ' through EditTaskSettings, or a collection name set on save, also show on the
                    ' same entry in ListOfAllPresets.
                    AllAutomationListboxItems.Add(PresetToAdd)
                Next
            End If
        Else
            ' Both a model and an action must be selected; VB Or checks both counts.
            If Me.RecentModelsListBox.SelectedItems.Count = 0 Or Me.ActionsListBox.SelectedItems.Count = 0 Then
                MsgBox("Please select at least one model and one action.")
            Else
                ProcessModelAndTaskSelection(False)
            End If
        End If

        ' Rebinding and Refresh are needed because the queue is a plain List with no change
        ' notifications.
        AutomationListBox.ItemsSource = AllAutomationListboxItems
        AutomationListBox.Items.Refresh()

    End Sub

    ''' <summary>
    ''' Shows the settings dialog for the selected action, then builds one queued TaskPreset per
    ''' selected model from the action template and the dialog's choices. Cancelling a dialog
    ''' returns before anything is queued. With SavingToPreset True the tasks are built but not
    ''' added to the queue.
    ''' </summary>
    Private Sub ProcessModelAndTaskSelection(SavingToPreset As Boolean)

        Dim SelectedTaskPreset As TaskPreset
        ' This is the template object from ListOfAllActions; the Export, C#, Print and Clash
        ' branches write the dialog's parameters or C# path into it, and the loop below copies
        ' them from there, so the template keeps the last values chosen.
        SelectedTaskPreset = ActionsListBox.SelectedItem
        Dim SyncBeforeClose As Boolean = False
        Dim OpenDetached As Boolean = False
        Dim LeaveOpen As Boolean = False
        ' The marker used when the tool matches none of the five branches; each branch otherwise
        ' takes it from its dialog.
        Dim WorksetStatus As String = "[WorksetsOpen]"
        If SelectedTaskPreset.Tool = "Open" Then
            Dim OpenSettingsWindow As New Settings_Open

            OpenSettingsWindow.ShowDialog()
            If OpenSettingsWindow.HasCancelled Then
                Exit Sub
            Else
                SyncBeforeClose = OpenSettingsWindow.SyncBeforeClose
                OpenDetached = OpenSettingsWindow.OpenDetached
                LeaveOpen = OpenSettingsWindow.LeaveOpen
                WorksetStatus = OpenSettingsWindow.WorksetStatus
            End If

        ElseIf SelectedTaskPreset.Tool = "RVT/NWC Export" Then
            Dim ExportSettingsWindow As New Settings_Export

            ExportSettingsWindow.ShowDialog()
            If ExportSettingsWindow.HasCancelled Then
                Exit Sub
            Else
                SyncBeforeClose = ExportSettingsWindow.SyncBeforeClose
                OpenDetached = ExportSettingsWindow.OpenDetached
                LeaveOpen = ExportSettingsWindow.LeaveOpen
                WorksetStatus = ExportSettingsWindow.WorksetStatus
                SelectedTaskPreset.FunctionParameters = ExportSettingsWindow.FunctionParameters
            End If
        ElseIf SelectedTaskPreset.Tool = "Run C# Code" Then

            Dim CsharpSettingsWindow As New Settings_CSharp

            CsharpSettingsWindow.ShowDialog()
            If CsharpSettingsWindow.HasCancelled Then
                Exit Sub
            Else
                SyncBeforeClose = CsharpSettingsWindow.SyncBeforeClose
                OpenDetached = CsharpSettingsWindow.OpenDetached
                LeaveOpen = CsharpSettingsWindow.LeaveOpen
                WorksetStatus = CsharpSettingsWindow.WorksetStatus
                SelectedTaskPreset.CSFilePath = CsharpSettingsWindow.CSFilePath
            End If
        ElseIf SelectedTaskPreset.Tool = "Print Sheets" Then
            Dim PrintSettingsWindow As New Settings_Print

            ' Only the first selected model is used here: its name without a .rvt ending, checked
            ' case-insensitively, is handed to the dialog, and the loop exits at once.
            For Each Item In RecentModelsListBox.SelectedItems
                Dim modelitem As ModelListItem = DirectCast(Item, ModelListItem)
                PrintSettingsWindow.ModelName = modelitem.ModelFileName
                If PrintSettingsWindow.ModelName.ToLower.EndsWith(".rvt") Then
                    PrintSettingsWindow.ModelName = PrintSettingsWindow.ModelName.Substring(0, PrintSettingsWindow.ModelName.Length - 4)
                End If
                Exit For
            Next

            PrintSettingsWindow.ShowDialog()
            If PrintSettingsWindow.HasCancelled Then
                Exit Sub
            Else
                SyncBeforeClose = PrintSettingsWindow.SyncBeforeClose
                OpenDetached = PrintSettingsWindow.OpenDetached
                LeaveOpen = PrintSettingsWindow.LeaveOpen
                WorksetStatus = PrintSettingsWindow.WorksetStatus
                SelectedTaskPreset.FunctionParameters = PrintSettingsWindow.FunctionParameters
            End If
        ElseIf SelectedTaskPreset.Tool = "Display Clashes" Then
            Dim ClashSettingsWindow As New Settings_DisplayClashes
            For Each Item In RecentModelsListBox.SelectedItems
                Dim modelitem As ModelListItem = DirectCast(Item, ModelListItem)
                ClashSettingsWindow.ModelName = modelitem.ModelFileName
                If ClashSettingsWindow.ModelName.ToLower.EndsWith(".rvt") Then
                    ClashSettingsWindow.ModelName = ClashSettingsWindow.ModelName.Substring(0, ClashSettingsWindow.ModelName.Length - 4)
                End If
                Exit For
            Next

            ClashSettingsWindow.ShowDialog()
            If ClashSettingsWindow.HasCancelled Then
                Exit Sub
            Else
                SyncBeforeClose = ClashSettingsWindow.SyncBeforeClose
                OpenDetached = ClashSettingsWindow.OpenDetached
                LeaveOpen = ClashSettingsWindow.LeaveOpen
                WorksetStatus = ClashSettingsWindow.WorksetStatus
                SelectedTaskPreset.FunctionParameters = ClashSettingsWindow.FunctionParameters
            End If
        End If

        ' FirstModel records the first model's name without .rvt; wherever that name appears in
        ' the parameters, it is swapped for each later model's name.
        Dim FirstItem As Boolean = True
        Dim FirstModel As String = ""
        For Each Item In RecentModelsListBox.SelectedItems
            Dim modelitem As ModelListItem = DirectCast(Item, ModelListItem)
            Dim NewSelectedTaskPreset As TaskPreset
            ' Each model starts again from the template's parameters, so the replacements do not
            ' build on one another across models.
            Dim ListedTaskParameters As String = SelectedTaskPreset.FunctionParameters
            If FirstItem Then
                FirstModel = modelitem.ModelFileName
                FirstItem = False
                If FirstModel.ToLower.EndsWith(".rvt") Then
                    FirstModel = FirstModel.Substring(0, FirstModel.Length - 4)
                End If

            Else
                If Not FirstModel = "" Then
                    Dim ThisModel As String = modelitem.ModelFileName
                    If Not ThisModel = "" Then
                        If ThisModel.ToLower.EndsWith(".rvt") Then
                            ThisModel = ThisModel.Substring(0, ThisModel.Length - 4)
                        End If
                        ' Plain case-sensitive substring replacement: if the first model is
                        ' Tower.rvt and the parameters contain Tower, then for Podium.rvt every
                        ' Tower in them becomes Podium, including Tower inside any longer word.
                        ListedTaskParameters = ListedTaskParameters.Replace(FirstModel, ThisModel)
                    End If
                End If

            End If
            ' VB And evaluates both sides, so Integer.Parse runs on every model's Year whatever
            ' the tool, and a Year that is not an integer throws out of this method. Models before
            ' 2022 are skipped with a message only for Print Sheets and Display Clashes; the other
            ' selected models are still queued.
            If Integer.Parse(modelitem.Year) < 2022 And SelectedTaskPreset.Tool = "Print Sheets" Then
                MsgBox("Printing to PDF is not supported in Revit " & modelitem.Year & "." & vbNewLine & "Model: " & modelitem.ModelFileName & ".")
            ElseIf Integer.Parse(modelitem.Year) < 2022 And SelectedTaskPreset.Tool = "Display Clashes" Then
                MsgBox("Printing Clashes to PDF is not supported in Revit " & modelitem.Year & "." & vbNewLine & "Model: " & modelitem.ModelFileName & ".")
            Else

                NewSelectedTaskPreset = New TaskPreset
                NewSelectedTaskPreset.PresetName = ""
                NewSelectedTaskPreset.ModelName = modelitem.ModelFileName
                NewSelectedTaskPreset.CentralPath = modelitem.CentralPath
                NewSelectedTaskPreset.RevitVersion = modelitem.Year
                NewSelectedTaskPreset.ProjectGUID = modelitem.MyDocProjectGUID
                NewSelectedTaskPreset.ModelGUID = modelitem.MyDocModelGUID
                NewSelectedTaskPreset.Tool = SelectedTaskPreset.Tool
                ' Appends the dialog's workset marker, giving for example
                ' AutomatedExport[WorksetsClosed]; EditTaskSettings later reads and replaces this
                ' marker.
                NewSelectedTaskPreset.RFFunction = SelectedTaskPreset.RFFunction & WorksetStatus
                ' The per-model parameters, with the first model's name already swapped for this
                ' one.
                NewSelectedTaskPreset.FunctionParameters = ListedTaskParameters
                NewSelectedTaskPreset.CSFilePath = SelectedTaskPreset.CSFilePath
                NewSelectedTaskPreset.Creator = SelectedTaskPreset.Creator
                NewSelectedTaskPreset.OpenDetached = OpenDetached
                ' The cloud region comes from the model entry, not from the action template.
                NewSelectedTaskPreset.BIM360CloudRegion = modelitem.MyDocBIM360Region
                NewSelectedTaskPreset.SyncBeforeClose = SyncBeforeClose
                NewSelectedTaskPreset.LeaveOpen = LeaveOpen
                If Not SavingToPreset Then
                    AllAutomationListboxItems.Add(NewSelectedTaskPreset)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Opens the dialog for CurrentAction's tool prefilled from its stored flags, workset marker
    ''' and parameters, then writes the dialog's choices back into the same object and returns it.
    ''' On cancel the object is returned untouched.
    ''' </summary>
    Private Function EditTaskSettings(CurrentAction As TaskPreset) As TaskPreset

        Dim SyncBeforeClose As Boolean = False
        Dim OpenDetached As Boolean = False
        Dim LeaveOpen As Boolean = False
        Dim WorksetStatus As String = "[WorksetsOpen]"

        If CurrentAction.Tool = "Open" Then
            Dim OpenSettingsWindow As New Settings_Open

            OpenSettingsWindow.OpenDetachedCheckbox.IsChecked = CurrentAction.OpenDetached
            OpenSettingsWindow.SyncAfterActionCheckbox.IsChecked = CurrentAction.SyncBeforeClose
            OpenSettingsWindow.LeaveOpenCheckbox.IsChecked = CurrentAction.LeaveOpen
            ' Workset state is read from the marker in RFFunction; anything other than the closed
            ' or last-viewed markers, including no marker at all, selects all-open.
            If CurrentAction.RFFunction.Contains("[WorksetsClosed]") Then
                OpenSettingsWindow.WorksetsAllClosedRadioButton.IsChecked = True
            ElseIf CurrentAction.RFFunction.Contains("[WorksetsLastViewed]") Then
                OpenSettingsWindow.WorksetsLastViewedRadioButton.IsChecked = True
            Else
                OpenSettingsWindow.WorksetsAllOpenRadioButton.IsChecked = True
            End If
            OpenSettingsWindow.ShowDialog()
            If OpenSettingsWindow.HasCancelled Then
                Return CurrentAction
            Else
                SyncBeforeClose = OpenSettingsWindow.SyncBeforeClose
                OpenDetached = OpenSettingsWindow.OpenDetached
                LeaveOpen = OpenSettingsWindow.LeaveOpen
                WorksetStatus = OpenSettingsWindow.WorksetStatus
            End If

        ElseIf CurrentAction.Tool = "RVT/NWC Export" Then
            Dim ExportSettingsWindow As New Settings_Export

            ExportSettingsWindow.OpenDetachedCheckbox.IsChecked = CurrentAction.OpenDetached
            ExportSettingsWindow.SyncAfterActionCheckbox.IsChecked = CurrentAction.SyncBeforeClose
            ExportSettingsWindow.LeaveOpenCheckbox.IsChecked = CurrentAction.LeaveOpen
            If CurrentAction.RFFunction.Contains("[WorksetsClosed]") Then
                ExportSettingsWindow.WorksetsAllClosedRadioButton.IsChecked = True
            ElseIf CurrentAction.RFFunction.Contains("[WorksetsLastViewed]") Then
                ExportSettingsWindow.WorksetsLastViewedRadioButton.IsChecked = True
            Else
                ExportSettingsWindow.WorksetsAllOpenRadioButton.IsChecked = True
            End If


            Dim ShowLinksWarning As Boolean = False

            Dim ExportCurrentModel As String = ""
            Dim LinksToExport As String = ""
            Dim ExportRvtDetached As String = ""
            Dim RemoveAllCADLinks As String = ""
            Dim PutLinksInSubfolder As String = ""
            Dim LinksSubFolderName As String = ""
            Dim ExportNWC As String = ""
            Dim CoordinateSystem As String = ""
            Dim NWCWholeProject As String = ""
            Dim NWCDivideIntoLevels As String = ""
            Dim NWCExportViewName As String = ""
            Dim SaveLocation As String = ""

            ' Quoted fields are honoured, so "[ALL]", the links subfolder, the save location and
            ' the quoted empty value come back without their quotes, and a comma inside a quoted
            ' field does not shift the later fields.
            Using Reader As New Microsoft.VisualBasic.FileIO.TextFieldParser(New StringReader(CurrentAction.FunctionParameters))
                Reader.Delimiters = {","}
                Reader.HasFieldsEnclosedInQuotes = True
                Dim currentRow As String() = Reader.ReadFields()
                ' Needs at least thirteen fields; a shorter row leaves every export control as the
                ' dialog set it. Columns here are 0 current model, 1 links, 2 RVT detached, 3
                ' remove CAD, 4 links subfolder flag, 5 subfolder name, 6 NWC, 7 coordinates, 8
                ' whole project, 9 divide into levels, 10 view name, 11 convert links and 12 save
                ' location.
                If (currentRow.Length > 12) Then
                    ExportCurrentModel = currentRow(0)
                    LinksToExport = currentRow(1)
                    ExportRvtDetached = currentRow(2)
                    RemoveAllCADLinks = currentRow(3)
                    PutLinksInSubfolder = currentRow(4)
                    LinksSubFolderName = currentRow(5)
                    ExportNWC = currentRow(6)
                    CoordinateSystem = currentRow(7)
                    NWCWholeProject = currentRow(8)
                    NWCDivideIntoLevels = currentRow(9)
                    NWCExportViewName = currentRow(10)
                    Dim NWCConvertLinks As String = currentRow(11)
                    SaveLocation = currentRow(12)

                    ' Only 0 clears the box; any other value, including an empty one, checks it.
                    If ExportCurrentModel = "0" Then
                        ExportSettingsWindow.ExportCurrentModelCheckbox.IsChecked = False
                    Else
                        ExportSettingsWindow.ExportCurrentModelCheckbox.IsChecked = True
                    End If

                    ' Empty clears the all-links box and [ALL] checks it; any other value is a
                    ' named link list the box cannot show, so the warning label is raised and the
                    ' box keeps the dialog's state.
                    If LinksToExport = "" Then
                        ExportSettingsWindow.ExportAllLinksCheckbox.IsChecked = False
                    ElseIf LinksToExport = "[ALL]" Then
                        ExportSettingsWindow.ExportAllLinksCheckbox.IsChecked = True
                    Else
                        ShowLinksWarning = True
                    End If

                    ' Same rule as the current-model box: only 0 clears it.
                    If ExportRvtDetached = "0" Then
                        ExportSettingsWindow.ExportRVTDetachedCheckbox.IsChecked = False
                    Else
                        ExportSettingsWindow.ExportRVTDetachedCheckbox.IsChecked = True
                    End If
                    ' Here the rule is reversed: only 1 checks the box and anything else clears
                    ' it, as for the subfolder, NWC, levels and convert-links boxes below.
                    If RemoveAllCADLinks = "1" Then
                        ExportSettingsWindow.RemoveAllCADCheckbox.IsChecked = True
                    Else
                        ExportSettingsWindow.RemoveAllCADCheckbox.IsChecked = False
                    End If

                    If PutLinksInSubfolder = "1" Then
                        ExportSettingsWindow.PutLinksInSubfolderCheckbox.IsChecked = True
                    Else
                        ExportSettingsWindow.PutLinksInSubfolderCheckbox.IsChecked = False
                    End If
                    ' An empty subfolder name keeps the dialog's own text.
                    If Not LinksSubFolderName = "" Then
                        ExportSettingsWindow.LinksSubfolderTextbox.Text = LinksSubFolderName
                    End If

                    If ExportNWC = "1" Then
                        ExportSettingsWindow.ExportNWCCheckbox.IsChecked = True
                    Else
                        ExportSettingsWindow.ExportNWCCheckbox.IsChecked = False
                    End If

                    ' 0 selects internal coordinates; any other value selects shared.
                    If CoordinateSystem = "0" Then
                        ExportSettingsWindow.CoordinatesSharedRadioButton.IsChecked = False
                        ExportSettingsWindow.CoordinatesInternalRadioButton.IsChecked = True
                    Else
                        ExportSettingsWindow.CoordinatesSharedRadioButton.IsChecked = True
                        ExportSettingsWindow.CoordinatesInternalRadioButton.IsChecked = False
                    End If

                    ' When the NWC export is limited to a view and a view name is stored, the
                    ' warning is raised as well; the view name itself is not put into the dialog.
                    If NWCWholeProject = "0" Then
                        ExportSettingsWindow.NWCWholeProjectCheckbox.IsChecked = False
                        If Not NWCExportViewName = "" Then
                            ShowLinksWarning = True
                        End If

                    Else
                        ExportSettingsWindow.NWCWholeProjectCheckbox.IsChecked = True
                    End If

                    If NWCDivideIntoLevels = "1" Then
                        ExportSettingsWindow.NWCDivideIntoLevelsCheckbox.IsChecked = True
                    Else
                        ExportSettingsWindow.NWCDivideIntoLevelsCheckbox.IsChecked = False
                    End If

                    If NWCConvertLinks = "1" Then
                        ExportSettingsWindow.NWCConvertLinksCheckbox.IsChecked = True
                    Else
                        ExportSettingsWindow.NWCConvertLinksCheckbox.IsChecked = False
                    End If

                    ' An empty save location keeps the dialog's default text.
                    If Not SaveLocation = "" Then
                        ExportSettingsWindow.SaveLocationTextBox.Text = SaveLocation
                    End If

                End If

            End Using

            ' Raised by a named link list or by a stored NWC view name.
            If ShowLinksWarning Then
                ExportSettingsWindow.WarningLabel.Visibility = Visibility.Visible
            End If

            ExportSettingsWindow.ShowDialog()
            If ExportSettingsWindow.HasCancelled Then
                Return CurrentAction
            Else
                SyncBeforeClose = ExportSettingsWindow.SyncBeforeClose
                OpenDetached = ExportSettingsWindow.OpenDetached
                LeaveOpen = ExportSettingsWindow.LeaveOpen
                WorksetStatus = ExportSettingsWindow.WorksetStatus
                ' The dialog's FunctionParameters replace the stored string whole, so the dialog
                ' decides the final column order.
                CurrentAction.FunctionParameters = ExportSettingsWindow.FunctionParameters
            End If
        ElseIf CurrentAction.Tool = "Run C# Code" Then

            Dim CsharpSettingsWindow As New Settings_CSharp

            ' The stored C# file path prefills the dialog's path box.
            CsharpSettingsWindow.SaveLocationTextBox.Text = CurrentAction.CSFilePath
            CsharpSettingsWindow.OpenDetachedCheckbox.IsChecked = CurrentAction.OpenDetached
            CsharpSettingsWindow.SyncAfterActionCheckbox.IsChecked = CurrentAction.SyncBeforeClose
            CsharpSettingsWindow.LeaveOpenCheckbox.IsChecked = CurrentAction.LeaveOpen
            If CurrentAction.RFFunction.Contains("[WorksetsClosed]") Then
                CsharpSettingsWindow.WorksetsAllClosedRadioButton.IsChecked = True
            ElseIf CurrentAction.RFFunction.Contains("[WorksetsLastViewed]") Then
                CsharpSettingsWindow.WorksetsLastViewedRadioButton.IsChecked = True
            Else
                CsharpSettingsWindow.WorksetsAllOpenRadioButton.IsChecked = True
            End If

            CsharpSettingsWindow.ShowDialog()
            If CsharpSettingsWindow.HasCancelled Then
                Return CurrentAction
            Else
                SyncBeforeClose = CsharpSettingsWindow.SyncBeforeClose
                OpenDetached = CsharpSettingsWindow.OpenDetached
                LeaveOpen = CsharpSettingsWindow.LeaveOpen
                WorksetStatus = CsharpSettingsWindow.WorksetStatus
                CurrentAction.CSFilePath = CsharpSettingsWindow.CSFilePath
            End If
        ElseIf CurrentAction.Tool = "Print Sheets" Then
            Dim PrintSettingsWindow As New Settings_Print
            PrintSettingsWindow.OpenDetachedCheckbox.IsChecked = CurrentAction.OpenDetached
            PrintSettingsWindow.SyncAfterActionCheckbox.IsChecked = CurrentAction.SyncBeforeClose
            PrintSettingsWindow.LeaveOpenCheckbox.IsChecked = CurrentAction.LeaveOpen
            If CurrentAction.RFFunction.Contains("[WorksetsClosed]") Then
                PrintSettingsWindow.WorksetsAllClosedRadioButton.IsChecked = True
            ElseIf CurrentAction.RFFunction.Contains("[WorksetsLastViewed]") Then
                PrintSettingsWindow.WorksetsLastViewedRadioButton.IsChecked = True
            Else
                PrintSettingsWindow.WorksetsAllOpenRadioButton.IsChecked = True
            End If

            ' Defaults that stand when the stored parameters are too short to parse.
            Dim SheetSet As String = "AllSheets"
            Dim SheetSetName As String = ""
            Dim SheetCreateSubFolder As String = "0"
            Dim SheetExportGrouping As String = "AllSheetsCombined"
            Dim SheetExportGroupingNumChar As String = "0"
            Dim SheetExportPDFsLocation As String = ""
            Dim gdiImageQuality As String = ""
            Dim gdiColorMode As String = ""
            Dim gdiRasterOption As String = "Vector"
            Dim gdiRasterColorsBlue As String = "1"
            Dim gdiRasterHideRefPlanes As String = "1"
            Dim gdiRasterHideTags As String = "1"
            Dim gdiRasterHideRegionEdges As String = "0"
            Dim gdiRasterHideScopeBox As String = "1"
            Dim gdiRasterHideCropBoundaries As String = "1"
            Dim gdiRasterReplaceHalftone As String = "0"
            Dim PrintLinkedSheets As String = ""
            Using Reader As New Microsoft.VisualBasic.FileIO.TextFieldParser(New StringReader(CurrentAction.FunctionParameters))
                Reader.Delimiters = {","}
                Reader.HasFieldsEnclosedInQuotes = True
                Dim currentRow As String() = Reader.ReadFields()
                ' Needs at least twenty-four fields; column 24, the dated-subfolder flag, is read
                ' only when present, so a 24-column row loads with that flag at 0.
                If (currentRow.Length > 23) Then
                    SheetSet = currentRow(0)
                    SheetSetName = currentRow(1)
                    PrintLinkedSheets = currentRow(2)
                    SheetExportGrouping = currentRow(3)
                    SheetExportGroupingNumChar = currentRow(4)
                    SheetExportPDFsLocation = currentRow(5)
                    Dim PaperSource As String = currentRow(6)
                    Dim Scaling As String = currentRow(7)
                    Dim ZoomPercentage As String = currentRow(8)
                    Dim AlignmentToPrintingArea As String = currentRow(9)
                    Dim DrawingAreaSizeForPrintingArea As String = currentRow(10)
                    gdiImageQuality = currentRow(11)
                    gdiColorMode = currentRow(12)
                    gdiRasterOption = currentRow(13)
                    gdiRasterColorsBlue = currentRow(14)
                    gdiRasterHideRefPlanes = currentRow(15)
                    gdiRasterHideTags = currentRow(16)
                    gdiRasterHideRegionEdges = currentRow(17)
                    gdiRasterHideScopeBox = currentRow(18)
                    gdiRasterHideCropBoundaries = currentRow(19)
                    gdiRasterReplaceHalftone = currentRow(20)
                    Dim ColorDepth As String = currentRow(21)
                    Dim HiddenLineViews As String = currentRow(22)
                    Dim ReplaceHalftoneWithThinLines2 As String = currentRow(23)
                    If currentRow.Length > 24 Then
                        SheetCreateSubFolder = currentRow(24)
                    End If
                    PrintSettingsWindow.RasterQualityComboBox.Text = gdiImageQuality
                    PrintSettingsWindow.ColorsComboBox.Text = gdiColorMode
                    If gdiRasterOption = "Raster" Then
                        PrintSettingsWindow.RasterRadioButton.IsChecked = True
                    End If

                    ' These checks change a control only when the stored value differs from the
                    ' fallback above (1 for blue links and the hide options, 0 for region edges
                    ' and halftone, Vector for raster); otherwise the control keeps the dialog's
                    ' own state.
                    If gdiRasterColorsBlue = "0" Then
                        PrintSettingsWindow.LinksInBlueCheckbox.IsChecked = False
                    End If
                    If gdiRasterHideRefPlanes = "0" Then
                        PrintSettingsWindow.HideRefPlanesCheckbox.IsChecked = False
                    End If
                    If gdiRasterHideTags = "0" Then
                        PrintSettingsWindow.HideUnreferencedViewTagsCheckbox.IsChecked = False
                    End If
                    If gdiRasterHideRegionEdges = "1" Then
                        PrintSettingsWindow.MaskRegionEdgesCheckbox.IsChecked = True
                    End If
                    If gdiRasterHideScopeBox = "0" Then
                        PrintSettingsWindow.HideScopeBoxesCheckbox.IsChecked = False
                    End If
                    If gdiRasterHideCropBoundaries = "0" Then
                        PrintSettingsWindow.HideCropBoundariesCheckbox.IsChecked = False
                    End If
                    If gdiRasterReplaceHalftone = "1" Then
                        PrintSettingsWindow.ReplaceHalftoneCheckbox.IsChecked = True
                    End If
                    ' One stored field serves both the print-set name and the starts-with text, so
                    ' both boxes receive it.
                    PrintSettingsWindow.SheetSetNameTextBox.Text = SheetSetName
                    PrintSettingsWindow.SheetStartCharactersTextBox.Text = SheetSetName
                    If SheetSet = "AllSheets" Then
                        PrintSettingsWindow.SheetsAllRadioButton.IsChecked = True
                    ElseIf SheetSet = "SheetsThatStartWith" Then
                        PrintSettingsWindow.SheetsThatStartWithRadioButton.IsChecked = True
                    ElseIf SheetSet = "PrintSetNamed" Then
                        PrintSettingsWindow.PrintSetNamedRadioButton.IsChecked = True
                    End If
                    If PrintLinkedSheets = "1" Then
                        PrintSettingsWindow.PrintLinkedSheetsCheckbox.IsChecked = True
                    End If
                    If SheetCreateSubFolder = "1" Then
                        PrintSettingsWindow.CreateDatedSubfolder.IsChecked = True
                    End If
                    ' Likewise the grouping character count fills both grouping text boxes.
                    PrintSettingsWindow.GroupPDFByCharNumTextBox.Text = SheetExportGroupingNumChar
                    PrintSettingsWindow.GroupPDFByCharNumTextBox2.Text = SheetExportGroupingNumChar
                    ' A grouping value matching none of these names leaves the dialog's default
                    ' choice.
                    If SheetExportGrouping = "AllSheetsCombined" Then
                        PrintSettingsWindow.SaveAsSingleFileRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "IndividualSheets" Then
                        PrintSettingsWindow.SaveAsIndividualFilesRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "IndividualSheetsReverseName" Then
                        PrintSettingsWindow.SaveAsIndividualFilesReverseNameRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "IndividualSheetsNumOnly" Then
                        PrintSettingsWindow.SaveAsIndividualFilesSheetNumOnlyRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "IndividualSheetsNumAndName" Then
                        PrintSettingsWindow.SaveAsIndividualFilesSheetNumAndNameRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "GroupSheets" Then
                        PrintSettingsWindow.GroupSheetsRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "GroupSheetsReverseName" Then
                        PrintSettingsWindow.GroupSheetsReverseNameRadioButton.IsChecked = True
                    End If

                    PrintSettingsWindow.SaveLocationTextBox.Text = SheetExportPDFsLocation

                End If


            End Using

            PrintSettingsWindow.ShowDialog()
            If PrintSettingsWindow.HasCancelled Then
                Return CurrentAction
            Else
                SyncBeforeClose = PrintSettingsWindow.SyncBeforeClose
                OpenDetached = PrintSettingsWindow.OpenDetached
                LeaveOpen = PrintSettingsWindow.LeaveOpen
                WorksetStatus = PrintSettingsWindow.WorksetStatus
                ' The dialog's parameter string replaces the stored one whole.
                CurrentAction.FunctionParameters = PrintSettingsWindow.FunctionParameters
            End If
        ElseIf CurrentAction.Tool = "Display Clashes" Then
            Dim ClashSettingsWindow As New Settings_DisplayClashes

            ClashSettingsWindow.OpenDetachedCheckbox.IsChecked = CurrentAction.OpenDetached
            ClashSettingsWindow.SyncAfterActionCheckbox.IsChecked = CurrentAction.SyncBeforeClose
            ClashSettingsWindow.LeaveOpenCheckbox.IsChecked = CurrentAction.LeaveOpen
            If CurrentAction.RFFunction.Contains("[WorksetsClosed]") Then
                ClashSettingsWindow.WorksetsAllClosedRadioButton.IsChecked = True
            ElseIf CurrentAction.RFFunction.Contains("[WorksetsLastViewed]") Then
                ClashSettingsWindow.WorksetsLastViewedRadioButton.IsChecked = True
            Else
                ClashSettingsWindow.WorksetsAllOpenRadioButton.IsChecked = True
            End If

            Dim SheetSet As String = "AllSheets"
            Dim SheetSetName As String = ""
            Dim SheetExportGrouping As String = "AllSheetsCombined"
            Dim SheetExportGroupingNumChar As String = "0"
            Dim SheetExportPDFsLocation As String = ""
            Using Reader As New Microsoft.VisualBasic.FileIO.TextFieldParser(New StringReader(CurrentAction.FunctionParameters))
                Reader.Delimiters = {","}
                Reader.HasFieldsEnclosedInQuotes = True
                Dim currentRow As String() = Reader.ReadFields()
                ' Needs at least eight fields: 0 sheet set, 1 set name or prefix, 2 host-name
                ' filter, 3 grouping, 4 grouping character count, 5 PDF folder, 6 print-all flag
                ' and 7 dated-subfolder flag.
                If (currentRow.Length > 7) Then
                    SheetSet = currentRow(0)
                    SheetSetName = currentRow(1)
                    Dim FilterByHostName = currentRow(2)
                    SheetExportGrouping = currentRow(3)
                    SheetExportGroupingNumChar = currentRow(4)
                    SheetExportPDFsLocation = currentRow(5)
                    Dim PrintAllSheets = currentRow(6)
                    Dim DatedSubfolder = currentRow(7)

                    ClashSettingsWindow.SheetSetNameTextBox.Text = SheetSetName
                    ClashSettingsWindow.SheetStartCharactersTextBox.Text = SheetSetName
                    If SheetSet = "AllSheets" Then
                        ClashSettingsWindow.SheetsAllRadioButton.IsChecked = True
                    ElseIf SheetSet = "SheetsThatStartWith" Then
                        ClashSettingsWindow.SheetsThatStartWithRadioButton.IsChecked = True
                    ElseIf SheetSet = "PrintSetNamed" Then
                        ClashSettingsWindow.PrintSetNamedRadioButton.IsChecked = True
                    End If
                    ' The two flags only switch their controls on for 1; other values leave the
                    ' dialog's state.
                    If DatedSubfolder = "1" Then
                        ClashSettingsWindow.CreateDatedSubfolder.IsChecked = True
                    End If
                    If PrintAllSheets = "1" Then
                        ClashSettingsWindow.PrintAllSheetsRadioButton.IsChecked = True
                    End If

                    ClashSettingsWindow.GroupPDFByCharNumTextBox.Text = SheetExportGroupingNumChar
                    ClashSettingsWindow.GroupPDFByCharNumTextBox2.Text = SheetExportGroupingNumChar
                    If SheetExportGrouping = "AllSheetsCombined" Then
                        ClashSettingsWindow.SaveAsSingleFileRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "IndividualSheets" Then
                        ClashSettingsWindow.SaveAsIndividualFilesRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "IndividualSheetsReverseName" Then
                        ClashSettingsWindow.SaveAsIndividualFilesReverseNameRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "IndividualSheetsNumOnly" Then
                        ClashSettingsWindow.SaveAsIndividualFilesSheetNumOnlyRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "IndividualSheetsNumAndName" Then
                        ClashSettingsWindow.SaveAsIndividualFilesSheetNumAndNameRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "GroupSheets" Then
                        ClashSettingsWindow.GroupSheetsRadioButton.IsChecked = True
                    ElseIf SheetExportGrouping = "GroupSheetsReverseName" Then
                        ClashSettingsWindow.GroupSheetsReverseNameRadioButton.IsChecked = True
                    End If

                    ClashSettingsWindow.SaveLocationTextBox.Text = SheetExportPDFsLocation

                End If


            End Using

            ClashSettingsWindow.ShowDialog()
            If ClashSettingsWindow.HasCancelled Then
                Return CurrentAction
            Else
                SyncBeforeClose = ClashSettingsWindow.SyncBeforeClose
                OpenDetached = ClashSettingsWindow.OpenDetached
                LeaveOpen = ClashSettingsWindow.LeaveOpen
                WorksetStatus = ClashSettingsWindow.WorksetStatus
                CurrentAction.FunctionParameters = ClashSettingsWindow.FunctionParameters
            End If
        End If

        ' All three markers are stripped before the new one is appended, so RFFunction ends with
        ' exactly one: PrintSheets[WorksetsOpen] edited to closed becomes
        ' PrintSheets[WorksetsClosed]. A Tool matching none of the five names reaches this point
        ' with the defaults, so its flags become False and its marker [WorksetsOpen].
        CurrentAction.RFFunction = CurrentAction.RFFunction.Replace("[WorksetsClosed]", "")
        CurrentAction.RFFunction = CurrentAction.RFFunction.Replace("[WorksetsLastViewed]", "")
        CurrentAction.RFFunction = CurrentAction.RFFunction.Replace("[WorksetsOpen]", "")
        CurrentAction.RFFunction = CurrentAction.RFFunction & WorksetStatus
        CurrentAction.OpenDetached = OpenDetached
        CurrentAction.SyncBeforeClose = SyncBeforeClose
        CurrentAction.LeaveOpen = LeaveOpen

        Return CurrentAction
    End Function

    ''' <summary>
    ''' Writes each queued task to the shared queue file, skipping exact duplicates, then starts one
    ''' Revit process per distinct version listed there. Versions are read from the whole file, so
    ''' tasks written earlier and still listed also cause their versions to start.
    ''' </summary>
    Private Sub RunNowButton_Click(sender As Object, e As RoutedEventArgs) Handles RunNowButton.Click

        If AllAutomationListboxItems.Count > 0 Then
            For Each Task In AllAutomationListboxItems
                WriteTaskToCurrentRevitTasksFile(Task)
            Next
        Else
            MsgBox("Add Automation Tasks to the queue before clicking 'Run Now'", vbOKOnly, "No Tasks in Queue")
            Exit Sub
        End If
        OpenRevitVersionsForCurrentTaskFile()
        ' Uses the Windows Forms MessageBox to get the information icon; the queue in the window
        ' is kept after sending.
        System.Windows.Forms.MessageBox.Show("Sent Tasks to Revit.  Please wait for Revit to load." & vbNewLine & vbNewLine & "If Revit does not open, ensure that LorvoVex are installed and that Revit is installed in the default installation path.", "Automations Started", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Asterisk)

    End Sub

    Private Sub RemoveFromAutomationListButton_Click(sender As Object, e As RoutedEventArgs) Handles RemoveFromAutomationListButton.Click
        ' Removes the selected tasks from the queue list and then rebinds so the box reflects the
        ' change.
        For Each item In AutomationListBox.SelectedItems
            Dim PresetToRemove As TaskPreset
            PresetToRemove = item
            AllAutomationListboxItems.Remove(PresetToRemove)
        Next
        AutomationListBox.ItemsSource = AllAutomationListboxItems
        AutomationListBox.Items.Refresh()
    End Sub

    Private Sub ClearAllLabel_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles ClearAllLabel.MouseUp
        ' Empties the queue; the queue file on disk is not touched.
        AllAutomationListboxItems.Clear()
        AutomationListBox.ItemsSource = AllAutomationListboxItems
        AutomationListBox.Items.Refresh()
    End Sub

    Private Sub ViewPresetsLabel_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles ViewPresetsLabel.MouseUp
        ' Opens the presets file in its associated program through the shell.
        Dim LocationToOpen As String = MyDocsPath & "\RFTools Files\RFAutomation\RFAutomationPresets.txt"
        Dim processToOpenText As New ProcessStartInfo With {
                   .UseShellExecute = True,
                   .FileName = LocationToOpen
                       }
        Process.Start(processToOpenText)
    End Sub

    Private Sub ViewModelHistoryLabel_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles ViewModelHistoryLabel.MouseUp
        ' Opens the model history file the same way; the list box is not reloaded afterwards.
        Dim LocationToOpen As String = MyDocsPath & "\RFTools Files\RFAutomation\ModelOpenHistory.txt"
        Dim processToOpenText As New ProcessStartInfo With {
                   .UseShellExecute = True,
                   .FileName = LocationToOpen
                       }
        Process.Start(processToOpenText)
    End Sub

    ''' <summary>
    ''' Registers a Windows scheduled task that reruns this program with a new input file holding
    ''' the queue. The dialog loop repeats until the time and date parse or the user cancels; the
    ''' input file is then written and the task is registered under the task name plus the user's
    ''' SID.
    ''' </summary>
    Private Sub ScheduleButton_Click(sender As Object, e As RoutedEventArgs) Handles ScheduleButton.Click
        If AllAutomationListboxItems.Count > 0 Then
            Dim taskAction As String = ""
            Dim taskModel As String = ""
            ' The first queued task supplies the default name and description shown in the dialog.
            For Each Task In AllAutomationListboxItems
                taskAction = Task.Tool
                taskModel = Task.ModelName
                Exit For
            Next
            Try
                ' Continue While opens a fresh dialog after invalid input, so its fields return to
                ' these defaults rather than keeping the user's edits.
                While True
                    Dim settingsWindow As New Settings_Schedule()
                    settingsWindow.TaskNameTextBox.Text = "RF Automator_" & taskModel & "_" & taskAction
                    settingsWindow.TaskDescriptionTextBox.Text = "Run Action: [" & taskAction & "] for model [" & taskModel & "]"
                    If AllAutomationListboxItems.Count > 1 Then
                        settingsWindow.TaskDescriptionTextBox.Text = settingsWindow.TaskDescriptionTextBox.Text & " and " & (AllAutomationListboxItems.Count - 1).ToString & " other actions."
                    End If
                    settingsWindow.SaveLocationTextBox.Text = MyDocsPath & "\RFTools Files\RFAutomation\Scheduled Tasks"
                    settingsWindow.ShowDialog()
                    If settingsWindow.HasCancelled Then Exit Sub

                    ' Characters not allowed in file names become underscores, because the same
                    ' name is used for the input file.
                    Dim InputTaskName As String = ValidateFileName(settingsWindow.TaskNameTextBox.Text)
                    Dim TaskDescription As String = settingsWindow.TaskDescriptionTextBox.Text
                    Dim user = System.Security.Principal.WindowsIdentity.GetCurrent()
                    ' The SID string; appended to the registered task name so the same name used
                    ' by different users registers as separate tasks.
                    Dim SchedulerUserName As String = System.Security.Principal.WindowsIdentity.GetCurrent().User.Value
                    Dim CurrentUserName = user.Name

                    Using ts = New Microsoft.Win32.TaskScheduler.TaskService
                        Dim task As Microsoft.Win32.TaskScheduler.TaskDefinition = ts.NewTask
                        task.RegistrationInfo.Description = TaskDescription
                        ' InteractiveToken runs the task in the logged-on user's session without a
                        ' stored password.
                        task.Principal.LogonType = Microsoft.Win32.TaskScheduler.TaskLogonType.InteractiveToken

                        ' One trigger is added, chosen by the checked radio button; with none
                        ' checked no trigger is added.
                        If settingsWindow.TomorrowRadioButton.IsChecked = True Then
                            Dim inputtimestring As String = settingsWindow.TimeTextBox.Text
                            Dim currenttime As DateTime
                            ' TryParse guards the Parse below; only the hour and minute of the
                            ' parsed value are used, and seconds are dropped.
                            If Not DateTime.TryParse(inputtimestring, currenttime) Then
                                MsgBox("Invalid time entered. Please enter a valid time.", vbOKOnly, "Invalid Time")
                                Continue While
                            End If
                            Dim ScheduledTimeAsTime As DateTime = DateTime.Parse(inputtimestring)
                            Dim tomorrowTrigger As New Microsoft.Win32.TaskScheduler.TimeTrigger
                            ' Tomorrow at the entered time: 6:30 PM gives tomorrow's date at
                            ' 18:30.
                            tomorrowTrigger.StartBoundary = Date.Today.AddDays(1).AddHours(ScheduledTimeAsTime.Hour).AddMinutes(ScheduledTimeAsTime.Minute)
                            task.Triggers.Add(tomorrowTrigger)
                        ElseIf settingsWindow.OneTimeRadioButton.IsChecked = True Then
                            Dim inputtimestring As String = settingsWindow.TimeTextBox2.Text
                            Dim currenttime As DateTime
                            If Not DateTime.TryParse(inputtimestring, currenttime) Then
                                MsgBox("Invalid time entered. Please enter a valid time.", vbOKOnly, "Invalid Time")
                                Continue While
                            End If
                            Dim ScheduledTimeAsTime As DateTime = DateTime.Parse(inputtimestring)
                            ' With no date picked, the empty Nullable formats as an empty string,
                            ' TryParse fails and the date message is shown.
                            Dim datestring As String = settingsWindow.OneTimeDatePicker.SelectedDate.ToString
                            Dim datestringToDate As Date
                            If Not DateTime.TryParse(datestring, datestringToDate) Then
                                MsgBox("Invalid date entered. Please enter a valid date.", vbOKOnly, "Invalid Date")
                                Continue While
                            End If
                            Dim OneTimeDateAsDate As Date = settingsWindow.OneTimeDatePicker.SelectedDate.Value
                            Dim oneTimeTrigger As New Microsoft.Win32.TaskScheduler.TimeTrigger
                            ' Date from the picker, hour and minute from the time box, seconds
                            ' zero.
                            oneTimeTrigger.StartBoundary = New Date(OneTimeDateAsDate.Year, OneTimeDateAsDate.Month, OneTimeDateAsDate.Day,
                                                          ScheduledTimeAsTime.Hour, ScheduledTimeAsTime.Minute, 0)
                            task.Triggers.Add(oneTimeTrigger)
                        ElseIf settingsWindow.WeeklyRadioButton.IsChecked = True Then
                            Dim inputtimestring As String = settingsWindow.TimeTextBox3.Text
                            Dim currenttime As DateTime
                            If Not DateTime.TryParse(inputtimestring, currenttime) Then
                                MsgBox("Invalid time entered. Please enter a valid time.", vbOKOnly, "Invalid Time")
                                Continue While
                            End If
                            Dim ScheduledTimeAsTime As DateTime = DateTime.Parse(inputtimestring)
                            ' Built for Sunday every week, then set to Friday; the combo box text
                            ' picks the day, and Friday or any unlisted text leaves Friday.
                            Dim weeklyTrigger As New Microsoft.Win32.TaskScheduler.WeeklyTrigger(Microsoft.Win32.TaskScheduler.DaysOfTheWeek.Sunday, 1)
                            weeklyTrigger.DaysOfWeek = Microsoft.Win32.TaskScheduler.DaysOfTheWeek.Friday
                            If settingsWindow.WeekdayComboBox.Text = "Monday" Then
                                weeklyTrigger.DaysOfWeek = Microsoft.Win32.TaskScheduler.DaysOfTheWeek.Monday
                            ElseIf settingsWindow.WeekdayComboBox.Text = "Tuesday" Then
                                weeklyTrigger.DaysOfWeek = Microsoft.Win32.TaskScheduler.DaysOfTheWeek.Tuesday
                            ElseIf settingsWindow.WeekdayComboBox.Text = "Wednesday" Then
                                weeklyTrigger.DaysOfWeek = Microsoft.Win32.TaskScheduler.DaysOfTheWeek.Wednesday
                            ElseIf settingsWindow.WeekdayComboBox.Text = "Thursday" Then
                                weeklyTrigger.DaysOfWeek = Microsoft.Win32.TaskScheduler.DaysOfTheWeek.Thursday
                            ElseIf settingsWindow.WeekdayComboBox.Text = "Saturday" Then
                                weeklyTrigger.DaysOfWeek = Microsoft.Win32.TaskScheduler.DaysOfTheWeek.Saturday
                            ElseIf settingsWindow.WeekdayComboBox.Text = "Sunday" Then
                                weeklyTrigger.DaysOfWeek = Microsoft.Win32.TaskScheduler.DaysOfTheWeek.Sunday
                            End If
                            ' Starts today at the entered time; the weekly and daily triggers
                            ' repeat from this point.
                            weeklyTrigger.StartBoundary = Date.Today.AddHours(ScheduledTimeAsTime.Hour).AddMinutes(ScheduledTimeAsTime.Minute)
                            task.Triggers.Add(weeklyTrigger)
                        ElseIf settingsWindow.DailyRadioButton.IsChecked = True Then
                            Dim inputtimestring As String = settingsWindow.TimeTextBox4.Text
                            Dim currenttime As DateTime
                            If Not DateTime.TryParse(inputtimestring, currenttime) Then
                                MsgBox("Invalid time entered. Please enter a valid time.", vbOKOnly, "Invalid Time")
                                Continue While
                            End If
                            Dim ScheduledTimeAsTime As DateTime = DateTime.Parse(inputtimestring)
                            Dim dailyTrigger As New Microsoft.Win32.TaskScheduler.DailyTrigger(1)
                            dailyTrigger.DaysInterval = 1
                            dailyTrigger.StartBoundary = Date.Today.AddHours(ScheduledTimeAsTime.Hour).AddMinutes(ScheduledTimeAsTime.Minute)
                            task.Triggers.Add(dailyTrigger)
                        ElseIf settingsWindow.OnLoginRadioButton.IsChecked = True Then
                            Dim LogonTrigger As New Microsoft.Win32.TaskScheduler.LogonTrigger With {
                                       .UserId = CurrentUserName
                                           }
                            task.Triggers.Add(LogonTrigger)
                        End If

                        ' Define additional settings
                        task.Settings.WakeToRun = True
                        ' The task may start and keep running on battery power.
                        task.Settings.DisallowStartIfOnBatteries = False
                        task.Settings.StopIfGoingOnBatteries = False


                        Dim SaveLocation As String = settingsWindow.SaveLocationTextBox.Text
                        ' A save folder that does not exist falls back to the default schedule
                        ' folder, which the CreateDirectory calls below create.
                        If Not Directory.Exists(SaveLocation) Then
                            SaveLocation = MyDocsPath & "\RFTools Files\RFAutomation\Scheduled Tasks"
                        End If
                        Dim InputFileName As String = InputTaskName & ".txt"
                        Dim InputFilePath As String = SaveLocation & "\" & InputFileName
                        Try
                            My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath)
                            My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath & "RFAutomation\")
                            My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath & "RFAutomation\Scheduled Tasks\")
                            Dim allLines As String() = {""}
                            ' Creates or truncates the input file with one blank line; each task
                            ' is then appended after it with its own leading newline, and the
                            ' transfer step skips these blank lines.
                            File.WriteAllLines(InputFilePath, allLines, System.Text.Encoding.Unicode)
                            For Each QueuedTask In AllAutomationListboxItems
                                WriteTaskToNewScheduleTasksFile(QueuedTask, InputFilePath)
                            Next
                        Catch ex As Exception
                            ' A failed write is reported, but the scheduled task is still
                            ' registered below.
                            MsgBox("Error in creating schedule file." & vbNewLine & vbNewLine & ex.Message, vbOKOnly, "Failed to create file")
                        End Try

                        ' The action runs this program with the quoted input file path, which the
                        ' constructor recognises as a .txt argument and processes silently.
                        task.Actions.Add(New Microsoft.Win32.TaskScheduler.ExecAction(MyRFAutomatorExePath, """" & InputFilePath & """"))

                        ' Registered in the root task folder under the name plus the SID.
                        ts.RootFolder.RegisterTaskDefinition(InputTaskName & "-" & SchedulerUserName, task)
                        ' Leaves the retry loop; the Using block disposes the TaskService on the
                        ' way out.
                        Exit While
                    End Using
                End While
                ' Opens the Task Scheduler console so the new task can be reviewed, then shows the
                ' instructions window.
                Dim processToOpenTaskScheduler As New ProcessStartInfo("taskschd.msc", "/s") With {.UseShellExecute = True}
                Process.Start(processToOpenTaskScheduler)
                Dim taskInstructionsWindow As New TaskSchedulerInstructions
                taskInstructionsWindow.ShowDialog()
            Catch ex As Exception
                MsgBox(ex.Message,, "Error")
            End Try
        Else
            MsgBox("Add Automation Tasks to the queue before clicking 'Schedule'", vbOKOnly, "No Tasks in Queue")
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Replaces each character listed by Path.GetInvalidFileNameChars with an underscore, so
    ''' Tower/Level:2 becomes Tower_Level_2.
    ''' </summary>
    Private Function ValidateFileName(FileName As String) As String
        Dim invalidChars As Char() = Path.GetInvalidFileNameChars()
        Dim validFileName As String = FileName
        For Each invalidChar As Char In invalidChars
            validFileName = validFileName.Replace(invalidChar, "_")
        Next
        Return validFileName
    End Function

    Private Sub ViewAutomationLogsLabel_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles ViewAutomationLogsLabel.MouseUp
        Dim LocationToOpen As String = MyDocsPath & "\RFTools Files\RFAutomation\Logs\"
        ' The folder is created first so the shell has a folder to open even before any log
        ' exists.
        My.Computer.FileSystem.CreateDirectory(LocationToOpen)
        Dim processToOpenText As New ProcessStartInfo With {
                   .UseShellExecute = True,
                   .FileName = LocationToOpen
                       }
        Process.Start(processToOpenText)
    End Sub

    ''' <summary>
    ''' Saves the current queue under a collection name, replacing any entries already saved under
    ''' that name, and rewrites the whole collections file.
    ''' </summary>
    Private Sub SaveAsCollectionButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveAsCollectionButton.Click

        Dim MyCollectionsFilePath As String = MyDocsPath & "\RFTools Files\RFAutomation\RFAutomationCollectionsList.txt"
        Dim CollectionList As List(Of TaskPreset) = ReadCollectionTextToList(MyCollectionsFilePath)
        Dim CollectionsWindow As New SaveCollectionWindow
        Dim ListOfCollectionNames As New List(Of String)
        ' Distinct non-empty names, sorted, fill the combo box; the name is read from its Text, so
        ' a new name can be typed.
        For Each Preset In CollectionList
            If Not ListOfCollectionNames.Contains(Preset.CollectionName) AndAlso Not Preset.CollectionName = "" Then
                ListOfCollectionNames.Add(Preset.CollectionName)
            End If
        Next
        ListOfCollectionNames.Sort()
        CollectionsWindow.SelectedNameComboBox.ItemsSource = ListOfCollectionNames
        CollectionsWindow.ShowDialog()

        If Not CollectionsWindow.IsCancelled Then
            Dim InputCollectionName As String = CollectionsWindow.SelectedNameComboBox.Text
            ' Matches are gathered first and removed afterwards, because removing from
            ' CollectionList while a For Each walks it would throw.
            Dim ListOfRemovals As IList(Of TaskPreset) = New List(Of TaskPreset)
            For Each Preset In CollectionList
                If Preset.CollectionName = InputCollectionName Then
                    ListOfRemovals.Add(Preset)
                End If
            Next
            For Each Preset In ListOfRemovals
                CollectionList.Remove(Preset)
            Next

            ' The queue's own objects get the collection name written into them before they are
            ' appended, so the queued items carry it from now on.
            For Each Item In Me.AutomationListBox.Items
                Dim PresetToAdd As TaskPreset
                PresetToAdd = Item
                PresetToAdd.CollectionName = InputCollectionName
                CollectionList.Add(PresetToAdd)
            Next

            Try
                TransferAllCollectionsToText(MyCollectionsFilePath, CollectionList)
                MsgBox("Finished writing to Collections file: " & MyCollectionsFilePath,, "Saved")
            Catch ex As Exception
                MsgBox("Error in writing collections file." & vbNewLine & ex.Message,, "File Write Error")
            End Try
        Else
            MsgBox("Cancelled.",, "No Collection Name Selected")
        End If

    End Sub

    ''' <summary>
    ''' Replaces the queue with the tasks stored under the chosen collection name, in file order.
    ''' </summary>
    Private Sub LoadCollectionButton_Click(sender As Object, e As RoutedEventArgs) Handles LoadCollectionButton.Click

        Dim MyCollectionsFilePath As String = MyDocsPath & "\RFTools Files\RFAutomation\RFAutomationCollectionsList.txt"
        Dim CollectionList As List(Of TaskPreset) = ReadCollectionTextToList(MyCollectionsFilePath)
        Dim CollectionsWindow As New SaveCollectionWindow
        Dim ListOfCollectionNames As New List(Of String)
        For Each Preset In CollectionList
            If Not ListOfCollectionNames.Contains(Preset.CollectionName) AndAlso Not Preset.CollectionName = "" Then
                ListOfCollectionNames.Add(Preset.CollectionName)
            End If
        Next
        ListOfCollectionNames.Sort()
        CollectionsWindow.SelectedNameComboBox.ItemsSource = ListOfCollectionNames
        CollectionsWindow.Title = "Load Collection"
        CollectionsWindow.LabelForCombobox.Content = "Select a collection to load:"
        CollectionsWindow.ShowDialog()

        If Not CollectionsWindow.IsCancelled Then
            ' The queue is cleared before the name is read, so a name matching nothing leaves the
            ' queue empty.
            AllAutomationListboxItems.Clear()
            Dim InputCollectionName As String = CollectionsWindow.SelectedNameComboBox.Text
            For Each Preset In CollectionList
                If Preset.CollectionName = InputCollectionName Then
                    AllAutomationListboxItems.Add(Preset)
                End If
            Next
            AutomationListBox.ItemsSource = AllAutomationListboxItems
            AutomationListBox.Items.Refresh()
        Else
            MsgBox("Cancelled.",, "No Collection Name Selected")
        End If

    End Sub

    ''' <summary>
    ''' Moves the selected task one place up in the queue and keeps it selected; index 0 or no
    ''' selection does nothing.
    ''' </summary>
    Private Sub MoveUpButton_Click(sender As Object, e As RoutedEventArgs) Handles MoveUpButton.Click
        Dim SelectedIndex As Integer = AutomationListBox.SelectedIndex
        Dim SelectedPreset As TaskPreset = AutomationListBox.SelectedItem
        If SelectedIndex >= 1 Then
            AllAutomationListboxItems.RemoveAt(SelectedIndex)
            AllAutomationListboxItems.Insert(SelectedIndex - 1, SelectedPreset)
            AutomationListBox.Items.Refresh()
            AutomationListBox.SelectedIndex = SelectedIndex - 1
        End If
    End Sub

    Private Sub MoveDownButton_Click(sender As Object, e As RoutedEventArgs) Handles MoveDownButton.Click
        Dim SelectedIndex As Integer = AutomationListBox.SelectedIndex
        Dim SelectedPreset As TaskPreset = AutomationListBox.SelectedItem
        ' Does nothing with no selection (-1) or when the last item is selected; VB Or evaluates
        ' both tests.
        If Not ((SelectedIndex = -1) Or (SelectedIndex = AutomationListBox.Items.Count - 1)) Then
            AllAutomationListboxItems.RemoveAt(SelectedIndex)
            AllAutomationListboxItems.Insert(SelectedIndex + 1, SelectedPreset)
            ' Refresh comes before reselecting so the selection lands on the moved task's new
            ' position.
            AutomationListBox.Items.Refresh()
            AutomationListBox.SelectedIndex = SelectedIndex + 1
        End If

    End Sub

    Private Sub AutomationViewDetailsButton_Click(sender As Object, e As RoutedEventArgs) Handles AutomationViewDetailsButton.Click
        If Not AutomationListBox.SelectedItem Is Nothing Then
            Dim SelectedTask As TaskPreset = AutomationListBox.SelectedItem
            Dim UpdatedTask As TaskPreset = EditTaskSettings(SelectedTask)
            Dim SelectedIndex As Integer = AutomationListBox.SelectedIndex

            ' EditTaskSettings updates the selected object in place and returns it, so the remove
            ' and insert at the same index put the same task back and Refresh redraws it.
            AllAutomationListboxItems.RemoveAt(SelectedIndex)

            AllAutomationListboxItems.Insert(SelectedIndex, UpdatedTask)
            AutomationListBox.Items.Refresh()
        Else
            MsgBox("Please select an item.",, "Nothing Selected")
        End If
    End Sub

    ''' <summary>
    ''' Removes the first preset whose name matches the selected one, saves the file and rebinds the
    ''' list box.
    ''' </summary>
    Private Sub PresetDeleteButton_Click(sender As Object, e As RoutedEventArgs) Handles PresetDeleteButton.Click
        If Not PresetsListBox.SelectedItem Is Nothing Then
            Dim SelectedPreset As TaskPreset = PresetsListBox.SelectedItem
            For Each Preset In ListOfAllPresets
                If Preset.PresetName = SelectedPreset.PresetName Then
                    ListOfAllPresets.Remove(Preset)
                    ' Exit For right after Remove, because continuing a For Each over a list that
                    ' just changed would throw.
                    Exit For
                End If
            Next
            WriteAllPresetsToText()
            ' Binding an empty list first forces the view to rebuild from ListOfAllPresets; a sort
            ' by PresetName is then added.
            PresetsListBox.ItemsSource = New List(Of Object)
            PresetsListBox.ItemsSource = ListOfAllPresets
            PresetsListBox.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("PresetName", System.ComponentModel.ListSortDirection.Ascending))
        Else
            MsgBox("Please select an item.",, "Nothing Selected")
        End If
    End Sub

    Private Sub PresetRenameButton_Click(sender As Object, e As RoutedEventArgs) Handles PresetRenameButton.Click
        If Not PresetsListBox.SelectedItem Is Nothing Then
            Dim SelectedPreset As TaskPreset = PresetsListBox.SelectedItem
            Dim UserInputString As String = InputBox("Enter a new preset name:", "Rename Preset", SelectedPreset.PresetName)
            ' InputBox returns an empty string on Cancel, so an empty entry leaves the name
            ' unchanged.
            If Not UserInputString = "" Then
                SelectedPreset.PresetName = UserInputString
                WriteAllPresetsToText()
                PresetsListBox.ItemsSource = New List(Of Object)
                PresetsListBox.ItemsSource = ListOfAllPresets
                PresetsListBox.Items.SortDescriptions.Add(New System.ComponentModel.SortDescription("PresetName", System.ComponentModel.ListSortDirection.Ascending))
            End If
        Else
            MsgBox("Please select an item.",, "Nothing Selected")
        End If
    End Sub

    ''' <summary>
    ''' Returns the folder part of a path with its trailing backslash: C:\Tools\App.exe has its last
    ''' backslash at index 8, so nine characters are kept, giving C:\Tools\. A path with no
    ''' backslash gives an empty string.
    ''' </summary>
    Public Function FolderFromFileName(FileFullPath As String) As String

        Dim backslashindex As Integer = FileFullPath.LastIndexOfAny("\")
        backslashindex = backslashindex + 1
        Dim shortenedFolder As String = FileFullPath.Substring(0, backslashindex)
        Return shortenedFolder

    End Function

    ''' <summary>
    ''' Appends a timestamped, tab-separated line in UTF-16 and returns True; the file is created if
    ''' absent, but when its folder is absent or the write fails it returns False.
    ''' </summary>
    Public Function WriteorCreateLog(LogFilePath As String, ValueToWrite As String) As Boolean
        Try
            File.AppendAllText(LogFilePath, DateTime.Now.ToString & vbTab & ValueToWrite & vbNewLine, System.Text.Encoding.Unicode)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the queue to an input file as the Schedule button does, then saves a .bat file that
    ''' runs this program with that file as its argument.
    ''' </summary>
    Private Sub CreateBatButton_Click(sender As Object, e As RoutedEventArgs) Handles CreateBatButton.Click
        If AllAutomationListboxItems.Count > 0 Then
            Dim taskAction As String = ""
            Dim taskModel As String = ""
            For Each Task In AllAutomationListboxItems
                taskAction = Task.Tool
                taskModel = Task.ModelName
                Exit For
            Next
            Try
                Dim settingsWindow As New SettingsBatch()
                settingsWindow.TaskNameTextBox.Text = "RF Automator_" & taskModel & "_" & taskAction
                settingsWindow.SaveLocationTextBox.Text = MyDocsPath & "\RFTools Files\RFAutomation\Scheduled Tasks"
                settingsWindow.ShowDialog()
                If settingsWindow.HasCancelled Then Exit Sub
                Dim InputTaskName As String = ValidateFileName(settingsWindow.TaskNameTextBox.Text)
                Dim SaveLocation As String = settingsWindow.SaveLocationTextBox.Text
                If Not Directory.Exists(SaveLocation) Then
                    SaveLocation = MyDocsPath & "\RFTools Files\RFAutomation\Scheduled Tasks"
                End If
                Dim InputFileName As String = InputTaskName & ".txt"
                Dim InputFilePath As String = SaveLocation & "\" & InputFileName
                Try
                    My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath)
                    My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath & "RFAutomation\")
                    My.Computer.FileSystem.CreateDirectory(RFToolsFilesPath & "RFAutomation\Scheduled Tasks\")
                    Dim allLines As String() = {""}
                    File.WriteAllLines(InputFilePath, allLines, System.Text.Encoding.Unicode)
                    For Each Task In AllAutomationListboxItems
                        WriteTaskToNewScheduleTasksFile(Task, InputFilePath)
                    Next
                Catch ex As Exception
                    MsgBox("Error in creating schedule file." & vbNewLine & vbNewLine & ex.Message, vbOKOnly, "Failed to create file")
                End Try
                Dim UserProfile As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
                ' A program path under the user profile is rewritten with %UserProfile%, which cmd
                ' expands when the batch runs.
                If MyRFAutomatorExePath.StartsWith(UserProfile) Then
                    MyRFAutomatorExePath = MyRFAutomatorExePath.Replace(UserProfile, "%UserProfile%")
                End If
                ' Both paths are quoted so spaces survive; this is the same command line a
                ' scheduled task runs.
                Dim TextToWrite As String = """" & MyRFAutomatorExePath & """" & " " & """" & InputFilePath & """"
                Dim CreateNewFile As New System.Windows.Forms.SaveFileDialog
                CreateNewFile.FileName = InputTaskName & ".bat"
                CreateNewFile.Filter = ".bat files|*.bat;*.bat"
                If CreateNewFile.ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    ' pause keeps the console open after the program exits. Encoding.ASCII writes
                    ' any non-ASCII character in the paths as a question mark.
                    Dim allLines As String() = {TextToWrite, "pause"}
                    File.WriteAllLines(CreateNewFile.FileName, allLines, System.Text.Encoding.ASCII)
                    MsgBox("Done writing .bat file: " & CreateNewFile.FileName,, "Finished Creating .bat")
                End If
            Catch ex As Exception
                MsgBox(ex.Message,, "Error")

            End Try
        Else
            MsgBox("Add Automation Tasks to the queue before clicking 'Create .bat'", vbOKOnly, "No Tasks in Queue")
            Exit Sub
        End If
    End Sub

    Private Sub ViewCurrentTaskQueueLabel_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles ViewCurrentTaskQueueLabel.MouseUp
        ' Opens the queue file in its associated program if it exists; otherwise reports where it
        ' looked.
        Dim LocationToOpen As String = MyDocsPath & "\RFTools Files\RFAutomation\RFAutomationTaskList.txt"
        If File.Exists(LocationToOpen) Then
            Dim processToOpenText As New ProcessStartInfo With {
                   .UseShellExecute = True,
                   .FileName = LocationToOpen
                       }
            Process.Start(processToOpenText)
        Else
            MsgBox("No current task queue file exists at " & LocationToOpen,, "No Current Task Queue File")
        End If

    End Sub

    ''' <summary>
    ''' Keeps Print Sheets and Display Clashes out of ActionsListBox when every selected model's
    ''' Year is below 2022, and puts them back otherwise, including when nothing is selected.
    ''' </summary>
    Private Sub RecentModelsListBox_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles RecentModelsListBox.MouseUp

        Dim Revit2021Selected As Boolean = False
        Dim Revit2022orNewerSelected As Boolean = False
        For Each SelectedModel In RecentModelsListBox.SelectedItems
            ' Year must parse as an integer; the two flags record whether any selected model is
            ' below 2022 and whether any is 2022 or later.
            Dim SelectedYear As Integer = Integer.Parse(DirectCast(SelectedModel, ModelListItem).Year)
            If SelectedYear < 2022 Then
                Revit2021Selected = True
            Else
                Revit2022orNewerSelected = True
            End If
        Next

        Dim MyUsername As String = ""
        Try
            MyUsername = System.Environment.UserName
        Catch ex As Exception

        End Try
        ' Only an all-pre-2022 selection removes the two actions; a mixed selection keeps them,
        ' and ProcessModelAndTaskSelection then skips the older models one by one.
        If Revit2021Selected And Not Revit2022orNewerSelected Then

            For Each Preset In ListOfAllActions
                If Preset.Tool = "Print Sheets" Then
                    ' Exit For right after Remove keeps the enumeration from going on over a
                    ' changed list; each action is searched for in its own loop.
                    ListOfAllActions.Remove(Preset)
                    ActionsListBox.Items.Refresh()
                    Exit For
                End If
            Next
            For Each Preset In ListOfAllActions
                If Preset.Tool = "Display Clashes" Then
                    ListOfAllActions.Remove(Preset)
                    ActionsListBox.Items.Refresh()
                    Exit For
                End If
            Next

        Else
            Dim printSheetsExists As Boolean = False

            For Each Preset In ListOfAllActions
                If Preset.Tool = "Print Sheets" Then
                    printSheetsExists = True
                    Exit For
                End If
            Next

            ' Only Print Sheets is checked for presence: when it is absent, both it and Display
            ' Clashes are rebuilt and appended at the end of the list rather than in their
            ' original places.
            If Not printSheetsExists Then
                Dim ActionToAdd As New TaskPreset
                ActionToAdd.Tool = "Print Sheets"
                ActionToAdd.CustomizeDescription = ""
                ActionToAdd.PresetName = ""
                ActionToAdd.ModelName = ""
                ActionToAdd.CentralPath = ""
                ActionToAdd.RevitVersion = ""
                ActionToAdd.ProjectGUID = ""
                ActionToAdd.ModelGUID = ""
                ActionToAdd.BIM360CloudRegion = ""
                ActionToAdd.RFFunction = "PrintSheets"
                ActionToAdd.FunctionParameters = ""
                ActionToAdd.CSFilePath = ""
                ' Rebuilt with the same values FillActionItemListbox uses, including the current
                ' user as Creator.
                ActionToAdd.Creator = MyUsername
                ActionToAdd.OpenDetached = False
                ActionToAdd.SyncBeforeClose = False
                ActionToAdd.LeaveOpen = False
                If Not ListOfAllActions.Contains(ActionToAdd) Then
                    ListOfAllActions.Add(ActionToAdd)
                    ActionsListBox.Items.Refresh()
                End If

                Dim clashesAction As New TaskPreset
                clashesAction.Tool = "Display Clashes"
                clashesAction.CustomizeDescription = ""
                clashesAction.PresetName = ""
                clashesAction.ModelName = ""
                clashesAction.CentralPath = ""
                clashesAction.RevitVersion = ""
                clashesAction.ProjectGUID = ""
                clashesAction.ModelGUID = ""
                clashesAction.BIM360CloudRegion = ""
                clashesAction.RFFunction = "DisplayClashes"
                clashesAction.FunctionParameters = ""
                clashesAction.CSFilePath = ""
                clashesAction.Creator = MyUsername
                clashesAction.OpenDetached = False
                clashesAction.SyncBeforeClose = False
                clashesAction.LeaveOpen = False
                If Not ListOfAllActions.Contains(clashesAction) Then
                    ListOfAllActions.Add(clashesAction)
                    ActionsListBox.Items.Refresh()
                End If
            End If


        End If

    End Sub
End Class
