' Stand-in for Windows' WMI, which Mono does not implement. It answers only what NimbusInstaller
' asks of win32_logicaldisk: "Size" and "FreeSpace" in bytes, read from the real file system that
' holds the current folder, where the program's C:\ paths land under Mono.
Namespace System.Management
    Public Class ManagementObject
        Private ReadOnly path As String
        Private disk As DriveInfo

        Public Sub New(ByVal path As String)
            Me.path = path
        End Sub

        ' Binds to the mount point that is the longest prefix of the current folder.
        Public Sub [Get]()
            Dim here = Directory.GetCurrentDirectory()
            disk = Nothing
            For Each candidate In DriveInfo.GetDrives()
                Dim root = candidate.RootDirectory.FullName
                If here.StartsWith(root) AndAlso (disk Is Nothing OrElse root.Length > disk.RootDirectory.FullName.Length) Then
                    disk = candidate
                End If
            Next
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                If disk Is Nothing Then [Get]()
                Select Case propertyName
                    Case "Size"
                        Return CULng(disk.TotalSize)
                    Case "FreeSpace"
                        Return CULng(disk.AvailableFreeSpace)
                    Case Else
                        Throw New ArgumentException("Not found: " & propertyName & " of " & path)
                End Select
            End Get
        End Property
    End Class
End Namespace
