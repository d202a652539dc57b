''' <summary>
''' One frame read from a terminal: its message, protocol version and terminal ID.
''' </summary>
Public Class ReceivedEventArgs
    Inherits EventArgs
    Public Message As Byte()
    Public Version As Integer
    Public TerminalID As UInt16
    Public Port As Comport
    Public EventInUiThread As Boolean
End Class

Public Class ConnectedEventArgs
    Inherits EventArgs
    Public Port As Comport
    Public Number As Integer
End Class

Public Class DisconnectedEventArgs
    Inherits EventArgs
    Public Port As Comport
    Public Number As Integer
End Class

Public Class BTChangedEventArgs
    Inherits EventArgs
    Public Port As Comport
    Public bConnected As Boolean
End Class
