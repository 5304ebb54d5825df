''' <summary>
''' Declares the application class without adding any members or event handlers.
''' </summary>
Class Application

End Class
