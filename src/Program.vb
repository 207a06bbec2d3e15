''' <summary>
''' Runs the form fNode as the application's main window and message loop until it closes.
''' </summary>
Module Program
    Sub Main()
        Application.Run(fNode)
    End Sub
End Module
