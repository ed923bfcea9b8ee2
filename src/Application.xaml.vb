''' <summary>
''' Declares the application class, adding no members, fields or startup logic of its own.
''' </summary>
Class Application

End Class
