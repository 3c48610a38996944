''' <summary>
''' The progress dialog that Migrate shows for every folder.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Paints the form, then handles the pending paint messages, so that the labels show their text without a message loop.
    ''' </summary>
    Public Overrides Sub Refresh()
        MyBase.Refresh()
        Application.DoEvents()
    End Sub

End Class
