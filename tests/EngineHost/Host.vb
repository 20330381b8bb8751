Imports System.Threading

''' <summary>
''' Starts the engine behind the licence check (AlveZa.modMainProgram.StartEngine, then the
''' message loop, as Main does) and takes commands on standard input: "show" and "exit" click
''' the tray icon's menu items, "file-exit" the console's File > Exit.
''' </summary>
Module Host

    <STAThread>
    Sub Main()
        AlveZa.modMainProgram.StartEngine()
        Dim reader As New Thread(AddressOf ReadCommands) With {.IsBackground = True}
        reader.Start()
        Console.WriteLine("STARTED")
        Application.Run()
    End Sub

    Private Sub ReadCommands()
        Do
            Dim command = Console.ReadLine()
            If command Is Nothing Then Exit Do
            Dim item = AlveZa.modMainProgram.myNotifier.ContextMenu.MenuItems(If(command = "exit", 1, 0))
            Dim click As Action = AddressOf item.PerformClick
            If command = "file-exit" Then click = AddressOf AlveZa.modMainProgram.DataservForm.mnuExit.PerformClick
            AlveZa.modMainProgram.DataservForm.Invoke(click)
            Console.WriteLine("DONE " & command)
        Loop
    End Sub

End Module
