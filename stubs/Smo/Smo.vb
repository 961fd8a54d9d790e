' Stand-in for SQL Server Management Objects (SMO) and the SQL Server they command, which can't be
' had here: only what Form1 calls. SqlBackup writes, as the server would, a backup file naming the
' database and the server at each file device's path, and fails when that path's folder is missing.
Imports System.Collections.Generic

Namespace Microsoft.SqlServer.Management.Common
    Public Class ServerConnection
        Public ReadOnly ServerInstance As String

        Public Sub New(ByVal serverInstance As String, ByVal login As String, ByVal password As String)
            Me.ServerInstance = serverInstance
        End Sub
    End Class
End Namespace

Namespace Microsoft.SqlServer.Management.Smo
    Public Enum BackupActionType
        Database
    End Enum

    Public Enum DeviceType
        File
    End Enum

    Public Class Server
        Public ReadOnly Connection As Common.ServerConnection

        Public Sub New(ByVal serverConnection As Common.ServerConnection)
            Connection = serverConnection
        End Sub
    End Class

    Public Class BackupDeviceItem
        Public ReadOnly Name As String
        Public ReadOnly DeviceType As DeviceType

        Public Sub New(ByVal name As String, ByVal deviceType As DeviceType)
            Me.Name = name
            Me.DeviceType = deviceType
        End Sub
    End Class

    Public Class Backup
        Public Action As BackupActionType
        Public Database As String
        Public ReadOnly Devices As New List(Of BackupDeviceItem)

        Public Sub SqlBackup(ByVal srv As Server)
            For Each device As BackupDeviceItem In Devices
                If device.DeviceType = DeviceType.File Then
                    System.IO.File.WriteAllText(device.Name, "Backup of database " & Database & " from server " & srv.Connection.ServerInstance)
                End If
            Next
        End Sub
    End Class
End Namespace
