''' <summary>
''' Form class that declares no fields, methods or event handlers here.
''' </summary>
Public Class Form1

End Class
