''' <summary>The started program polls for its request file, and its tray icon's "Stop Process" ends
''' it, in a system tray (trayer) on the tests' X display, clicked with xdotool.</summary>
<Collection("stand-ins")>
Public Class TrayTests
    ''' <summary>
    ''' Runs a tool to the end without a shell; its exit code is never checked, so a click that
    ''' fails shows up only as the program not stopping in time.
    ''' </summary>
    Private Shared Sub Run(ByVal command As String, ByVal arguments As String)
        Process.Start(New ProcessStartInfo(command, arguments) With {.UseShellExecute = False}).WaitForExit()
    End Sub

    <Fact>
    Public Sub StartedProgramPollsForRequestsAndStopProcessEndsIt()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "tray-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' On Linux the backslashes and colon are ordinary file-name characters, so Path.Combine
        ' puts one file with this whole literal name directly in the working directory.
        Dim requestFile As String = Path.Combine(folder, "c:\Shipping\ECS\Request\BatchProcess.xml")
        Dim tray As Process = Process.Start(New ProcessStartInfo("trayer",
            "--edge top --align left --widthtype pixel --width 200 --height 40 --transparent false") With {.UseShellExecute = False})
        Try
            ' Gives trayer a second to put up its 200 by 40 pixel tray at the top left before the
            ' program starts.
            Thread.Sleep(1000)
            Using program As Process = Process.Start(New ProcessStartInfo("mono", """" & GetType(Batch).Assembly.Location & """") With {
                                                         .UseShellExecute = False, .WorkingDirectory = folder})
                Thread.Sleep(4000)
                ' The program's removal of this file, within 8 seconds, is what shows it picked
                ' the request up.
                File.WriteAllText(requestFile, "<BatchRequest><OPERATION>NONE</OPERATION></BatchRequest>")
                Dim deadline As DateTime = DateTime.Now.AddSeconds(8)
                While File.Exists(requestFile) AndAlso DateTime.Now < deadline
                    Thread.Sleep(200)
                End While
                Dim pickedUp As Boolean = Not File.Exists(requestFile)
                ' The icon docks at the tray's left end; its menu opens below the pointer.
                For attempt As Integer = 1 To 10
                    ' Each attempt first waits up to 3 seconds for the program to exit, so the
                    ' loop ends as soon as a click has worked, after at most 10 right-click and
                    ' left-click pairs.
                    If program.WaitForExit(3000) Then Exit For
                    Run("xdotool", "mousemove 12 20 click 3")
                    Thread.Sleep(1000)
                    Run("xdotool", "mousemove 40 32 click 1")
                Next
                Dim stopped As Boolean = program.WaitForExit(3000)
                ' Killed before the assertions so that a failed assertion does not leave the
                ' program running.
                If Not stopped Then program.Kill()
                Assert.True(pickedUp, "a request dropped while the program ran was not picked up")
                Assert.True(stopped, "the program still ran after Stop Process was clicked")
                Assert.Equal(0, program.ExitCode)
            End Using
        Finally
            ' The tray is killed whatever happens, even when an assertion throws.
            tray.Kill()
        End Try
    End Sub
End Class
