' Stands in for the phone's setup template exe (the softphone installer, which can't be had): it only says what it is.
Module Program
    Sub Main()
        Console.WriteLine("Setup template stand-in, version " & FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetExecutingAssembly().Location).ProductVersion & ": nothing is installed.")
    End Sub
End Module
