' Stand-in for the RMP3 installer that the update site serves: it only reports that it ran.
Module Program
    Sub Main()
        Console.WriteLine("RMP3Upd: the stand-in installer ran.")
    End Sub
End Module
