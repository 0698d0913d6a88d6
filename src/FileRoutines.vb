''' <summary>
''' File helpers shared by the windows: a file-in-use check, the UNC form of a mapped-drive path
''' and one value per section in a small settings file.
''' </summary>
Public Module FileRoutines

    ''' <summary>
    ''' True while the file cannot be opened for exclusive read and write, as when another handle
    ''' holds it.
    ''' </summary>
    Public Function FileInUse(FilePath As String) As Boolean
        Try
            Using ExclusiveStream As New IO.FileStream(FilePath, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            End Using
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' A path on a mapped network drive comes back as \\server\share followed by the rest of the
    ''' path. The user's mapped drives are under HKEY_CURRENT_USER\Network\(drive letter), value
    ''' RemotePath. Any other path, "" included, comes back unchanged.
    ''' </summary>
    Public Function GetUNCPath(FilePath As String) As String
        If FilePath.Length < 2 OrElse Not FilePath.Substring(1, 1) = ":" Then
            Return FilePath
        End If
        Using DriveKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Network\" & FilePath.Substring(0, 1))
            If DriveKey Is Nothing Then
                Return FilePath
            End If
            Dim RemotePath As String = DriveKey.GetValue("RemotePath", "")
            If RemotePath = "" Then
                Return FilePath
            End If
            Return RemotePath.TrimEnd("\"c) & FilePath.Substring(2)
        End Using
    End Function

    ''' <summary>
    ''' The settings file holds a "[Section]" line followed by that section's value on the next
    ''' line. A missing file or section reads as "". The value is returned untrimmed.
    ''' </summary>
    Public Function ReadValueFromIni(SectionName As String, IniFilePath As String) As String
        If Not IO.File.Exists(IniFilePath) Then
            Return ""
        End If
        Dim AllLines() As String = IO.File.ReadAllLines(IniFilePath, System.Text.Encoding.Unicode)
        Dim SectionIndex As Integer = Array.IndexOf(AllLines, "[" & SectionName & "]")
        If SectionIndex = -1 OrElse SectionIndex = AllLines.Length - 1 Then
            Return ""
        End If
        Return AllLines(SectionIndex + 1)
    End Function

    ''' <summary>
    ''' Creates the file if it is missing, replaces the section's value and keeps every other
    ''' section as it was.
    ''' </summary>
    Public Sub WriteorCreateValueAndIni(IniFilePath As String, SectionName As String, ValueToWrite As String)
        Dim AllLines As New List(Of String)
        If IO.File.Exists(IniFilePath) Then
            AllLines.AddRange(IO.File.ReadAllLines(IniFilePath, System.Text.Encoding.Unicode))
        End If
        Dim SectionIndex As Integer = AllLines.IndexOf("[" & SectionName & "]")
        If SectionIndex = -1 Then
            AllLines.Add("[" & SectionName & "]")
            AllLines.Add(ValueToWrite)
        ElseIf SectionIndex = AllLines.Count - 1 Then
            AllLines.Add(ValueToWrite)
        Else
            AllLines(SectionIndex + 1) = ValueToWrite
        End If
        IO.File.WriteAllLines(IniFilePath, AllLines, System.Text.Encoding.Unicode)
    End Sub

End Module
