''' <summary>
''' Runs the program on socat links with a written device list, and checks which ports it opens,
''' what it reads and how capture windows show it. Each test queues steps that Run retries until
''' they answer True. Started waits for Form1 and Main stores it in form, so any step that reads
''' form must come after Main. The last step clicks Button1 to end the run, and the assertions then
''' read what the handlers recorded.
''' </summary>
Public Class PortTests
    Private form As Form1

    Private Function Main() As Boolean
        form = Open(Of Form1)()
        Return True
    End Function

    ''' <summary>
    ''' Returns True at once, so the step after it is the one that waits for what the change starts.
    ''' </summary>
    Private Function CheckUsb(checked As Boolean) As Boolean
        form.CB_Usb.Checked = checked
        Return True
    End Function

    <Fact> Sub UsbConnectsOnlyTheTerminalsThatMatchAndUncheckingClosesThem()
        Dim opened As New List(Of String)
        Dim closed As New List(Of String)
        ' All four are ports, but only COM21's entry keeps every default of Device; the others
        ' differ in revision, bus or class.
        Using scanner As New Link("COM21"), otherRevision As New Link("COM22"), otherBus As New Link("COM23"), otherClass As New Link("COM24")
            Inventory(Device("COM22", "USB\VID_065A&PID_A002\2", "USB\VID_065A&PID_A002&REV_4000"),
                      Device("COM23", "FTDIBUS\VID_065A&PID_A002\3"),
                      Device("COM24", "USB\VID_065A&PID_A002\4", classGuid:="{4d36e96d-e325-11ce-bfc1-08002be10318}"),
                      Device("COM21", "USB\VID_065A&PID_A002\1"))
            ' Handlers go in after Main and before USB is checked, so the first scan is seen.
            Program.Run(AddressOf Started, AddressOf Main,
                        Function()
                            ' A handler may read the list while the scan that raised it goes on.
                            AddHandler form.ComportMngr.ConnectedEvent, Sub(sender, e) opened.Add($"{e.Port?.portName} {form.ComportMngr.count}")
                            AddHandler form.ComportMngr.DisconnectedEvent, Sub(sender, e) closed.Add(e.Port.portName)
                            Return CheckUsb(True)
                        End Function,
                        Function() form.ButtonCapture.Enabled AndAlso form.LabelConnect.Enabled AndAlso CheckUsb(False),
                        Function() Not form.ButtonCapture.Enabled AndAlso Not form.LabelConnect.Enabled AndAlso Click(form.Button1))
        End Using
        ' ConnectedEvent fired once, for COM21, with the manager already counting it.
        Assert.Equal({"COM21 1"}, opened)
        Assert.Equal({"COM21"}, closed)
    End Sub

    <Fact> Sub ArrivalRescansAndRemovalClosesThePortAndClearsItsWindow()
        Dim capture As FormCapture = Nothing
        Using terminal As New Link("COM25")
            ' Empty, so checking USB connects nothing until the arrival step rewrites the list.
            Inventory()
            RemoteScreenOPH.My.Settings.AcceptEULA = False
            Program.Run(Function()
                            ' A device that comes while the agreement is still asked for.
                            If Open(Of Form2)() Is Nothing Then Return False
                            ' An arrival reaches Form1 before the agreement is answered, and the
                            ' run must still go on.
                            DeviceChanged(Open(Of Form1)(), True, "COM25")
                            Return True
                        End Function,
                        AddressOf Started, AddressOf Main, Function() CheckUsb(True),
                        Function()
                            ' Written before the arrival, since the rescan it starts reads this
                            ' list.
                            Inventory(Device("COM25", "USB\VID_065A&PID_A002\5"))
                            DeviceChanged(form, True, "COM25")
                            Return True
                        End Function,
                        Function() Click(form.ButtonCapture),
                        Function()
                            capture = Open(Of FormCapture)()
                            ' Version 2, terminal 5: a 1 x 1 screen packet, then a pixel packet
                            ' whose first word 4 gives one pixel, F800 or red, at (0, 0).
                            Return terminal.Send(Frame(2, 5, 3, 1, 1, 65535, 4, 0, 0, 1, &HF800))
                        End Function,
                        Function() capture.Text = "COM25" AndAlso capture.PictureBox1.Image IsNot Nothing,
                        Function()
                            DeviceChanged(form, False, "COM25")
                            Return True
                        End Function,
                        Function() Not form.ButtonCapture.Enabled AndAlso Click(form.Button1))
        End Using
        ' Removing COM25 blanks both the title and the picture of its capture window.
        Assert.Equal("", capture.Text)
        Assert.Null(capture.PictureBox1.Image)
    End Sub

    <Fact> Sub CaptureDrawsEachNewScreenOfItsTerminal()
        ' A 3 x 2 screen; a pixel packet at (1, 0), 2 wide: red, green, then blue, white a row below.
        Dim screen As Byte() = Frame(3, 7, 3, 3, 2, 65535, 7, 1, 0, 2, &HF800, &H7E0, &H1F, &HFFFF)
        Dim titles As New List(Of String)
        Dim capture As FormCapture = Nothing
        Using terminal As New Link("COM26")
            Inventory(Device("COM26", "USB\VID_065A&PID_A002\6"))
            Program.Run(AddressOf Started, AddressOf Main, Function() CheckUsb(True),
                        Function() Click(form.ButtonCapture),
                        Function()
                            capture = Open(Of FormCapture)()
                            ' TextChanged fires only on a real change, so titles keeps each new
                            ' title in order.
                            AddHandler capture.TextChanged, Sub() titles.Add(capture.Text)
                            Return terminal.Send(screen)
                        End Function,
                        Function()
                            If capture.PictureBox1.Image Is Nothing Then Return False
                            Dim image As Bitmap = capture.PictureBox1.Image
                            Assert.Equal(New Size(3, 2), image.Size)
                            ' Colours are compared as ARGB because Color equality also compares
                            ' names.
                            Assert.Equal({Color.Red, Color.Lime, Color.Blue, Color.White}.Select(Function(c) c.ToArgb()),
                                         {image.GetPixel(1, 0), image.GetPixel(2, 0), image.GetPixel(1, 1), image.GetPixel(2, 1)}.Select(Function(c) c.ToArgb()))
                            ' Blanked so the next title is recorded again; the last frame sent, a
                            ' 1 x 1 screen, is what the next step waits for.
                            capture.Text = ""
                            ' A packet whose length word is 65534, and one shorter than 8 bytes, are passed over.
                            Return terminal.Send(screen.Concat(Frame(2, 7, 65534, 1, 1, 1)).Concat(Frame(2, 7, 3, 2, 2, 65535, 3)).
                                                 Concat(Frame(2, 7, 3, 1, 1, 65535)).ToArray())
                        End Function,
                        Function() capture.PictureBox1.Image.Width = 1 AndAlso Click(form.ButtonCapture),
                        Function() Open(Of FormCapture)() Is capture,
                        Function()
                            ' FormClosed takes the window out of CurrentCaptures, so this click
                            ' opens a new one where the click before reused it.
                            capture.Close()
                            Return Click(form.ButtonCapture)
                        End Function,
                        Function() Open(Of FormCapture)() IsNot capture AndAlso Click(form.Button1))
        End Using
        ' The version 3 frame titled it 0007 and the version 2 frames COM26 once; the resent
        ' screen added no second 0007, so a message equal to the last is not shown again.
        Assert.Equal({"0007", "", "COM26"}, titles)
    End Sub

    <Fact> Sub EachFrameIsReceivedOnceWholeHoweverItArrives()
        Dim first As Byte() = Frame(1, 300, 3, 1, 2, 3)
        Dim second As Byte() = Frame(3, 7, 3, 4, 5, 6)
        Dim received As New List(Of String)
        Using terminal As New Link("COM27")
            Inventory(Device("COM27", "USB\VID_065A&PID_A002\7"))
            Program.Run(AddressOf Started, AddressOf Main,
                        Function()
                            AddHandler form.ComportMngr.ReceivedEvent, Sub(sender, e) received.Add($"{e.Version} {e.TerminalID} {BitConverter.ToString(e.Message)} {e.Port.portName}")
                            Return CheckUsb(True)
                        End Function,
                        Function() form.ButtonCapture.Enabled AndAlso terminal.Send(New Byte() {&H55, &HAA}.Concat(first.Take(5)).ToArray()),
                        Function() terminal.Send(first.Skip(5).Concat(second).ToArray()),
                        Function() received.Count = 2 AndAlso Click(form.Button1))
        End Using
        ' The noise bytes hold no 0x02 and are dropped; the first five bytes of first wait, being
        ' under 8, until the rest comes.
        Assert.Equal({"1 300 03-00-01-00-02-00-03-00 COM27", "3 7 03-00-04-00-05-00-06-00 COM27"}, received)
    End Sub

    <Fact> Sub BluetoothPortFollowsItsCarrier()
        Dim closed As New List(Of String)
        ' Outside Using, since a step disposes it while the program runs.
        Dim terminal As New Link("COM28")
        ' BTHENUM IDs make COM28 a Bluetooth port, opened here through EnableBluetooth without USB
        ' checked.
        Inventory(Device("COM28", "BTHENUM\{00001101-0000-1000-8000-00805F9B34FB}_LOCALMFG&0000\7&1A2B&0&000000000000_00000008", "BTHENUM\{00001101-0000-1000-8000-00805F9B34FB}_LOCALMFG&0000"))
        Program.Run(AddressOf Started, AddressOf Main,
                    Function()
                        AddHandler form.ComportMngr.DisconnectedEvent, Sub(sender, e) closed.Add($"{e.Port.portName} {e.Port.PortType} {e.Number}")
                        form.ComportMngr.EnableBluetooth = True
                        Return True
                    End Function,
                    Function()
                        If Not form.ButtonCapture.Enabled Then Return False
                        ' Killing socat ends the link; the next step waits for the program to drop
                        ' the port.
                        terminal.Dispose()
                        Return True
                    End Function,
                    Function() Not form.ButtonCapture.Enabled AndAlso Click(form.Button1))
        ' One DisconnectedEvent, for COM28 as PORT_BLUETOOTH, with Number 0.
        Assert.Equal({"COM28 PORT_BLUETOOTH 0"}, closed)
    End Sub
End Class
