Imports System.IO.Ports
Imports System.Threading

Public Class Comport

    Public Event _ReceivedEvent(e As ReceivedEventArgs)
    Public Event _BTChangedEvent(e As BTChangedEventArgs)

    Public ReadOnly portName As String
    Public ReadOnly PortType As ComportManager.PortType
    Private port As SerialPort
    Private carrier As Boolean

    Public Sub New(_portName As String, _type As ComportManager.PortType)
        portName = _portName
        PortType = _type
        port = New SerialPort(_portName)
        ' The reading thread wakes this often to see a closed port or a changed carrier.
        port.ReadTimeout = 100
    End Sub

    Public Sub Open()
        port.Open()
        If PortType = ComportManager.PortType.PORT_BLUETOOTH Then carrier = port.CDHolding
        ' DataReceived is never raised under Mono, so the port is read on a thread of its own that
        ' does not keep the process alive.
        Dim reader As New Thread(AddressOf ReadFrames)
        reader.IsBackground = True
        reader.Start()
    End Sub

    Public Sub Close()
        port.Close()
    End Sub

    Private Sub ReadFrames()
        Dim chunk(4095) As Byte
        Dim received As New List(Of Byte)
        Do While port.IsOpen
            Try
                If PortType = ComportManager.PortType.PORT_BLUETOOTH AndAlso port.CDHolding <> carrier Then
                    carrier = Not carrier
                    RaiseEvent _BTChangedEvent(New BTChangedEventArgs With {.Port = Me, .bConnected = carrier})
                End If
                Dim count As Integer = port.Read(chunk, 0, chunk.Length)
                ' Nothing read at once: the other end of the link has gone, so wait for a change.
                If count = 0 Then Thread.Sleep(port.ReadTimeout)
                received.AddRange(New ArraySegment(Of Byte)(chunk, 0, count))
                ' A frame: 0x02, the version, the terminal ID (UInt16), the length N (Int32) and N
                ' bytes of message. Bytes before a 0x02 are skipped.
                Do
                    Dim start As Integer = received.IndexOf(2)
                    received.RemoveRange(0, If(start < 0, received.Count, start))
                    If received.Count < 8 Then Exit Do
                    Dim header As Byte() = received.GetRange(0, 8).ToArray()
                    Dim length As Integer = BitConverter.ToInt32(header, 4)
                    If received.Count < 8 + length Then Exit Do
                    Dim message As Byte() = received.GetRange(8, length).ToArray()
                    received.RemoveRange(0, 8 + length)
                    RaiseEvent _ReceivedEvent(New ReceivedEventArgs With {.Message = message,
                        .Version = header(1), .TerminalID = BitConverter.ToUInt16(header, 2), .Port = Me, .EventInUiThread = True})
                Loop
            Catch ex As TimeoutException
            Catch ex As Exception
                Exit Do
            End Try
        Loop
    End Sub

End Class
