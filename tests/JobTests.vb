' Starts the built program with Mono on the display of xvfb-run, as the start does, reads and confirms
' its box with xdotool and xclip and checks what the job leaves behind.
Public Class JobTests
    Implements IDisposable

    Private Shared ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppContext.BaseDirectory, "../../../../"))
    Private Shared ReadOnly Program As String = Root & "src/bin/Debug/net48/ImageLocationRemover.exe"
    Private ReadOnly Folder As String = IO.Directory.CreateTempSubdirectory().FullName
    Private ReadOnly Registry As String = IO.Path.Combine(Folder, "registry")

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

    ' Runs a command to its end and returns what it printed.
    Private Shared Function Run(fileName As String, ParamArray arguments As String()) As String
        Using p = Process.Start(New ProcessStartInfo(fileName, arguments) With {.RedirectStandardOutput = True})
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ' Starts the program (with no argument for Nothing), waits for its box, copies its text with
    ' Ctrl+C, confirms it and checks that the program then ends. Returns the text.
    Private Function RunProgram(argument As String) As String
        Dim info As New ProcessStartInfo("mono", {Program}) With {.WorkingDirectory = Folder}
        If argument IsNot Nothing Then info.ArgumentList.Add(argument)
        info.Environment("MONO_REGISTRY_PATH") = Registry
        Using p = Process.Start(info)
            Try
                Dim windows = ""
                Dim waited = Stopwatch.StartNew()
                Do While windows = "" AndAlso waited.Elapsed.TotalSeconds < 60
                    Threading.Thread.Sleep(250)
                    windows = Run("xdotool", "search", "--name", "Image Location Remover").Trim()
                Loop
                Assert.NotEqual("", windows)
                Dim text = ""
                Do While text = "" AndAlso waited.Elapsed.TotalSeconds < 60
                    Run("xdotool", "key", "--window", windows.Split(vbLf)(0), "ctrl+c")
                    Threading.Thread.Sleep(250)
                    text = Run("xclip", "-o", "-selection", "clipboard")
                Loop
                For Each window In windows.Split(vbLf)
                    Run("xdotool", "key", "--window", window, "Return")
                Next
                Assert.True(p.WaitForExit(30000))
                Return text
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Function

    ' Job 1 (no argument) and job 3 (a path that does not exist).
    <Theory>
    <InlineData(Nothing)>
    <InlineData("""fehlt.jpg""")>
    Public Sub ShowsBoxAndCreatesNothing(argument As String)
        RunProgram(argument)
        Assert.Empty(IO.Directory.GetFileSystemEntries(Folder))
    End Sub

    ' Job 2, with the path quoted as Explorer passes it.
    <Fact>
    Public Sub RemovesGpsTagsAndKeepsOthers()
        Dim picture = IO.Path.Combine(Folder, "mein bild.jpg")
        IO.File.Copy(Root & "tests/tiny.jpg", picture)
        Run("exiftool", "-GPSLatitude=48.1", "-GPSLatitudeRef=N", "-Artist=Tester", "-overwrite_original", picture)
        Assert.Contains("GPSLatitude", Run("exiftool", "-s", picture))
        Assert.Contains("Bild mein bild.jpg entfernt.", RunProgram("""" & picture & """"))
        Dim tags = Run("exiftool", "-s", picture)
        Assert.DoesNotContain("GPS", tags)
        Assert.Contains("Tester", tags)
        Assert.False(IO.File.Exists(picture & "_original"))
    End Sub

    ' Job 2 on a picture without location: exiftool leaves no backup and changes nothing, and that is
    ' no error.
    <Fact>
    Public Sub IgnoresMissingBackup()
        Dim picture = IO.Path.Combine(Folder, "ohne.jpg")
        IO.File.Copy(Root & "tests/tiny.jpg", picture)
        Assert.Contains("Bild ohne.jpg entfernt.", RunProgram("""" & picture & """"))
    End Sub

    ' Job 2 on a file that exiftool cannot change: the box must not report success.
    <Fact>
    Public Sub ReportsFailureOfExiftool()
        Dim picture = IO.Path.Combine(Folder, "kaputt.jpg")
        IO.File.WriteAllText(picture, "kein Bild")
        Assert.Contains("nicht entfernt", RunProgram("""" & picture & """"))
    End Sub

    ' Job 4, as root: as any other user Mono would restart the program again and again.
    <Fact>
    Public Sub RegisterAddsMenuEntry()
        Assert.Equal("root", Environment.UserName)
        Run("cp", "-r", Root & "stubs/registry", Registry)
        RunProgram("/register")
        For Each fileType In {"jpegfile", "giffile"}
            Dim key = IO.Path.Combine(Registry, "ClassesRoot", fileType, "shell/removelocation/")
            Assert.Equal("Standortdaten entfernen", XDocument.Load(key & "values.xml").Root.Element("value").Value)
            Assert.Equal("""" & Program & """ ""%1""", XDocument.Load(key & "command/values.xml").Root.Element("value").Value)
        Next
    End Sub

End Class
