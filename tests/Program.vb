Imports System.Runtime.InteropServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program on the test's thread as its start does, and takes the steps of a test on a
''' timer of that thread: each step is tried on every tick until it answers True.
''' </summary>
Friend Module Program
    Sub Run(ParamArray steps As Func(Of Boolean)())
        Dim pending As New Queue(Of Func(Of Boolean))(steps)
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Using timer As New System.Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
            AddHandler timer.Tick, Sub()
                                       If pending.Count > 0 AndAlso pending.Peek()() Then pending.Dequeue()
                                       If clock.Elapsed.TotalSeconds > 30 Then Application.Exit()
                                   End Sub
            ' Under Mono a run leaves a message that would end the next dialog at once.
            Application.DoEvents()
            Call New RemoteScreenOPH.My.MyApplication().Run({})
        End Using
        Assert.Empty(pending)
        Assert.InRange(clock.Elapsed.TotalSeconds, 0, 30)
    End Sub

    Function Open(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().LastOrDefault()
    End Function

    ''' <summary>Clicks a button that is shown and enabled; False while there is none.</summary>
    Function Click(button As Button) As Boolean
        If button Is Nothing OrElse Not button.CanSelect Then Return False
        button.PerformClick()
        Return True
    End Function

    ''' <summary>The main window is up, the agreement accepted where it was asked.</summary>
    Function Started() As Boolean
        Click(Open(Of Form2)()?.ButtonAccept)
        Return Open(Of Form1)()?.ComportMngr IsNot Nothing
    End Function

    Const Ports As String = "{4d36e978-e325-11ce-bfc1-08002be10318}"
    Const Scanner As String = "USB\VID_065A&PID_A002&REV_5000"

    ''' <summary>Writes the devices that the System.Management stand-in lists.</summary>
    Sub Inventory(ParamArray devices As String())
        File.WriteAllLines("Win32_PnPEntity.txt", {"Name" & vbTab & "DeviceID" & vbTab & "ClassGuid" & vbTab & "HardwareID[]"}.Concat(devices))
    End Sub

    Function Device(com As String, deviceId As String, Optional hardwareId As String = Scanner, Optional classGuid As String = Ports) As String
        Return String.Join(vbTab, $"Port ({com})", deviceId, classGuid, hardwareId)
    End Function

    ''' <summary>Hands Form1.WndProc the message that Windows sends when a port comes or goes.</summary>
    Sub DeviceChanged(form As Form1, arrival As Boolean, com As String)
        Dim broadcast As IntPtr = Marshal.AllocHGlobal(28)
        Marshal.WriteInt32(broadcast, 0, 28)
        Marshal.WriteInt32(broadcast, 4, 3)
        Marshal.WriteInt32(broadcast, 8, 0)
        Marshal.Copy(com.PadRight(8, ChrW(0)).ToCharArray(), 0, broadcast + 12, 8)
        Dim m As Message = Message.Create(IntPtr.Zero, &H219, New IntPtr(If(arrival, &H8000, &H8004)), broadcast)
        GetType(Form).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {m})
        Marshal.FreeHGlobal(broadcast)
    End Sub

    ''' <summary>A frame as a terminal sends it.</summary>
    Function Frame(version As Byte, terminalId As UShort, ParamArray words As UShort()) As Byte()
        Return {CByte(2), version}.Concat(BitConverter.GetBytes(terminalId)).Concat(BitConverter.GetBytes(words.Length * 2)).
            Concat(words.SelectMany(AddressOf BitConverter.GetBytes)).ToArray()
    End Function
End Module

''' <summary>
''' A serial link made by socat: the program opens name, the test writes to the other end.
''' </summary>
Friend Class Link
    Implements IDisposable
    Private ReadOnly name As String
    Private ReadOnly socat As Process
    Private ReadOnly peer As FileStream

    Sub New(_name As String)
        name = _name
        socat = Process.Start("socat", $"pty,rawer,link={name} pty,rawer,link={name}.test")
        Do Until File.Exists(name) AndAlso File.Exists(name & ".test")
            Thread.Sleep(50)
        Loop
        peer = New FileStream(name & ".test", FileMode.Open, FileAccess.Write)
    End Sub

    Function Send(ParamArray data As Byte()) As Boolean
        peer.Write(data, 0, data.Length)
        peer.Flush()
        Return True
    End Function

    Sub Dispose() Implements IDisposable.Dispose
        socat.Kill()
        socat.WaitForExit()
        File.Delete(name)
        File.Delete(name & ".test")
    End Sub
End Class
