' Builds a throwaway folder tree under the temp directory and runs the real updater in it: a copy
' of the built updater, a fake engine that is started and kept running, and an update zip. The
' constructor must run first. It copies the updater files, writes and starts the "old" engine, and
' waits until engine.log shows that engine alive. Each test then puts a zip or a non-zip file in
' place and calls RunUpdater. It checks the engine files, the live engine processes and the last
' line of UpdateStatus.txt. EngineRuns turns engine.log into the list of still-running starts, and
' Dispose kills those and deletes the tree.
Imports System.Diagnostics
Imports System.IO
Imports System.IO.Compression
Imports Xunit

''' <summary>
''' Runs the built updater as the engine's version update starts it: a folder with a running
''' FENREVELEngine (a shell script that waits), the engine's update zip in FENREVELDownloads, and
''' the parameters file the engine writes with ClassByteConvert into the updater's folder.
''' </summary>
Public Class UpdateTests
    Implements IDisposable

    Private Const SubDir As String = "fenrevel-linux-x64"
    ''' <summary>
    ''' A new GUID per instance gives every test its own root, since xUnit creates a new class
    ''' instance for each test.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "jalbera-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _engineDir As String = Path.Combine(_root, "bin")
    Private ReadOnly _updaterDir As String = Path.Combine(_root, "fenrevel-update")
    Private ReadOnly _zipPath As String = Path.Combine(_root, "FENREVELDownloads", "transferred-oas-file.zip")

    ' Each start appends "PID version" to engine.log, then blocks on a fifo (no child process).
    Private Shared Function Engine(version As String) As String
        ' $$ is the script's own PID. Reading from a fifo held open read-write on fd 3 blocks
        ' without a child process like sleep, so killing that PID ends the engine completely.
        Return "#!/bin/bash" & vbLf &
            "echo ""$$ " & version & """ >> ""$(dirname ""$0"")/engine.log""" & vbLf &
            "p=$(mktemp -u); mkfifo ""$p""; exec 3<>""$p""; rm ""$p""; read -u 3" & vbLf
    End Function

    Public Sub New()
        Directory.CreateDirectory(_engineDir)
        Directory.CreateDirectory(_updaterDir)
        Directory.CreateDirectory(Path.GetDirectoryName(_zipPath))
        For Each name In {"JalbeRa", "JalbeRa.dll", "JalbeRa.deps.json", "JalbeRa.runtimeconfig.json",
                          "ToolboxVB.dll", "SharpSerializer.dll", "System.Runtime.Serialization.Formatters.dll"}
            File.Copy(Path.Combine(AppContext.BaseDirectory, name), Path.Combine(_updaterDir, name))
        Next
        Dim enginePath = Path.Combine(_engineDir, "FENREVELEngine")
        File.WriteAllText(enginePath, Engine("old"))
        ' Octal 755 sets the exec bits, so the script can be started directly with UseShellExecute
        ' False.
        File.SetUnixFileMode(enginePath, CType(&O755, UnixFileMode))
        File.WriteAllText(Path.Combine(_engineDir, "engine.conf"), "kept")
        ' Disposing only releases the handle; the engine keeps running. The loop waits up to 5000
        ' ms for its log line, so every test starts with one old engine running.
        Process.Start(New ProcessStartInfo(enginePath) With {.UseShellExecute = False}).Dispose()
        Dim waited = Stopwatch.StartNew()
        While EngineRuns().Count = 0 AndAlso waited.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(50)
        End While
    End Sub

    ' The zip as the engine receives it: one folder SubDir holding the new files (no exec bits).
    Private Sub WriteZip(newEngine As String, Optional newPage As String = Nothing)
        Using zip = ZipFile.Open(_zipPath, ZipArchiveMode.Create)
            Using w As New StreamWriter(zip.CreateEntry(SubDir & "/FENREVELEngine").Open())
                w.Write(newEngine)
            End Using
            If newPage IsNot Nothing Then
                Using w As New StreamWriter(zip.CreateEntry(SubDir & "/wwwroot/index.html").Open())
                    w.Write(newPage)
                End Using
            End If
        End Using
    End Sub

    ' Writes the parameters as ClassFENREVELVersionUpdate does and starts the updater as it does.
    Private Function RunUpdater() As String()
        File.WriteAllBytes(Path.Combine(_updaterDir, "JalbeRaParameters.bin"),
                           ClassByteConvert.ToByte(New Object() {2, _engineDir, _zipPath, SubDir}))
        Using updater = Process.Start(New ProcessStartInfo("JalbeRa", "&") With {.UseShellExecute = True, .WorkingDirectory = _updaterDir})
            ' After 60 s a hung updater is killed so it does not outlive the test, and the assert
            ' below fails.
            Dim ended = updater.WaitForExit(60000)
            If Not ended Then updater.Kill()
            Assert.True(ended, "updater did not end")
        End Using
        ' The last line holds the outcome, checked by its "Success:" or "Failure:" prefix.
        Return File.ReadAllLines(Path.Combine(_engineDir, "UpdateStatus.txt"))
    End Function

    ' (pid, version) of each engine start that is still running.
    Private Function EngineRuns() As List(Of (Pid As Integer, Version As String))
        Dim runs As New List(Of (Integer, String))
        Dim log = Path.Combine(_engineDir, "engine.log")
        If Not File.Exists(log) Then Return runs
        For Each line In File.ReadAllLines(log)
            ' Each line is "PID version", as the Engine script's echo writes it.
            Dim parts = line.Split(" "c)
            Try
                Using p = Process.GetProcessById(CInt(parts(0)))
                    If Not p.HasExited Then runs.Add((CInt(parts(0)), parts(1)))
                End Using
            Catch ex As ArgumentException
            End Try
        Next
        Return runs
    End Function

    <Fact>
    Public Sub Update_ReplacesAndRestartsTheEngine()
        WriteZip(Engine("new"))
        Dim status = RunUpdater()

        Assert.StartsWith("Success:", status.Last())
        Assert.Equal(Engine("new"), File.ReadAllText(Path.Combine(_engineDir, "FENREVELEngine")))
        Assert.Equal("kept", File.ReadAllText(Path.Combine(_engineDir, "engine.conf")))
        Dim runs = EngineRuns()
        ' One live run with version "new" shows the old engine is gone and the new one was started
        ' exactly once.
        Assert.Single(runs)
        Assert.Equal("new", runs(0).Version)
        ' After a success, both the zip and the parameters file are gone.
        Assert.False(File.Exists(_zipPath))
        Assert.False(File.Exists(Path.Combine(_updaterDir, "JalbeRaParameters.bin")))
    End Sub

    <Fact>
    Public Sub Update_WithAnEngineThatDoesNotStart_RestoresTheOldFiles()
        WriteZip("#!/bin/bash" & vbLf & "exit 1" & vbLf)
        Dim status = RunUpdater()

        Assert.StartsWith("Failure:", status.Last())
        Assert.Contains(status, Function(l) l.Contains("Backup Restored"))
        Assert.Equal(Engine("old"), File.ReadAllText(Path.Combine(_engineDir, "FENREVELEngine")))
        Dim runs = EngineRuns()
        ' After the failed start, exactly one engine runs again, and it is the restored old
        ' script.
        Assert.Single(runs)
        Assert.Equal("old", runs(0).Version)
    End Sub

    <Fact>
    Public Sub Update_WithAnEngineThatDoesNotStart_RestoresTheOldFilesInSubfolders()
        Directory.CreateDirectory(Path.Combine(_engineDir, "wwwroot"))
        File.WriteAllText(Path.Combine(_engineDir, "wwwroot", "index.html"), "old page")
        WriteZip("#!/bin/bash" & vbLf & "exit 1" & vbLf, "new page")
        Dim status = RunUpdater()

        Assert.StartsWith("Failure:", status.Last())
        Assert.Equal("old page", File.ReadAllText(Path.Combine(_engineDir, "wwwroot", "index.html")))
    End Sub

    <Fact>
    Public Sub Update_WithACorruptZip_LeavesTheEngineRunning()
        File.WriteAllText(_zipPath, "not a zip")
        ' Single() also asserts that exactly one engine runs before the update.
        Dim oldPid = EngineRuns().Single().Pid
        Dim status = RunUpdater()

        Assert.StartsWith("Failure:", status.Last())
        Assert.Equal(Engine("old"), File.ReadAllText(Path.Combine(_engineDir, "FENREVELEngine")))
        ' The same PID shows the old engine process was left running when the zip could not be
        ' opened.
        Assert.Equal(oldPid, EngineRuns().Single().Pid)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each run In EngineRuns()
            Using p = Process.GetProcessById(run.Pid)
                p.Kill()
                p.WaitForExit()
            End Using
        Next
        ' Deleted only after the engines are killed, so no script started from the tree is still
        ' running.
        Directory.Delete(_root, True)
    End Sub
End Class
