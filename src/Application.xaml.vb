''' <summary>
''' Declares the application class and adds no members or handlers of its own.
''' </summary>
Class Application

End Class
