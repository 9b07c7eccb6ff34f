''' <summary>
''' Application class with an empty body; it adds no startup or shutdown handling.
''' </summary>
Class Application

End Class
