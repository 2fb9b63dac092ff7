' Stand-in for Windows' WMI (System.Management) on a machine without it. It answers the one query that
' KeyController makes, Win32_LogicalDisk's VolumeSerialNumber: the volume is the one mounted at the file
' system root (/), and its serial number is that mount's device number (major:minor in
' /proc/self/mountinfo), as eight hexadecimal digits.

Public Class ManagementObject
    Private ReadOnly ObjectPath As String

    Public Sub New(ByVal path As String)
        ObjectPath = path
    End Sub

    Public ReadOnly Property Properties(ByVal propertyName As String) As PropertyData
        Get
            If Not ObjectPath.StartsWith("Win32_LogicalDisk.") OrElse propertyName <> "VolumeSerialNumber" Then
                Throw New NotSupportedException(ObjectPath & " " & propertyName)
            End If
            Return New PropertyData(RootVolumeSerialNumber())
        End Get
    End Property

    Private Shared Function RootVolumeSerialNumber() As String
        Dim serial As String = Nothing
        For Each mountLine As String In File.ReadAllLines("/proc/self/mountinfo")
            Dim fields() As String = mountLine.Split(" "c)
            If fields(4) = "/" Then
                'the last mount at / is the one in sight; Linux packs major:minor as minor's low byte, major, minor's rest
                Dim device() As String = fields(2).Split(":"c)
                Dim major As UInteger = device(0), minor As UInteger = device(1)
                serial = ((minor And &HFFUI) Or (major << 8) Or ((minor And Not &HFFUI) << 12)).ToString("X8")
            End If
        Next
        If serial Is Nothing Then Throw New IOException("no mount at / in /proc/self/mountinfo")
        Return serial
    End Function
End Class

Public Class PropertyData
    Public ReadOnly Property Value As Object

    Friend Sub New(ByVal value As Object)
        Me.Value = value
    End Sub
End Class
