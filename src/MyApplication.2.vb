Imports System.Threading

Namespace My
    Partial Friend Class MyApplication

        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup

            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf AppDomain_UnhandledException
            AddHandler System.Windows.Forms.Application.ThreadException, AddressOf app_ThreadException

        End Sub

        Private Sub PublicarErrorSlack()
            Dim Publicado = modWebServices.SlackApi.Slack.PostChatPostMessage()
            Dim carpetaCapturas = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData

            ' Strips the date and time separators so the name holds no ':' or '/', which Windows
            ' forbids in file names. For example, "12/06/2015 19:13:54" becomes "12062015191354".
            ' The exact digits depend on the current culture's format.
            Dim fechaSinEspacios = DateTime.Now.ToString().Replace(":", "").Replace("/", "").Replace("-", "").Replace(" ", "")

            Dim NombreImage = modEntities.ClsVariablesSesion.Instancia.Usuario.usuario.Replace(" ", "") + fechaSinEspacios + ".jpg"


            ' Ensures a trailing backslash so the plain string join below forms a valid path.
            If Not (carpetaCapturas.EndsWith("\")) Then
                carpetaCapturas += "\"
            End If

            Dim picture As New PictureBox()
            Dim Bitmap = modFunciones.FuncUtiles.CaptureScreen

            Dim PathFIle = carpetaCapturas + NombreImage


            Bitmap.Save(PathFIle, Imaging.ImageFormat.Jpeg)
            picture.Image = Bitmap


            If (picture.Image IsNot Nothing) Then
                picture.Image.Save(carpetaCapturas + NombreImage, System.Drawing.Imaging.ImageFormat.Jpeg)
            End If

            Dim Base64 = modFunciones.FuncUtiles.BitmapToBase64String(Bitmap, System.Drawing.Imaging.ImageFormat.Bmp)

            modWebServices.SlackApi.Slack.PostFileUpload(carpetaCapturas, PathFIle, Base64, picture.Image)
            ' Deletes the capture permanently, bypassing the Recycle Bin.
            My.Computer.FileSystem.DeleteFile(PathFIle, Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
        End Sub
        Private Sub app_ThreadException(sender As Object, e As ThreadExceptionEventArgs)
            ' ThreadException may arrive off the UI thread. Re-invoking on the main form's thread
            ' keeps the handling on the UI thread.
            If MainForm.InvokeRequired Then
                MainForm.Invoke(New SafeApplicationThreadException(AddressOf app_ThreadException), sender, e)
            Else
                ShowDebugOutput(e.Exception)
            End If
        End Sub

        Private Delegate Sub SafeApplicationThreadException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)

        Private Sub AppDomain_UnhandledException(sender As Object, e As UnhandledExceptionEventArgs)
            ShowDebugOutput(DirectCast(e.ExceptionObject, Exception))
        End Sub

        Private Sub MyApplication_UnhandledException(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            ShowDebugOutput(e.Exception)
        End Sub

        Private Sub ShowDebugOutput(ex As Exception)


        End Sub

    End Class
End Namespace
