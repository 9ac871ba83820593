Imports System.IO
Imports System.Threading

''' <summary>
''' A collection of its own with no shared fixture: this class sets up its own program instance.
''' </summary>
<CollectionDefinition("TrayHost")>
Public Class TrayHostCollection
End Class

''' <summary>
''' The program run as a user runs it, in a folder of its own, with its icon in a tray host
''' (trayer) on a display of its own, away from the icons of the program the other tests run, and
''' its menu used with xdotool.
''' </summary>
<Collection("TrayHost")>
Public Class TrayHostTests
    Const HTTP_PORT As String = "18016"
    ''' <summary>
    ''' A fresh folder for each test class instance, named from the clock ticks.
    ''' </summary>
    Private ReadOnly sFolder As String = Path.Combine(Path.GetTempPath, "xaprun" & Now.Ticks)
    ''' <summary>
    ''' A second device of its own on another free port, separate from the one ProgramFixture uses.
    ''' </summary>
    Private ReadOnly oDevice As New FakeDevice
    ''' <summary>
    ''' The first display number from 150 to 249 that has no X lock file, for example ":150". First
    ''' throws if every number is taken.
    ''' </summary>
    Private ReadOnly sDisplay As String = ":" & Enumerable.Range(150, 100).First(Function(n) Not File.Exists("/tmp/.X" & n & "-lock"))

    ''' <summary>
    ''' With bWait, output is redirected and the call waits up to 20 s, so callers can read
    ''' StandardOutput. Without it, the running process is returned so that the Finally block can
    ''' stop it.
    ''' </summary>
    Private Function Run(ByVal sFile As String, ByVal sArgs As String, Optional ByVal bWait As Boolean = True) As Process
        Dim oStart As New ProcessStartInfo(sFile, sArgs) With {.UseShellExecute = False, .WorkingDirectory = sFolder, .RedirectStandardOutput = bWait}
        ' stubs/bin is placed before the normal PATH, so programs found there take precedence over
        ' same-named system ones.
        oStart.EnvironmentVariables("PATH") = Path.GetFullPath(Path.Combine(ProgramFixture.Folder, "../../../../stubs/bin")) & ":" & Environment.GetEnvironmentVariable("PATH")
        oStart.EnvironmentVariables("IEXPLORE_DIR") = sFolder
        oStart.EnvironmentVariables("DISPLAY") = sDisplay
        Dim o As Process = Process.Start(oStart)
        If bWait Then o.WaitForExit(20000)
        Return o
    End Function

    ''' <summary>
    ''' Starts the program under mono without waiting, then polls /stat for up to 60 s until a whole
    ''' page arrives. Refused connections count as not ready.
    ''' </summary>
    Private Function StartProgram() As Process
        Dim o As Process = Run("mono", "xapmcsTemp0x.exe", False)
        Assert.True(WaitFor(Function()
                                Try
                                    Return HttpGet("http://127.0.0.1:" & HTTP_PORT & "/stat").Contains("</html>")
                                Catch ex As Exception
                                    Return False
                                End Try
                            End Function, 60))
        Return o
    End Function

    ''' <summary>
    ''' Right-clicks at (12,14), inside the tray area that trayer draws at the top left, and waits
    ''' for the "Menu PopUp" window. It then reads the window's geometry. Item height is
    ''' (HEIGHT−2)\4, so a HEIGHT of 90 gives 22, and entry 3 is clicked at Y+1+44+11 = Y+56, 40 px
    ''' in from X.
    ''' </summary>
    Private Sub Choose(ByVal iEntry As Integer)
        Run("xdotool", "mousemove 12 14 click 3")
        Dim sWindow As String = ""
        Assert.True(WaitFor(Function()
                                sWindow = Run("xdotool", "search --onlyvisible --name ""Menu PopUp""").StandardOutput.ReadToEnd.Trim
                                Return sWindow <> ""
                            End Function), "menu " & iEntry)
        Dim sGeometry As String = Run("xdotool", "getwindowgeometry --shell " & sWindow).StandardOutput.ReadToEnd
        Dim fGet As Func(Of String, Integer) = Function(s) CInt(Text.RegularExpressions.Regex.Match(sGeometry, s & "=(\d+)").Groups(1).Value)
        Dim iItem As Integer = (fGet("HEIGHT") - 2) \ 4
        Run("xdotool", "mousemove " & fGet("X") + 40 & " " & fGet("Y") + 1 + iItem * (iEntry - 1) + iItem \ 2 & " click 1")
    End Sub

    <Fact>
    Public Sub MenuOpensThePagesAndExitSavesWhatTheNextStartShows()
        ' Copies every file in the fixture folder into this test's own folder. Config is created
        ' first so the ini files can be written.
        Directory.CreateDirectory(Path.Combine(sFolder, "Config"))
        For Each sFile As String In Directory.GetFiles(ProgramFixture.Folder)
            File.Copy(sFile, Path.Combine(sFolder, Path.GetFileName(sFile)))
        Next
        ' No login lines here, and the Temp0x ini sets only the port and the device.
        File.WriteAllText(Path.Combine(sFolder, "Config", "branelorXap.ini"), "[Interface]" & vbCrLf & "InterfaceAddress=127.0.0.1" & vbCrLf & "BroadcastAddress=127.0.0.1" & vbCrLf)
        File.WriteAllText(Path.Combine(sFolder, "Config", "xapmcsTemp0x.ini"), "[Temp0x]" & vbCrLf & "HTTPPort=""" & HTTP_PORT & """" & vbCrLf & _
                          "temp05commport=""127.0.0.1:" & oDevice.Port & """" & vbCrLf)
        Dim oX As Process = Run("Xvfb", sDisplay & " -screen 0 800x600x24 -nolisten tcp", False)
        ' Waits for the display's socket file before trayer starts on it.
        Assert.True(WaitFor(Function() File.Exists("/tmp/.X11-unix/X" & sDisplay.Substring(1))), "display")
        Dim oTrayer As Process = Run("trayer", "--edge top --align left --widthtype pixel --width 200 --heighttype pixel --height 30 --SetDockType false --transparent false", False)
        Dim oProgram As Process = Nothing
        Try
            Thread.Sleep(1500)
            ' The program is started only after a fixed 1.5 s pause following trayer's launch.
            oProgram = StartProgram()
            Assert.True(WaitFor(Function() oDevice.Client IsNot Nothing), "line")
            ' With no sample interval set, a command still goes out before the device's first scan.
            HttpPost("http://127.0.0.1:" & HTTP_PORT & "/comm", "temp05cmd=VER&sendcmd=Send+Command")
            Assert.True(WaitFor(Function() oDevice.Received.Contains("VER" & vbCrLf)), "command")
            ' One temperature record between two "Reading Sensors..." lines.
            oDevice.Send("Reading Sensors...", "Temp #01 [0000000000E2E010] = 70.0F", "Reading Sensors...")
            Dim sUrl As String = "http://127.0.0.1:" & HTTP_PORT & "/stat"
            Assert.True(WaitFor(Function() HttpGet(sUrl).Contains("0000000000E2E010")), "sensor")
            Dim sPage As String = HttpGet(sUrl)
            ' Posts the whole status form back, adding Save, setting wdtstring to Z, and naming
            ' the sensor's row "Porch".
            HttpPost(sUrl, FormBody(sPage, "Save=Save&wdtstring=Z&Name" & RowOf(sPage, "0000000000E2E010") & "=Porch"))
            ' Seen after the save at the second scan: only Exit saves it.
            oDevice.Send("Humidity #01 [0000000000E2E026] = 40%")
            ' Gives the program time to take in the humidity record before the menu is used.
            Thread.Sleep(1000)

            ' A double-click on the icon. The check below expects it to open /stat once, in
            ' addition to the first menu entry.
            Run("xdotool", "mousemove 12 14 click --repeat 2 --delay 80 1")
            ' Entries 1 to 3 are expected to leave iexplore_stat.html, iexplore_comm.html and
            ' iexplore_mess.html in the folder.
            For Each i As Integer In {1, 2, 3}
                Choose(i)
                Thread.Sleep(1500)
            Next
            For Each sPage2 As String In {"stat", "comm", "mess"}
                Assert.True(WaitFor(Function() File.Exists(Path.Combine(sFolder, "iexplore_" & sPage2 & ".html")), 20), sPage2)
            Next
            ' Two "/stat " lines in the log: one from the double-click and one from menu entry 1.
            Assert.True(WaitFor(Function() File.ReadAllLines(Path.Combine(sFolder, "iexplore.log")).Count(Function(s) s.Contains("/stat ")) = 2), "double-click")

            ' Entry 4 must end the program within 20 s. The ini must then hold the humidity
            ' sensor's key with an H after it.
            Choose(4)
            Assert.True(oProgram.WaitForExit(20000), "exit")
            Dim sIni As String = File.ReadAllText(Path.Combine(sFolder, "Config", "xapmcsTemp0x.ini"))
            Assert.Contains("0000000000E2E026H=", sIni)

            ' The second start must show the saved name, the later sensor, wdtstring Z, and a
            ' sample interval of 1.
            oProgram = StartProgram()
            sPage = HttpGet(sUrl)
            Assert.Contains("value='Porch'", sPage)
            Assert.Contains("0000000000E2E026H", sPage)
            Assert.Contains("name='wdtstring' value='Z'", sPage)
            Assert.Contains("name='t05sampleinterval' value='1'", sPage)
        Finally
            ' Runs even when an assertion fails, so no program, trayer or Xvfb process is left
            ' running.
            If oProgram IsNot Nothing AndAlso Not oProgram.HasExited Then oProgram.Kill()
            Run("kill", oTrayer.Id & " " & oX.Id)
        End Try
    End Sub
End Class
