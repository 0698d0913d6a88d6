''' <summary>
''' One action with its model and settings: an entry of the action list, the queue, the presets
''' file or the collections file. The queue and task file layouts are written in MainWindow.
''' </summary>
Public Class TaskPreset
    Public Property PresetName As String
    Public Property CollectionName As String
    Public Property ModelName As String
    Public Property CentralPath As String
    Public Property RevitVersion As String
    Public Property ProjectGUID As String
    Public Property ModelGUID As String
    Public Property Tool As String
    Public Property RFFunction As String
    Public Property FunctionParameters As String
    Public Property CSFilePath As String
    Public Property Creator As String
    Public Property BIM360CloudRegion As String
    Public Property CustomizeDescription As String
    Public Property OpenDetached As Boolean
    Public Property SyncBeforeClose As Boolean
    Public Property LeaveOpen As Boolean
End Class
