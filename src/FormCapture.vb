Public Class FormCapture
    Public PortName As String
    Public MainForm As Form1

    ''' <summary>
    ''' Titles the window with name and shows the image that the message's packets paint. A screen
    ''' packet (word 3 is 65535) starts an image of its width and height; a pixel packet lays its
    ''' RGB565 words from (x, y) to the right, on to the next row after every w pixels.
    ''' </summary>
    Public Sub UpdateImage(name As String, message As Byte())
        Text = name
        Dim image As Bitmap = Nothing
        Dim index As Integer = 0
        While index + 8 <= message.Length
            Dim words As Integer = BitConverter.ToUInt16(message, index)
            Dim x As Integer = BitConverter.ToUInt16(message, index + 2)
            Dim y As Integer = BitConverter.ToUInt16(message, index + 4)
            Dim w As Integer = BitConverter.ToUInt16(message, index + 6)
            If w = 65535 Then
                image = New Bitmap(x, y)
            ElseIf image IsNot Nothing Then
                For i As Integer = 0 To words - 4
                    Dim c As Integer = BitConverter.ToUInt16(message, index + 8 + i * 2)
                    image.SetPixel(x + i Mod w, y + i \ w, Color.FromArgb((c >> 11) * 255 \ 31, ((c >> 5) And 63) * 255 \ 63, (c And 31) * 255 \ 31))
                Next
            End If
            index += (words + 1) * 2
        End While
        PictureBox1.Image = image
        If image IsNot Nothing Then ClientSize = image.Size
    End Sub

    Private Sub FormCapture_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        MainForm.CurrentCaptures.Remove(PortName)
    End Sub
End Class
