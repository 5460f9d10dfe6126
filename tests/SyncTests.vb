''' <summary>
''' Runs the built SyncFilesCmd program end to end in throwaway folders and checks both the copied
''' tree and the log each run leaves behind. Each test makes its own app folder, writes settings.txt
''' into it, builds a source tree and calls RunApp, which starts the program with that folder as
''' working directory. RunApp clears earlier logs so the one log file left belongs to the latest
''' run. Settings must be written before RunApp, because the program looks for settings.txt there.
''' FileSizeUnits instead calls GetFileSizeString directly.
''' </summary>
Public Class SyncTests

    ' A fresh folder holding the built program, as a user would have it.
    Private Shared Function NewAppFolder() As String
        ' The GUID in "N" format is 32 hex digits without hyphens, so every test gets a folder of
        ' its own and tests can run in parallel.
        Dim dir = Path.Combine(Path.GetTempPath(), "syncfilescmd-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' Only the dll and its runtimeconfig.json are copied from the test output; dotnet needs
        ' the runtimeconfig to start the dll.
        For Each name In {"SyncFilesCmd.dll", "SyncFilesCmd.runtimeconfig.json"}
            File.Copy(Path.Combine(AppContext.BaseDirectory, name), Path.Combine(dir, name))
        Next
        Return dir
    End Function

    Private Shared Sub WriteSettings(app As String, source As String, dest As String, Optional days As Integer = 0, Optional verbose As Boolean = False)
        ' Four lines in a fixed order: source, destination, day limit, verbose flag. Days of 0 is
        ' what tests pass when no age limit is wanted, and Boolean.ToString writes "True" or
        ' "False".
        File.WriteAllLines(Path.Combine(app, "settings.txt"), {source, dest, days.ToString(), verbose.ToString()})
    End Sub

    ' Starts the program in its folder and returns the log that run wrote.
    Private Shared Function RunApp(app As String) As String
        ' Removing old logs lets Single below find this run's log; Single throws if the run left
        ' none or more than one.
        For Each old In Directory.GetFiles(app, "backuplogfile-*.txt")
            File.Delete(old)
        Next
        ' With UseShellExecute False the process starts in WorkingDirectory, which is where
        ' settings.txt and the log live.
        Dim info As New ProcessStartInfo("dotnet", "SyncFilesCmd.dll") With {.WorkingDirectory = app, .UseShellExecute = False}
        Using p = Process.Start(info)
            p.WaitForExit()
        End Using
        Return File.ReadAllText(Directory.GetFiles(app, "backuplogfile-*.txt").Single())
    End Function

    Private Shared Function WriteFile(path As String, text As String) As String
        ' Parent folders are created first, and the path is returned so a caller can pass it
        ' straight to SetLastWriteTime or keep it for log checks.
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        File.WriteAllText(path, text)
        Return path
    End Function

    Private Shared Function CopyCount(log As String) As Integer
        ' Splitting on LF alone still works for CRLF logs, since a trailing CR does not affect
        ' Contains.
        Return log.Split(vbLf).Count(Function(l) l.Contains("COPYING FILE"))
    End Function

    <Fact>
    Public Sub CopiesNewFilesIntoTheMirroredTree()
        Dim app = NewAppFolder(), src = Path.Combine(app, "src"), dst = Path.Combine(app, "dst")
        WriteFile(Path.Combine(src, "a.txt"), "a")
        WriteFile(Path.Combine(src, "sub", "b.txt"), "bb")
        WriteFile(Path.Combine(src, "sub", "deep", "c.txt"), "ccc")
        Directory.CreateDirectory(Path.Combine(src, "empty"))
        Directory.CreateDirectory(dst)
        WriteSettings(app, src, dst)

        Dim log = RunApp(app)

        Assert.Equal("a", File.ReadAllText(Path.Combine(dst, "a.txt")))
        Assert.Equal("bb", File.ReadAllText(Path.Combine(dst, "sub", "b.txt")))
        Assert.Equal("ccc", File.ReadAllText(Path.Combine(dst, "sub", "deep", "c.txt")))
        ' A source folder with no files is expected not to be recreated in the destination.
        Assert.False(Directory.Exists(Path.Combine(dst, "empty")))
        ' The count of 3 covers files only, not the sub, deep or empty folders.
        Assert.Contains("Found 3 file(s) with a total size of", log)
        Assert.Contains("Done copying new files!", log)
    End Sub

    <Fact>
    Public Sub RecopiesChangedFilesAndSkipsUpToDateOnes()
        Dim app = NewAppFolder(), src = Path.Combine(app, "src"), dst = Path.Combine(app, "dst")
        Dim changed = WriteFile(Path.Combine(src, "sub", "changed.txt"), "old")
        WriteFile(Path.Combine(src, "same.txt"), "same")
        Directory.CreateDirectory(dst)
        WriteSettings(app, src, dst)
        RunApp(app)

        ' A second run over unchanged files must copy nothing.
        Dim second = RunApp(app)
        Assert.Equal(0, CopyCount(second))
        Assert.Contains("No file copying needed!", second)

        File.WriteAllText(changed, "new")
        ' Moving the write time an hour ahead makes the source clearly newer than the copy from
        ' the first run, whatever the timestamp resolution.
        File.SetLastWriteTime(changed, DateTime.Now.AddHours(1))
        Dim third = RunApp(app)
        Assert.Equal(1, CopyCount(third))
        Assert.Contains("COPYING FILE " & changed, third)
        Assert.Equal("new", File.ReadAllText(Path.Combine(dst, "sub", "changed.txt")))
    End Sub

    <Fact>
    Public Sub AgeLimitLeavesOlderFilesOut()
        Dim app = NewAppFolder(), src = Path.Combine(app, "src"), dst = Path.Combine(app, "dst")
        ' 40 days old against a 30-day limit falls outside it, while fresh.txt, written now, falls
        ' inside.
        File.SetLastWriteTime(WriteFile(Path.Combine(src, "old.txt"), "old"), DateTime.Now.AddDays(-40))
        WriteFile(Path.Combine(src, "fresh.txt"), "fresh")
        Directory.CreateDirectory(dst)
        WriteSettings(app, src, dst, days:=30)

        RunApp(app)

        Assert.False(File.Exists(Path.Combine(dst, "old.txt")))
        Assert.True(File.Exists(Path.Combine(dst, "fresh.txt")))
    End Sub

    <Fact>
    Public Sub VerboseLogsEveryFile()
        Dim app = NewAppFolder(), src = Path.Combine(app, "src"), dst = Path.Combine(app, "dst")
        Dim a = WriteFile(Path.Combine(src, "a.txt"), "a")
        Dim b = WriteFile(Path.Combine(src, "sub", "b.txt"), "b")
        Directory.CreateDirectory(dst)
        WriteSettings(app, src, dst, verbose:=True)

        Dim log = RunApp(app)

        Assert.Contains("File - " & a, log)
        Assert.Contains("File - " & b, log)
    End Sub

    <Fact>
    Public Sub EmptyNewFileCountsAsCopied()
        Dim app = NewAppFolder(), src = Path.Combine(app, "src"), dst = Path.Combine(app, "dst")
        WriteFile(Path.Combine(src, "empty.txt"), "")
        Directory.CreateDirectory(dst)
        WriteSettings(app, src, dst)

        Dim log = RunApp(app)

        Assert.True(File.Exists(Path.Combine(dst, "empty.txt")))
        Assert.Contains("Done copying new files!", log)
    End Sub

    <Fact>
    Public Sub SettingsProblemsAreLogged()
        Dim app = NewAppFolder(), src = Path.Combine(app, "src"), dst = Path.Combine(app, "dst")
        Dim missing = Path.Combine(app, "missing")
        WriteFile(Path.Combine(src, "a.txt"), "a")
        Directory.CreateDirectory(dst)

        ' No settings.txt exists yet at this point.
        Assert.Contains(": no settings.txt file found!", RunApp(app))

        WriteSettings(app, src, missing)
        Assert.Contains(": destination location invalid!", RunApp(app))
        ' An invalid destination must not be created by the program.
        Assert.False(Directory.Exists(missing))

        WriteSettings(app, missing, dst)
        Assert.Contains(": source location invalid!", RunApp(app))

        WriteSettings(app, missing, Path.Combine(app, "missing2"))
        Assert.Contains(": both source and destination location invalid!", RunApp(app))

        ' None of the failed runs may have written anything into dst.
        Assert.Empty(Directory.GetFileSystemEntries(dst))
    End Sub

    ''' <summary>
    ''' 1536 bytes is 1.5 KB and is expected as "2 KB", so the value is rounded to a whole number; a
    ''' negative size gives an empty string.
    ''' </summary>
    <Theory>
    <InlineData(500L, "500 bytes")>
    <InlineData(1536L, "2 KB")>
    <InlineData(5L * 1048576, "5 MB")>
    <InlineData(3L * 1073741824, "3 GB")>
    <InlineData(2L * 1099511627776, "2 TB")>
    <InlineData(-1L, "")>
    Public Sub FileSizeUnits(size As Long, expected As String)
        Assert.Equal(expected, SyncFilesCmd.Module1.GetFileSizeString(size))
    End Sub

End Class
