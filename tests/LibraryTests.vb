Imports System.IO
Imports xapmcsTemp0x

<Collection("Program")>
Public Class LibraryTests
    Private ReadOnly P As ProgramFixture

    Public Sub New(ByVal oFixture As ProgramFixture)
        P = oFixture
    End Sub

    <Fact>
    Public Sub IniCacheKeepsWritesUntilFlushedAndRereadsChangedFiles()
        Dim sFile As String = Path.Combine(ProgramFixture.Folder, "Config", "cachetest.ini")
        ' Writes go to the cache only: the file does not exist until FlushIniCache, and reads
        ' match section and key without regard to case.
        Common.hs.SaveINISetting("Main", "Colour", "red", "cachetest.ini")
        Common.hs.SaveINISetting("Main", "Size", "9", "cachetest.ini")
        Assert.Equal("red", Common.hs.GetIniSetting("main", "COLOUR", "none", "cachetest.ini"))
        Assert.False(File.Exists(sFile))
        Common.hs.FlushIniCache()
        Assert.Contains("Colour=red", File.ReadAllText(sFile))
        ' GetINISection joins a section's entries as key=value strings separated by Chr(0), in the
        ' order they were written.
        Assert.Equal("Colour=red" & Chr(0) & "Size=9", Common.hs.GetINISection("Main", "cachetest.ini"))

        File.WriteAllText(sFile, "[Main]" & vbCrLf & "Colour=blue" & vbCrLf & "[Empty]" & vbCrLf)
        ' Moving the write time 5 s ahead makes the file look changed to the cache even if the
        ' rewrite falls in the same second.
        File.SetLastWriteTime(sFile, Now.AddSeconds(5))
        Assert.Equal("blue", Common.hs.GetIniSetting("Main", "Colour", "none", "cachetest.ini"))
        ' The reread replaces the cached section, so Size, gone from the file, falls back to its
        ' default; an empty or absent section gives an empty string.
        Assert.Equal("none", Common.hs.GetIniSetting("Main", "Size", "none", "cachetest.ini"))
        Assert.Equal("", Common.hs.GetINISection("Empty", "cachetest.ini"))
        Assert.Equal("", Common.hs.GetINISection("Missing", "cachetest.ini"))

        Common.hs.ClearIniSection("Main", "cachetest.ini")
        Assert.Equal("none", Common.hs.GetIniSetting("Main", "Colour", "none", "cachetest.ini"))
    End Sub

    <Fact>
    Public Sub ALogFileGetsItsNewLinesAfterItsOldOnes()
        Dim sFile As String = Path.Combine(ProgramFixture.Folder, "Data", "append.txt")
        File.WriteAllText(sFile, "old line" & vbCrLf)
        ' The asserted text shows that tsoNet adds to an existing file instead of overwriting it.
        Dim oLog As New xapHTTPTray.tsoNet(sFile)
        oLog.Writeline("new")
        oLog.Close()
        Assert.Equal("old line" & vbCrLf & "new" & vbCrLf, File.ReadAllText(sFile))
    End Sub

    <Fact>
    Public Sub ItemsPathsAndNames()
        ' StringItem counts items from 1 and gives an empty string past the last one.
        Assert.Equal("b", Common.hs.StringItem("a,b,c", 2, ","))
        Assert.Equal("", Common.hs.StringItem("a,b,c", 4, ","))
        ' GetAppPath has no trailing slash.
        Assert.Equal(ProgramFixture.Folder.TrimEnd("/"c), Common.hs.GetAppPath)
        Assert.Equal(Net.Dns.GetHostName, Common.hs.GetThisComputer)
    End Sub

    <Fact>
    Public Sub InternalValuesGoOnlyToTheProgramsOwnSection()
        ' Only a section matching the program's own, Temp0x, in any case, in its own ini file
        ' named in any case, is written; the other section and the other file stay untouched.
        P.Form.SetInternalValue("temp0x", "TestKey", "42", "XAPMCSTEMP0X.INI")
        P.Form.SetInternalValue("Other", "TestKey2", "43", "xapmcsTemp0x.ini")
        P.Form.SetInternalValue("Temp0x", "TestKey3", "44", "other.ini")
        Dim sIni As String = File.ReadAllText(Path.Combine(ProgramFixture.Folder, "Config", "xapmcsTemp0x.ini"))
        Assert.Contains("TestKey=42", sIni)
        Assert.DoesNotContain("TestKey2", sIni)
        Assert.Equal("", Common.hs.GetIniSetting("Temp0x", "TestKey3", "", "other.ini"))
    End Sub

    <Fact>
    Public Sub TrayShowsWhatTheLineIsDoingAndItsMenuOpensThePages()
        Dim oTray = xapHTTPTray.Headers.oTray
        ' A line with a bad serial leaves the tray text at Reading; a good line brings Temp0x
        ' Waiting.
        P.Device.Send("Temp #01 [BAD] = 70.0F")
        Assert.True(WaitFor(Function() oTray.oNotifyIcon.Text = "Reading"))
        P.Device.Send("Temp #01 [00000000000XA110] = 62.0F")
        Assert.True(WaitFor(Function() oTray.oNotifyIcon.Text = "Temp0x Waiting"))

        Dim sDir As String = Path.Combine(Path.GetTempPath, "iexplore" & Now.Ticks)
        Directory.CreateDirectory(sDir)
        Environment.SetEnvironmentVariable("IEXPLORE_DIR", sDir)
        ' With stubs/bin first on PATH, the menu starts the iexplore found there, and the test
        ' expects each fetched page and a log of URLs in IEXPLORE_DIR.
        Environment.SetEnvironmentVariable("PATH", Path.GetFullPath(Path.Combine(ProgramFixture.Folder, "../../../../stubs/bin")) & ":" & Environment.GetEnvironmentVariable("PATH"))
        ' The first three menu items open the status, comm and message pages.
        For i As Integer = 0 To 2
            oTray.oMenu.MenuItems(i).PerformClick()
        Next
        For Each sPage As String In {"stat", "comm", "mess"}
            Dim sFile As String = Path.Combine(sDir, "iexplore_" & sPage & ".html")
            Assert.True(WaitFor(Function() File.Exists(sFile) AndAlso File.ReadAllText(sFile).EndsWith("</html>"), 20), sPage)
        Next
        Assert.Contains("Temp05 / Temp08 Status", File.ReadAllText(Path.Combine(sDir, "iexplore_stat.html")))
        Assert.Contains("1 Wire Communications", File.ReadAllText(Path.Combine(sDir, "iexplore_comm.html")))
        Assert.Contains("1 Wire Messages", File.ReadAllText(Path.Combine(sDir, "iexplore_mess.html")))
        Assert.Contains("http://localhost:" & ProgramFixture.HTTP_PORT & "/stat", File.ReadAllText(Path.Combine(sDir, "iexplore.log")))
    End Sub
End Class
