'Stand-in for the main program ParaMESH_IO.exe and for the downloaded update installer ParaMESH_Update.<version>:
'appends a line naming the file it was started as and its working folder to ParaMESH_IO.log in its working folder, then exits
Module ParaMESH_IO
    Sub Main()
        IO.File.AppendAllText("ParaMESH_IO.log", Environment.GetCommandLineArgs()(0) & " in " & IO.Directory.GetCurrentDirectory() & Environment.NewLine)
    End Sub
End Module
