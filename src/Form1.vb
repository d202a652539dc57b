' Main window that follows serial port connections reported by a ComportManager and routes
' received capture data to one capture window per port. Windows device-change messages are passed
' to the manager, which raises the connected, disconnected and received events handled here.
' CurrentCaptures maps a port name to a Hashtable holding a "CaptureForm" and a "Capture" flag.
' The capture button fills it, and the received and disconnected handlers read it.
' prevReceivedMessage keeps the last message per port so that a repeated identical message is
' ignored.
Imports System.Runtime.InteropServices
Public Class Form1
    Public WithEvents ComportMngr As ComportManager
    Public CurrentCaptures As New Hashtable
    Private NowConnected As Boolean = False
    Private prevReceivedMessage As New Hashtable

    Private BitmapCaptureArray(61439) As Byte
    Private canvas As Image
    Private g As Graphics


    ''' <summary>
    ''' Windows WM_DEVICECHANGE message number (0x219), sent when devices such as USB serial
    ''' adapters are added or removed.
    ''' </summary>
    Const WM_DEVICECHANGE As UInt32 = 537UI

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' If the licence dialog is not confirmed, the form closes before ComportMngr is created,
        ' so later code must allow it to be Nothing.
        If Not My.Settings.AcceptEULA Then
            Dim f As New Form2
            f.ShowDialog()
            If f.DialogResult <> DialogResult.OK Then
                Me.Close()
                Exit Sub
            End If
            f.Dispose()
        End If
        ComportMngr = New ComportManager(Me)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The base handler runs first. The null-conditional call covers messages that arrive
        ' before Load has created the manager.
        MyBase.WndProc(m)
        If m.Msg = WM_DEVICECHANGE Then
            ComportMngr?.onDeviceChanged(m)
        End If
    End Sub

    Private Sub ComportMngr_ConnectedEvent(sender As Object, e As ConnectedEventArgs) Handles ComportMngr.ConnectedEvent
        NowConnected = True
        LabelConnect.Enabled = True
        ButtonCapture.BackColor = Color.FromArgb(128, 128, 255)
        ButtonCapture.Enabled = True
    End Sub

    Private Sub ComportMngr_DisconnectedEvent(sender As Object, e As DisconnectedEventArgs) Handles ComportMngr.DisconnectedEvent

        ' A disconnected port that has an active capture window gets an empty name and a
        ' zero-length buffer passed to UpdateImage.
        If e.Port IsNot Nothing AndAlso CurrentCaptures.Item(e.Port.portName) IsNot Nothing Then
            Dim aCurrentCapture As Hashtable = CType(CurrentCaptures.Item(e.Port.portName), Hashtable)
            If aCurrentCapture.Item("Capture") = True Then
                Dim aCaptureForm As FormCapture = CType(aCurrentCapture.Item("CaptureForm"), FormCapture)
                Dim b() As Byte = New Byte() {}
                aCaptureForm.UpdateImage("", b)
            End If
        End If

        ' The connection indicator and capture button are turned off only when e.Number is 0.
        If e.Number = 0 Then
            NowConnected = False
            LabelConnect.Enabled = False
            ButtonCapture.BackColor = SystemColors.ControlLight
            ButtonCapture.Enabled = False
        End If

    End Sub
    Private Sub ComportMngr_ReceivedEvent(sender As Object, e As ReceivedEventArgs) Handles ComportMngr.ReceivedEvent

        Dim msgIndex As Integer = 0
        Dim pPacket As Integer

        If e.Message Is Nothing Then Exit Sub

        ' Messages are compared byte for byte with the previous message from the same port. An
        ' exact repeat is dropped, and any other message replaces the stored one.
        If prevReceivedMessage.Item(e.Port.portName) IsNot Nothing AndAlso ByteArrayCompare(CType(prevReceivedMessage.Item(e.Port.portName), Byte()), e.Message) Then
            ' 同じデータが到着した
            Exit Sub
        Else
            prevReceivedMessage.Item(e.Port.portName) = e.Message
        End If

        ' Walks the message as consecutive packets of at least 8 bytes. The first UInt16 of each
        ' packet gives the step: with pPacket = 3 the next packet starts (3+1)*2 = 8 bytes later.
        While msgIndex + 8 <= e.Message.Length
            Dim aPortName As String = e.Port.portName
            ' From version 3 on, the name shown is the terminal ID padded to four digits, so 7
            ' becomes "0007". The capture lookup still uses the serial port name.
            If e.Version >= 3 Then
                aPortName = Format(e.TerminalID, "0000")
            End If

            pPacket = BitConverter.ToUInt16(e.Message, msgIndex)

            ' A packet whose UInt16 at offset 6 is 65535 makes the capture window receive the
            ' whole message, not just this packet.
            If BitConverter.ToUInt16(e.Message, msgIndex + 6) = 65535 Then

                If CurrentCaptures.Item(e.Port.portName) IsNot Nothing Then
                    Dim aCurrentCapture As Hashtable = CType(CurrentCaptures.Item(e.Port.portName), Hashtable)
                    If aCurrentCapture.Item("Capture") = True Then
                        Dim aCaptureForm As FormCapture = CType(aCurrentCapture.Item("CaptureForm"), FormCapture)
                        aCaptureForm.UpdateImage(aPortName, e.Message)
                    End If
                End If

            End If

            msgIndex += (pPacket + 1) * 2

        End While

    End Sub
    ''' <summary>
    ''' Two arrays are equal when they are the same reference, or when both are non-null, have the
    ''' same length and memcmp finds no differing byte.
    ''' </summary>
    Private Shared Function ByteArrayCompare(ByVal a As Byte(), ByVal b As Byte()) As Boolean
        If Object.ReferenceEquals(a, b) Then
            Return True
        End If

        If a Is Nothing OrElse b Is Nothing OrElse a.Length <> b.Length Then
            Return False
        End If

        Return memcmp(a, b, New System.UIntPtr(CType(a.Length, UInteger))) = 0
    End Function

    <DllImport("msvcrt.dll", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function memcmp(ByVal b1 As Byte(), ByVal b2 As Byte(), ByVal count As UIntPtr) As Int32
    End Function

    Private Class screenCapture
        Public portName As String
        Public form As Form
        Public Sub New(ByVal name As String, ByVal frm As Form)
            portName = name
            form = frm
        End Sub
    End Class

    Private Sub CB_Usb_CheckedChanged(sender As Object, e As EventArgs) Handles CB_Usb.CheckedChanged
        ComportMngr.EnableUsb = CB_Usb.Checked
    End Sub

    Private Sub ButtonCapture_Click(sender As Object, e As EventArgs) Handles ButtonCapture.Click
        ' Only USB ports get a capture window, and each port name gets at most one. For a port
        ' that already has one, the window is restored if minimised and brought to the front.
        For Each aOpenedPort As ComportManager.OpenedPort In ComportMngr.openedPorts
            If aOpenedPort.Type = ComportManager.PortType.PORT_USB Then
                If CurrentCaptures(aOpenedPort.Com.portName) Is Nothing Then
                    Dim frm As New FormCapture
                    frm.PortName = aOpenedPort.Com.portName
                    frm.MainForm = Me
                    Dim aOpenedPortInfo As New Hashtable
                    aOpenedPortInfo("CaptureForm") = frm
                    aOpenedPortInfo("Capture") = True
                    CurrentCaptures(aOpenedPort.Com.portName) = aOpenedPortInfo
                    frm.Show()
                Else
                    Dim aOpenedPortInfo As Hashtable = CType(CurrentCaptures(aOpenedPort.Com.portName), Hashtable)
                    Dim frm As FormCapture = CType(aOpenedPortInfo("CaptureForm"), FormCapture)
                    If frm.WindowState = FormWindowState.Minimized Then
                        frm.WindowState = FormWindowState.Normal
                    End If
                    frm.Activate()
                End If
            End If
        Next
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub Label3_Click(sender As Object, e As EventArgs) Handles Label3.Click
        Form2.Show()
    End Sub
End Class
