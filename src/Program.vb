' Starts the WPF application on an STA thread and runs until MainWindow closes.
Imports System.Windows

Public Module Program
    <STAThread>
    Public Sub Main()
        Dim app = New Application()
        ' Closing the main window ends the application even while other windows stay open.
        app.ShutdownMode = ShutdownMode.OnMainWindowClose
        Dim mainWindow = New MainWindow()
        app.Run(mainWindow)
    End Sub
End Module
