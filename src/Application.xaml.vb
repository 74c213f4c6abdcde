''' <summary>
''' Declares the application class, with no members added in code.
''' </summary>
Class Application

End Class
