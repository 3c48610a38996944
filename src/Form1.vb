''' <summary>
''' The progress dialog that Migrate shows for every folder.
''' </summary>
Public Class Form1

End Class
