' Starts the built program with Mono on the display of xvfb-run, as the start does, confirms its box
' with xdotool and checks what the job leaves behind.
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

    ' Starts the program (with no argument for Nothing), waits for its box, confirms it and checks
    ' that the program then ends.
    Private Sub RunProgram(argument As String)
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
                For Each window In windows.Split(vbLf)
                    Run("xdotool", "key", "--window", window, "Return")
                Next
                Assert.True(p.WaitForExit(30000))
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Sub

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
        RunProgram("""" & picture & """")
        Dim tags = Run("exiftool", "-s", picture)
        Assert.DoesNotContain("GPS", tags)
        Assert.Contains("Tester", tags)
        Assert.False(IO.File.Exists(picture & "_original"))
    End Sub

    ' Job 2 on a picture without location: exiftool leaves no backup, and that is no error.
    <Fact>
    Public Sub IgnoresMissingBackup()
        Dim picture = IO.Path.Combine(Folder, "ohne.jpg")
        IO.File.Copy(Root & "tests/tiny.jpg", picture)
        RunProgram("""" & picture & """")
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
