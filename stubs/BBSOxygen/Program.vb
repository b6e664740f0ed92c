' Stand-in for the BBS program BBSOxygen.exe: it only says that it started, and from which folder.
Module Program

    Sub Main()
        Console.WriteLine("BBSOxygen started in " + AppDomain.CurrentDomain.BaseDirectory)
    End Sub

End Module
