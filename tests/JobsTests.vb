''' <summary>
''' One test a job of the program, each on a running program and its own attached HIDs.
''' </summary>
Public Class JobsTests

    ''' <summary>
    ''' Name of the supply's device file in the test folder. The same name plus ".out" collects the
    ''' lines the program sends to it.
    ''' </summary>
    Const Supply As String = "1FC9_8028"

    Private Shared Function IconColor(ByVal icon As Icon) As Color
        ' Samples the center pixel of the icon's bitmap to tell which status color it carries.
        Return icon.ToBitmap().GetPixel(8, 8)
    End Function

    <Fact>
    Public Sub StartOpensTheWindowAndHidesItToTheTray()
        Using program As New RunningProgram()
            Assert.Equal("Smart UPS", program.Form.Text)
            Assert.Equal("Status:", program.Form.Label1.Text)
            Assert.NotNull(program.Form.picLogo.Image)
            ' The form is shown first, then the first poll hides it while the tray icon stays
            ' visible.
            RunningProgram.WaitFor(Function() Not program.Form.Visible)
            Assert.True(program.Form.NotifyIcon1.Visible)
            Assert.Equal("Smart UPS", program.Form.NotifyIcon1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub FindsTheSupplyAmongOtherHids()
        ' Another HID is listed before the supply. The supply's empty content means no report has
        ' arrived yet.
        Using program As New RunningProgram("046D_C077", "00", Supply, "")
            ' Found but silent: no report yet.
            RunningProgram.WaitFor(Function() program.Form.lblStato.BackColor = Color.Yellow)
            Assert.Equal("NA", program.Form.lblStato.Text)
            program.SetDevice(Supply, "00")
            RunningProgram.WaitFor(Function() program.Form.lblStato.Text = "Powered")
            ' No line reaches the other device, because the program writes only to the supply it
            ' found.
            Assert.Empty(program.Lines("046D_C077.out"))
        End Using
    End Sub

    <Fact>
    Public Sub ShowsTheStatusFromTheLowHexDigit()
        ' Only the low hex digit decides the status. "18" ends in 8 and gives Not Powered; "80"
        ' ends in 0 and gives Powered.
        Using program As New RunningProgram(Supply, "18")
            RunningProgram.WaitFor(Function() program.Form.lblStato.Text = "Not Powered")
            Assert.Equal(Color.Red, program.Form.lblStato.BackColor)
            Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), IconColor(program.Form.NotifyIcon1.Icon).ToArgb())
            program.SetDevice(Supply, "80")
            RunningProgram.WaitFor(Function() program.Form.lblStato.Text = "Powered")
            Assert.Equal(Color.LightGreen, program.Form.lblStato.BackColor)
            Assert.Equal(Color.Green.ToArgb(), IconColor(program.Form.Icon).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub KeepsTheRelayOnOnlyWhilePowered()
        Using program As New RunningProgram(Supply, "00")
            ' While powered, the relay line "00 32" is sent repeatedly; two lines prove it is
            ' repeated.
            RunningProgram.WaitFor(Function() program.Lines(Supply & ".out").Length >= 2)
            Assert.All(program.Lines(Supply & ".out"), Sub(line) Assert.Equal("00 32", line))
            program.SetDevice(Supply, "08")
            RunningProgram.WaitFor(Function() program.Form.lblStato.Text = "Not Powered")
            Dim sent As Integer = program.Lines(Supply & ".out").Length
            ' No new line may arrive during 2.5 seconds after the status turns Not Powered.
            Thread.Sleep(2500)
            Assert.Equal(sent, program.Lines(Supply & ".out").Length)
        End Using
    End Sub

    <Fact>
    Public Sub ShutsThePcDownOnceOnCode4()
        Using program As New RunningProgram(Supply, "04")
            RunningProgram.WaitFor(Function() program.Lines("shutdown.log").Length > 0)
            Thread.Sleep(2500)
            ' Still a single logged shutdown call after 2.5 more seconds shows that code 4
            ' triggers it only once.
            Assert.Equal({"-s -t 001 -f"}, program.Lines("shutdown.log"))
        End Using
    End Sub

    <Fact>
    Public Sub UnpluggingShowsTheDisconnectOnceAndThenCloseEnds()
        Using program As New RunningProgram(Supply, "00")
            RunningProgram.WaitFor(Function() program.Form.lblStato.Text = "Powered")
            ' Deleting the device file makes the next read fail, just as unplugging would.
            File.Delete(program.DeviceFile(Supply))
            Assert.Equal("Device disconnected! Restart the application...", program.CloseMessage())
            ' The tick that shows the message may have read the status just before the read failed.
            RunningProgram.WaitFor(Function() program.Form.Visible AndAlso program.Form.lblStato.Text = "NA")
            ' CloseMessage fails with TrueException when no box appears within 3 seconds, proving
            ' the message is not repeated.
            Assert.Throws(Of Sdk.TrueException)(Sub() program.CloseMessage(3))
            ' Polling goes on, so the supply is found again when it is plugged back in.
            program.SetDevice(Supply, "08")
            RunningProgram.WaitFor(Function() program.Form.lblStato.Text = "Not Powered")
            ' Unlike a close by the user while the supply is working, a Close after the disconnect
            ' ends the program.
            program.OnForm(AddressOf program.Form.Close)
            Assert.True(program.ProgramEnded())
        End Using
    End Sub

    <Fact>
    Public Sub ReadTimeoutShowsOnceAndClosesTheDevice()
        Using program As New RunningProgram(Supply, "")
            ' With empty content no report ever arrives, so the read times out.
            Assert.Equal("The attempt to read a report timed out.", program.CloseMessage(15))
            Assert.Throws(Of Sdk.TrueException)(Sub() program.CloseMessage(6))
            ' Reads the private device stream by reflection to confirm the timeout closed it.
            Assert.False(CType(GetType(frmUPS).GetField("fileStreamdevicedata", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(program.Form), FileStream).CanRead)
        End Using
    End Sub

    <Fact>
    Public Sub UserCloseHidesToTheTrayAndDoubleClickShows()
        Using program As New RunningProgram(Supply, "00")
            program.OnForm(AddressOf program.Form.Close)
            Assert.False(program.Form.Visible)
            Assert.False(program.ProgramEnded())
            ' Calls the private double-click handler by reflection, with no sender or event
            ' arguments.
            program.OnForm(Sub() GetType(frmUPS).GetMethod("NotifyIcon1_MouseDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(program.Form, {Nothing, Nothing}))
            Assert.True(program.Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub PcGoingOffTellsTheSupply()
        Using program As New RunningProgram(Supply, "00")
            RunningProgram.WaitFor(Function() program.Lines(Supply & ".out").Length > 0)
            program.OnForm(AddressOf Application.Exit)
            Assert.True(program.ProgramEnded())
            ' "00 16" is the last line sent to the supply when the program exits.
            Assert.Equal("00 16", program.Lines(Supply & ".out").Last())
        End Using
        ' With no supply found there is nothing to tell, and no error shows.
        Using program As New RunningProgram()
            program.Form.BeginInvoke(New Action(AddressOf Application.Exit))
            Assert.True(program.ProgramEnded())
        End Using
    End Sub

    <Fact>
    Public Sub DisplayExceptionShowsMessageModuleAndMethod()
        Using program As New RunningProgram()
            ' Throwing a real exception gives the failure a TargetSite to report.
            Dim failure As Exception = Assert.Throws(Of FormatException)(Sub() Convert.ToByte("x"))
            ' Posted with BeginInvoke so the test thread stays free to find and close the message
            ' box it shows.
            program.Form.BeginInvoke(New Action(Sub() frmUPS.DisplayException("frmUPS", failure)))
            Assert.Equal("Exception: " & failure.Message & vbCrLf & "Module: frmUPS" & vbCrLf & "Method: " & failure.TargetSite.Name, program.CloseMessage())
        End Using
    End Sub

End Class
