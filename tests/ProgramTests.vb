''' <summary>
''' Checks that a declined agreement is not saved and is asked again, that an accepted one is saved
''' and skipped at the next start, that Label3 shows it anew, and that Exit ends a real process with
''' a terminal connected.
''' </summary>
Public Class ProgramTests
    <Fact> Sub StartAsksForTheAgreementUntilItIsAccepted()
        RemoteScreenOPH.My.Settings.AcceptEULA = False
        Program.Run(Function() Click(Open(Of Form2)()?.ButtonDecline))
        Assert.False(RemoteScreenOPH.My.Settings.AcceptEULA)

        Program.Run(Function() Click(Open(Of Form2)()?.ButtonAccept),
                    Function() Click(Open(Of Form1)()?.Button1))
        ' Reload reads the saved settings back, so the True must have been saved, not only set.
        RemoteScreenOPH.My.Settings.Reload()
        Assert.True(RemoteScreenOPH.My.Settings.AcceptEULA)

        Program.Run(Function() Open(Of Form2)() Is Nothing AndAlso Click(Open(Of Form1)()?.Button1))
    End Sub

    <Fact> Sub Label3ShowsTheAgreementAgainAndEitherButtonClosesIt()
        Dim form As Form1 = Nothing
        Dim showAgreement As Func(Of Boolean) = Function()
                                                    form = Open(Of Form1)()
                                                    ' OnClick is protected, so reflection is used to
                                                    ' raise the label's click.
                                                    GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.Label3, {EventArgs.Empty})
                                                    Return True
                                                End Function
        Program.Run(AddressOf Started, showAgreement, Function() Click(Open(Of Form2)()?.ButtonDecline),
                    showAgreement, Function() Open(Of Form2)() IsNot Nothing AndAlso Click(Open(Of Form2)().ButtonAccept),
                    Function() Open(Of Form2)() Is Nothing AndAlso Click(form.Button1))
    End Sub

    <Fact> Sub ExitEndsTheProcessWithATerminalConnected()
        Using terminal As New Link("COM29"), program As New Process
            Inventory(Device("COM29", "USB\VID_065A&PID_A002\9"))
            ' A new user's start, clicked as a person would: Accept, USB, then Exit.
            program.StartInfo = New ProcessStartInfo("mono", "RemoteScreenOPH.exe") With {.UseShellExecute = False}
            ' A fresh, empty HOME holds no saved settings, so the process starts as a new user
            ' would.
            If Directory.Exists("home") Then Directory.Delete("home", True)
            program.StartInfo.EnvironmentVariables("HOME") = Directory.CreateDirectory("home").FullName
            program.Start()
            For Each click As String In {"License Agreement"" mousemove --window %1 238 238", "Remote Screen"" mousemove --window %1 18 51", "Remote Screen"" mousemove --window %1 248 150"}
                Thread.Sleep(2000)
                ' Each click waits up to 20 seconds for the titled window to be visible before
                ' moving and clicking inside it.
                Process.Start("xdotool", "search --sync --onlyvisible --name """ & click & " click 1").WaitForExit(20000)
            Next
            Dim ended As Boolean = program.WaitForExit(10000)
            ' Killed if still running so it does not outlive the test.
            If Not ended Then program.Kill()
            Assert.True(ended)
        End Using
    End Sub
End Class
