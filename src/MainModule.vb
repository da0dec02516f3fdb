' Adds a Windows Explorer context-menu entry for JPG and GIF images and, when started from that
' entry with an image path, removes the GPS metadata from the image by running exiftool.exe from
' the program's own folder. Main decides what to do from the command line. An empty command line
' shows a usage message, "/register" writes the menu entries to the registry (relaunching elevated
' if needed), and an existing file path starts the removal. The registered command passes the
' clicked file back as that path argument.
Imports System
Imports System.Reflection

Module MainModule

    Private Const pgmName As String = "Image Location Remover"

    Sub Main()

        Dim paramProgram As String
        ' Quotes are stripped so that a path Explorer passes in quotes can be checked with
        ' File.Exists; a quoted "/register" also still matches.
        paramProgram = Replace(Command(), """", "") ' "-Anführungszeichen entfernen

        If paramProgram = "" Then
            MsgBox("Dieses Programm kann nicht direkt gestartet werden - es wird üblicherweise im Windows Explorer über die Auswahl ""Standortdaten entfernen"" eines Bildes aufgerufen.", MsgBoxStyle.Information, pgmName)
        ElseIf paramProgram = "/register" Then

            ' Writing under HKEY_CLASSES_ROOT needs administrator rights, so without them the same
            ' executable is started again with the same arguments using the runas verb, and this
            ' instance ends.
            If IsRunAsAdmin() Then
                RegisterProgram(".jpg")
                RegisterProgram(".jpeg")
                RegisterProgram(".gif")
                MsgBox("Die Dateitypen JPG und GIF wurden erfolgreich registriert. Bei Bildern dieses Typs können nun über die Auswahl ""Standortdaten entfernen"" die in der Datei gespeicherten Koordinaten entfernt werden.", MsgBoxStyle.Information, pgmName)
            Else
                Dim processStartInfo As New ProcessStartInfo(Assembly.GetExecutingAssembly().Location, Command())
                processStartInfo.UseShellExecute = True
                processStartInfo.Verb = "runas"
                ' If the relaunch fails to start, for example because the elevation prompt is
                ' declined, Process.Start throws and the user is told administrator rights are
                ' required.
                Try
                    Process.Start(processStartInfo)
                Catch ex As Exception
                    MsgBox("Um die Dateitypen JPG und GIF registrieren zu können, muss das Programm als Administrator gestartet werden.", MsgBoxStyle.Exclamation, pgmName)
                End Try

            End If
        ElseIf IO.File.Exists(paramProgram) Then
            If RemoveGeoTagFromImage(paramProgram) Then
                MsgBox("Die Standortdaten wurden aus Bild " & IO.Path.GetFileName(paramProgram) & " entfernt.", MsgBoxStyle.Information, pgmName)
            Else
                MsgBox("Die Standortdaten konnten aus Bild " & IO.Path.GetFileName(paramProgram) & " nicht entfernt werden.", MsgBoxStyle.Exclamation, pgmName)
            End If
        Else
            MsgBox("Die angegebene Datei " & paramProgram & " konnte nicht gefunden werden.", MsgBoxStyle.Exclamation, pgmName)

        End If

    End Sub

    Sub RegisterProgram(ext As String)

        With Microsoft.Win32.Registry.ClassesRoot
            ' The extension key's default value names the file type, and the verb is added under
            ' that type's shell key so it applies to every extension mapped to that type.
            Dim extkey As Microsoft.Win32.RegistryKey = .OpenSubKey(ext)
            Dim ftype As String = extkey.GetValue("")
            extkey.Close()

            Dim mainMenuKey As Microsoft.Win32.RegistryKey
            mainMenuKey = .OpenSubKey(ftype & "\shell", True)

            Dim submenukey As Microsoft.Win32.RegistryKey
            ' CreateSubKey opens an existing key, so registering again overwrites the same entries
            ' instead of adding duplicates.
            submenukey = mainMenuKey.CreateSubKey("removeLocation")
            submenukey.SetValue("", "Standortdaten entfernen")

            Dim commandkey As Microsoft.Win32.RegistryKey
            commandkey = submenukey.CreateSubKey("command")
            ' For an executable at C:\Tools\x.exe this stores "C:\Tools\x.exe" "%1"; Explorer
            ' replaces %1 with the clicked file, and Main later strips the quotes.
            commandkey.SetValue("", """" & Assembly.GetExecutingAssembly().Location & """ ""%1""")
            commandkey.Close()
            submenukey.Close()
            mainMenuKey.Close()
        End With

    End Sub

    Private Function IsRunAsAdmin() As Boolean
        Dim id As Security.Principal.WindowsIdentity = Security.Principal.WindowsIdentity.GetCurrent()

        Dim principal As New Security.Principal.WindowsPrincipal(id)

        Return principal.IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
    End Function

    Private Function RemoveGeoTagFromImage(imageFile As String) As Boolean

        ' Exiftool ergänzt im Originalnamen einfach das Suffix "_original".
        ' Wenn gleich mehrere Fotos nacheinander verarbeitet wurden,
        ' finden wir dann dokumentierte Originale, die aber __original heissen.
        ' Alternativ könnten wir deren Speicherort zentralisieren, was aber noch 
        ' mehr Klicks erforderte, um die tatsächlich relevanten Bilder zu finden

        Dim startInfo As New System.Diagnostics.ProcessStartInfo
        startInfo.FileName = IO.Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location) & "\exiftool.exe"
        ' An empty value after -GPS:all= makes exiftool delete every GPS tag; the path is quoted
        ' so spaces survive.
        startInfo.Arguments = """" & Trim(imageFile) & """ -GPS:all="
        startInfo.CreateNoWindow = True
        startInfo.WindowStyle = ProcessWindowStyle.Hidden

        Dim exProc As Process = System.Diagnostics.Process.Start(startInfo)
        ' The process must finish before its backup file can be deleted and before ExitCode can be
        ' read.
        exProc.WaitForExit()

        ' Das vom Programm erzeugte Originalbild löschen
        Try
            ' exiftool keeps the unmodified file as name_original, which would still hold the
            ' coordinates. Errors are ignored, for example when no backup exists, so the result
            ' depends only on the exit code.
            Kill(imageFile & "_original")
        Catch ex As Exception
        End Try

        ' Exiftool exits with 0 only if the picture could be written (or had nothing to remove).
        Return exProc.ExitCode = 0
    End Function


End Module
