' Shared read-only properties report the running program's folder, assembly name, version and
' title, and from these derive the executable's last write time and whether another process has
' the same name.
Option Compare Text

Class App

    Public Shared ReadOnly Property Path As String
        Get
            Return Application.StartupPath
        End Get
    End Property
    Public Shared ReadOnly Property EXEName As String
        Get
            Return My.Application.Info.AssemblyName
        End Get
    End Property
    Public Shared ReadOnly Property Version As String
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property
    Public Shared ReadOnly Property Title As String
        Get
            Return My.Application.Info.Title()
        End Get
    End Property

    Public Shared ReadOnly Property UpdateDate() As String
        Get
            Dim File As System.IO.FileInfo
            ' Builds the path as the startup folder plus the assembly name plus ".exe".
            Dim FULL_Path As String = Path & "\" & EXEName & ".exe"
            File = New System.IO.FileInfo(FULL_Path)

            Return Format(File.LastWriteTime, "yyyy-MM-dd HH:mm:ss")
        End Get
    End Property

    Public Shared ReadOnly Property PrevInstance() As Boolean
        Get
            Dim sProcessName As String = EXEName

            ' The current process is counted too, so more than one match means another instance
            ' with that name is running.
            If Process.GetProcessesByName(sProcessName).Length > 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
End Class
