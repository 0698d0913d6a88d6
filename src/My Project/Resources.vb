Namespace My.Resources

    ''' <summary>
    ''' The program's resources. LorvoVex.vbproj embeds the Task Scheduler wrapper dll from the
    ''' restored TaskScheduler package under its file name.
    ''' </summary>
    Friend Module Resources

        Friend ReadOnly Property Microsoft_Win32_TaskScheduler As Byte()
            Get
                Using ResourceStream As IO.Stream = GetType(Resources).Assembly.GetManifestResourceStream("Microsoft.Win32.TaskScheduler.dll"), Bytes As New IO.MemoryStream
                    ResourceStream.CopyTo(Bytes)
                    Return Bytes.ToArray
                End Using
            End Get
        End Property

    End Module

End Namespace
