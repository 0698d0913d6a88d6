Imports Xunit

''' <summary>
''' xUnit creates a new instance per test, so each test gets a fresh folder here and loses it in
''' Dispose.
''' </summary>
Public Class FileRoutinesTests
    Implements IDisposable

    ''' <summary>
    ''' The GUID keeps separate runs from sharing files.
    ''' </summary>
    Private ReadOnly TestFolder As String = IO.Path.Combine(IO.Path.GetTempPath(), "LorvoVexTests-" & Guid.NewGuid.ToString)
    Private ReadOnly IniPath As String = IO.Path.Combine(TestFolder, "GarroFen.ini")

    Public Sub New()
        IO.Directory.CreateDirectory(TestFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(TestFolder, True)
    End Sub

    <Fact>
    Public Sub PrintDefaultsRoundTripReplaceAndReset()
        ' The value as Settings_Print's Save as Defaults writes it, trailing tabs included.
        Dim SavedDefaults As String = "2" & vbTab & "0" & vbTab & "True" & vbTab & "True" & vbTab & "True" & vbTab & "True" & vbTab & "False" & vbTab & "True" & vbTab & "True" & vbTab & "False" & vbTab & vbTab & vbTab & vbTab & vbTab
        FileRoutines.WriteorCreateValueAndIni(IniPath, "OtherSection", "kept")
        FileRoutines.WriteorCreateValueAndIni(IniPath, "CyneVanPrintSettings", "old")
        ' The file now holds [OtherSection], kept, [CyneVanPrintSettings], old, so this write
        ' finds the header at index 2 and overwrites index 3.
        FileRoutines.WriteorCreateValueAndIni(IniPath, "CyneVanPrintSettings", SavedDefaults)
        ' The trailing tabs come back because the value line is returned untrimmed.
        Assert.Equal(SavedDefaults, FileRoutines.ReadValueFromIni("CyneVanPrintSettings", IniPath))
        Assert.Equal("kept", FileRoutines.ReadValueFromIni("OtherSection", IniPath))

        ' Reset defaults writes an empty value.
        FileRoutines.WriteorCreateValueAndIni(IniPath, "CyneVanPrintSettings", "")
        ' An empty value still leaves a blank line after the header, so index 3 exists and reads
        ' as "".
        Assert.Equal("", FileRoutines.ReadValueFromIni("CyneVanPrintSettings", IniPath))
        Assert.Equal("kept", FileRoutines.ReadValueFromIni("OtherSection", IniPath))
    End Sub

    <Fact>
    Public Sub MissingFileOrSectionReadsEmpty()
        ' No file exists yet, so the existence check returns "" before any read.
        Assert.Equal("", FileRoutines.ReadValueFromIni("CyneVanPrintSettings", IniPath))
        FileRoutines.WriteorCreateValueAndIni(IniPath, "OtherSection", "kept")
        Assert.Equal("", FileRoutines.ReadValueFromIni("CyneVanPrintSettings", IniPath))
    End Sub

    <Fact>
    Public Sub FileInUseOnlyWhileHeldOpen()
        Dim DllPath As String = IO.Path.Combine(TestFolder, "Microsoft.Win32.TaskScheduler.dll")
        IO.File.WriteAllBytes(DllPath, {1, 2, 3})
        ' Holder shares only reading, so FileInUse's exclusive read-write open fails while it
        ' stays open.
        Using Holder As New IO.FileStream(DllPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Assert.True(FileRoutines.FileInUse(DllPath))
        End Using
        Assert.False(FileRoutines.FileInUse(DllPath))
    End Sub

    <Fact>
    Public Sub PathsOffMappedDrivesComeBackUnchanged()
        ' A cancelled Browse dialog passes "".
        Assert.Equal("", FileRoutines.GetUNCPath(""))
        ' Like "", which is under two characters, a UNC path fails the drive-letter colon check
        ' and returns before any registry lookup.
        Assert.Equal("\\server\share\Out", FileRoutines.GetUNCPath("\\server\share\Out"))
    End Sub

End Class
