Namespace Global.modFunciones
    Public Class FuncUtiles
        ''' <summary>
        ''' A picture of the whole primary screen.
        ''' </summary>
        Public Shared Function CaptureScreen() As Bitmap
            Dim area = Screen.PrimaryScreen.Bounds
            ' Sized to the primary screen alone, so other monitors are left out; the caller owns
            ' the bitmap and disposes it.
            Dim captura As New Bitmap(area.Width, area.Height)
            Using g = Graphics.FromImage(captura)
                g.CopyFromScreen(area.Location, Point.Empty, area.Size)
            End Using
            Return captura
        End Function

        Public Shared Function BitmapToBase64String(imagen As Bitmap, formato As Imaging.ImageFormat) As String
            Using ms As New IO.MemoryStream
                imagen.Save(ms, formato)
                ' The bytes are taken before the stream is disposed; the format sets the encoding,
                ' and PNG keeps the pixels exact.
                Return Convert.ToBase64String(ms.ToArray())
            End Using
        End Function
    End Class
End Namespace
