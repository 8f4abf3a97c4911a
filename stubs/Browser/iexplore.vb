' Stand-in for the web browser (iexplore.exe) that the UI opens on a station's address: it opens
' nothing and appends the address it was given to iexplore.log in the temp folder.
Module iexplore

    Sub Main(ByVal args() As String)
        IO.File.AppendAllText(IO.Path.Combine(IO.Path.GetTempPath(), "iexplore.log"), String.Join(" ", args) & Environment.NewLine)
    End Sub

End Module
