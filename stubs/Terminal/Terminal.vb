' Stand-in for a handheld terminal plugged in by USB: Terminal COMn image terminalID version.
' It makes a serial link with socat whose one end is the link COMn in the current folder, adds
' the terminal's entry to Win32_PnPEntity.txt, and sends the image as a screen message about once
' a second until its standard input ends; then it takes the entry out again and ends the link.
Imports System.Drawing
Imports System.IO
Imports System.Threading

Module Terminal
    Private Const Inventory As String = "Win32_PnPEntity.txt"

    Sub Main(args As String())
        Dim comName As String = args(0)
        Dim image As New Bitmap(args(1))
        ' The program drops a message equal to the last one, so the rows go top-down and bottom-up
        ' by turns: every message paints the same picture, and a window opened later still gets it.
        Dim rows As IEnumerable(Of Integer) = Enumerable.Range(0, image.Height)
        Dim frames As Byte()() = {ScreenFrame(image, rows, args), ScreenFrame(image, rows.Reverse(), args)}

        Dim link As Process = Process.Start("socat", $"pty,rawer,link={comName} pty,rawer,link={comName}.terminal")
        Do Until File.Exists(comName) AndAlso File.Exists(comName & ".terminal")
            Thread.Sleep(100)
        Loop
        Dim entry As String = String.Join(vbTab, $"Terminal ({comName})", $"USB\VID_065A&PID_A002\{comName}",
                                          "{4d36e978-e325-11ce-bfc1-08002be10318}", "USB\VID_065A&PID_A002&REV_5000")
        If Not File.Exists(Inventory) Then File.WriteAllText(Inventory, "Name" & vbTab & "DeviceID" & vbTab & "ClassGuid" & vbTab & "HardwareID[]" & vbLf)
        File.AppendAllText(Inventory, entry & vbLf)

        Dim port As New FileStream(comName & ".terminal", FileMode.Open, FileAccess.Write)
        Dim sender As New Thread(Sub()
                                     Do
                                         For Each frame As Byte() In frames
                                             port.Write(frame, 0, frame.Length)
                                             port.Flush()
                                             Thread.Sleep(1000)
                                         Next
                                     Loop
                                 End Sub)
        sender.IsBackground = True
        sender.Start()
        Console.In.ReadToEnd()
        File.WriteAllLines(Inventory, File.ReadAllLines(Inventory).Where(Function(line) line <> entry))
        link.Kill()
        File.Delete(comName)
        File.Delete(comName & ".terminal")
    End Sub

    ' A frame: 0x02, the version, the terminal ID, the length and the message: a screen packet of
    ' the image's size, then a pixel packet a row, each pixel in RGB565.
    Private Function ScreenFrame(image As Bitmap, rows As IEnumerable(Of Integer), args As String()) As Byte()
        Dim message As New MemoryStream
        Dim words As New BinaryWriter(message)
        For Each word As Integer In {3, image.Width, image.Height, 65535}
            words.Write(CUShort(word))
        Next
        For Each y As Integer In rows
            For Each word As Integer In {3 + image.Width, 0, y, image.Width}
                words.Write(CUShort(word))
            Next
            For x As Integer = 0 To image.Width - 1
                Dim c As Color = image.GetPixel(x, y)
                words.Write(CUShort(CInt(c.R) >> 3 << 11 Or CInt(c.G) >> 2 << 5 Or c.B >> 3))
            Next
        Next
        Dim frame As New MemoryStream
        Dim header As New BinaryWriter(frame)
        header.Write(CByte(2))
        header.Write(CByte(args(3)))
        header.Write(CUShort(args(2)))
        header.Write(CInt(message.Length))
        header.Write(message.ToArray())
        Return frame.ToArray()
    End Function
End Module
