''' <summary>
''' Stand-in for GammaUpdater.exe, the Gamma program that AutoUpdater starts once the service has
''' updated it; the real program is not part of this repository. It says that it started, and
''' where, and ends.
''' </summary>
Module GammaUpdater
    Sub Main()
        Console.WriteLine("GammaUpdater started in " & AppDomain.CurrentDomain.BaseDirectory)
    End Sub
End Module
