' Stand-in for WMI's ManagementObject (System.Management): WMI is a Windows service over the disk device,
' and Mono's System.Management throws NotImplementedException at Get(). Only the members that Form1 calls.
' Get() gives the disk that the path names a VolumeSerialNumber of eight hex digits, made from this
' machine's name and the path's DeviceID, so it stays the same for the same drive on the same machine.
Namespace Global.System.Management
    Public Class ManagementObject
        Private ReadOnly path As String
        Private ReadOnly properties As New Dictionary(Of String, Object)

        Public Sub New(ByVal path As String)
            Me.path = path
        End Sub

        Public Sub [Get]()
            Dim deviceId = path.Substring(path.IndexOf("=") + 1).Trim(""""c)
            Dim hash = Security.Cryptography.MD5.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(Environment.MachineName & "|" & deviceId))
            properties("VolumeSerialNumber") = BitConverter.ToUInt32(hash, 0).ToString("X8")
        End Sub

        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property
    End Class
End Namespace
