''' <summary>
''' Declares the application class with an empty body, so it adds no behaviour of its own.
''' </summary>
Class Application

End Class
