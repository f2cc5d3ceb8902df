Imports modWebServices

Namespace My
    Partial Friend Class MyApplication

        ' Under Mono both the framework's handler and app_ThreadException receive a UI thread's
        ' error; it is reported once.
        Private ultimoError As System.Exception

        Private Sub ShowDebugOutput(ex As System.Exception)
            If ex Is ultimoError Then Return
            ultimoError = ex
            Console.Error.WriteLine(ex.ToString())
            PublicarErrorSlack()
        End Sub

        Private Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            AddHandler System.AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomain_UnhandledException
            AddHandler System.Windows.Forms.Application.ThreadException, AddressOf app_ThreadException
        End Sub

        Private Sub PublicarErrorSlack() 'para que guarde las capturas de pantalla

            SlackApi.Slack.PostChatPostMessage()
            Dim carpetaCapturas As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
            Dim MyDateString As String = Date.Now.ToString
            ' Strips the separators from the culture-dependent date text, e.g. "12/06/2015
            ' 19:13:54" becomes "12062015191354", so the file name holds no slashes or colons.
            MyDateString = MyDateString.Replace(":", "")
            MyDateString = MyDateString.Replace("/", "")
            MyDateString = MyDateString.Replace("-", "")
            MyDateString = MyDateString.Replace(" ", "")
            ' The file name is the user name without spaces plus that stamp, so two captures in
            ' the same second overwrite each other.
            Dim fileName As String = modEntities.ClsVariablesSesion.Instancia.Usuario.usuario.Replace(" ", "") + MyDateString + ".jpg"
            If (Not carpetaCapturas.EndsWith("\")) Then
                carpetaCapturas = carpetaCapturas + "\"
            End If
            Dim picture As New PictureBox

            Dim capture = modFunciones.FuncUtiles.CaptureScreen
            Dim filePath As String = carpetaCapturas + fileName
            capture.Save(filePath, Imaging.ImageFormat.Jpeg)
            picture.Image = capture
            If picture.Image IsNot Nothing Then
                picture.Image.Save(carpetaCapturas + fileName, Imaging.ImageFormat.Jpeg)
            End If
            ' The Base64 payload is BMP-encoded, not the JPEG written to disk.
            Dim Str64 = modFunciones.FuncUtiles.BitmapToBase64String(capture, Imaging.ImageFormat.Bmp)
            SlackApi.Slack.PostFileUpload(carpetaCapturas, filePath, Str64, picture.Image)

            ' The capture is only a temporary file and is removed without going to the recycle
            ' bin.
            My.Computer.FileSystem.DeleteFile(filePath, FileIO.UIOption.OnlyErrorDialogs, FileIO.RecycleOption.DeletePermanently)

        End Sub
        Private Sub app_ThreadException(sender As System.Object, e As System.Threading.ThreadExceptionEventArgs)
            ' ThreadException can arrive off the UI thread, so it is marshalled onto MainForm's
            ' thread and this handler runs again there.
            If MainForm.InvokeRequired Then
                MainForm.Invoke(New SafeApplicationThreadException(AddressOf app_ThreadException), sender, e)
            Else
                ShowDebugOutput(e.Exception)

            End If
        End Sub

        Private Sub AppDomain_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
            ShowDebugOutput(CType(e.ExceptionObject, Exception))
        End Sub

        Private Sub MyApplication_UnhandledException(
  sender As Object,
  e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs
) Handles Me.UnhandledException
            ShowDebugOutput(e.Exception)
        End Sub

        ''' <summary>
        ''' Matches app_ThreadException's signature so Invoke can call it.
        ''' </summary>
        Private Delegate Sub SafeApplicationThreadException(sender As Object, e As System.Threading.ThreadExceptionEventArgs)

    End Class
End Namespace
