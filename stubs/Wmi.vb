' Stand-in for WMI, which is not to be had here: GetObject("winmgmts:") under Mono fails, as the
' run-time hands the moniker to Marshal.BindToMoniker. This module, in the global namespace, is
' bound ahead of Microsoft.VisualBasic's GetObject; for a "winmgmts:" moniker it returns a small
' WMI service that answers the two queries src/modInit15.vb sends, from this machine; any other
' call is handed on to Interaction.GetObject.
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Text.RegularExpressions

Public Module WmiMoniker
    Public Function GetObject(Optional ByVal PathName As String = Nothing, Optional ByVal [Class] As String = Nothing) As Object
        If PathName IsNot Nothing AndAlso PathName.StartsWith("winmgmts:", StringComparison.OrdinalIgnoreCase) Then Return New WmiService()
        Return Interaction.GetObject(PathName, [Class])
    End Function
End Module

Public Class WmiService
    Public Function ExecQuery(ByVal Query As String) As IEnumerable(Of Object)
        If Regex.IsMatch(Query, "^\s*select \* from Win32_OperatingSystem\s*$", RegexOptions.IgnoreCase) Then Return New Object() {New Win32_OperatingSystem()}
        Dim ping As Match = Regex.Match(Query, "^\s*select \* from Win32_PingStatus where address = '((?:[^'\\]|\\.)*)'\s*$", RegexOptions.IgnoreCase)
        If ping.Success Then Return New Object() {New Win32_PingStatus(Regex.Replace(ping.Groups(1).Value, "\\(.)", "$1"))}
        Throw New NotSupportedException("Invalid query: " & Query)
    End Function
End Class

''' <summary>This machine's operating system, each value read from it.</summary>
Public Class Win32_OperatingSystem
    Public ReadOnly Caption As String = OsRelease("PRETTY_NAME")
    Public ReadOnly Version As String = Environment.OSVersion.Version.ToString()
    Public ReadOnly BuildNumber As String = Environment.OSVersion.Version.Build.ToString()
    Public ReadOnly BuildType As String = ReadText("/proc/sys/kernel/version")
    Public ReadOnly CSDVersion As String = Environment.OSVersion.ServicePack
    Public ReadOnly OSType As Integer = 36 ' WMI's code for Linux
    Public ReadOnly RegisteredUser As String = Environment.UserName
    Public ReadOnly OperatingSystemSKU As Integer = 0 ' Linux has no SKU
    Public ReadOnly SerialNumber As String = ReadText("/etc/machine-id")
    Public ReadOnly OSArchitecture As String = If(Environment.Is64BitOperatingSystem, "64-bit", "32-bit")

    Private Shared Function ReadText(ByVal Path As String) As String
        Return If(File.Exists(Path), File.ReadAllText(Path).Trim(), "")
    End Function

    Private Shared Function OsRelease(ByVal Key As String) As String
        Dim found As Match = Regex.Match(ReadText("/etc/os-release"), "^" & Key & "=""?([^""\n]*)", RegexOptions.Multiline)
        Return If(found.Success, found.Groups(1).Value, Environment.OSVersion.VersionString)
    End Function
End Class

''' <summary>A real ping of Address: 0 on a reply, the IPStatus number otherwise, Null when the name does not resolve.</summary>
Public Class Win32_PingStatus
    Public ReadOnly StatusCode As Object

    Public Sub New(ByVal Address As String)
        Dim target As IPAddress
        Try
            target = Dns.GetHostAddresses(Address)(0)
        Catch ex As Exception
            StatusCode = DBNull.Value
            Return
        End Try
        Using pinger As New Ping()
            StatusCode = CInt(pinger.Send(target, 4000).Status)
        End Using
    End Sub
End Class
