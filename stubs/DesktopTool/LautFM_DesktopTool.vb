' Stand-in for the desktop tool that the updater updates: it says its version and runs until it is stopped.
Module LautFM_DesktopTool

    Sub Main()
        Console.WriteLine("LautFM_DesktopTool " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString & " running")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
