''' <summary>
''' Declares the application class, which defines no members or behavior of its own.
''' </summary>
Class Application

End Class
