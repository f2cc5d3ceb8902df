' Stand-in, compiled into QualaVik, for the Visual Basic runtime's My.Computer.FileSystem: under
' Mono, its DeleteFile(file, UIOption, RecycleOption) calls DeleteDirectory and throws
' DirectoryNotFoundException. Only the members that the program calls.
Namespace My
    Partial Friend Class MyComputer
        Public Shadows ReadOnly Property FileSystem As FileSystemStandIn
            Get
                Return New FileSystemStandIn
            End Get
        End Property
    End Class

    Friend Class FileSystemStandIn
        Public ReadOnly Property SpecialDirectories As Microsoft.VisualBasic.MyServices.SpecialDirectoriesProxy
            Get
                Return New Microsoft.VisualBasic.Devices.ServerComputer().FileSystem.SpecialDirectories
            End Get
        End Property

        Public Sub DeleteFile(file As String, showUI As FileIO.UIOption, recycle As FileIO.RecycleOption)
            IO.File.Delete(file)
        End Sub
    End Class
End Namespace
