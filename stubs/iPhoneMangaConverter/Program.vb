' Stand-in for the converter program that starts Updater, which Updater finds by name, kills,
' overwrites and starts again. It only says that it started, with its own path, and then keeps
' running until it is killed.
Module Program
    Sub Main()
        Console.WriteLine("Converter stand-in started: " & Environment.ProcessPath)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
