' Stand-in for DDRSMFW_UPDATE.exe, the updater that the program starts when the user accepts a
' newer version. The real updater is another program that can't be had here; this one installs
' nothing but records the new version as installed: update/app_ver_new.txt, which the program
' has just downloaded, becomes update/app_ver_now.txt.
Module Program

    Sub Main()
        Console.WriteLine("DDRSMFW_UPDATE stand-in: the new version is recorded as installed.")
        Dim folder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update")
        IO.File.Copy(IO.Path.Combine(folder, "app_ver_new.txt"), IO.Path.Combine(folder, "app_ver_now.txt"), True)
    End Sub

End Module
