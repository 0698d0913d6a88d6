''' <summary>
''' One line of ModelOpenHistory.txt, as ReadModelOpenHistoryToListbox reads it.
''' </summary>
Public Class ModelListItem
    ''' <summary>
    ''' All eleven properties are Strings, so Time and Year are held as text and nothing here checks
    ''' them as dates or numbers.
    ''' </summary>
    Public Property Time As String
    Public Property ModelFileName As String
    Public Property CentralPath As String
    Public Property Year As String
    Public Property MyDocProjectGUID As String
    Public Property MyDocModelGUID As String
    Public Property MyDocBIM360Region As String
    Public Property VersionBuild As String
    Public Property Computer As String
    Public Property Login As String
    Public Property Username As String
End Class
