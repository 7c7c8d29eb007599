''' <summary>
''' Holds no code of its own beyond the application class declaration.
''' </summary>
Class Application

End Class
