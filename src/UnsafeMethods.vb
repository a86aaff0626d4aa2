' Declares GetVolumeInformation, through which CompressionIsSupported reads a volume's file-system
' flags.
Imports System.Runtime.InteropServices

Public Class UnsafeMethods

    ''' <summary>
    ''' Bit in FileSystemFlags that is set when the volume supports per-file compression.
    ''' </summary>
    Friend Const FS_FILE_COMPRESSION = &H10

    ''' <summary>
    ''' SetLastError keeps the failure code readable through Marshal.GetLastWin32Error; the
    ''' StringBuilder arguments receive the names.
    ''' </summary>
    <DllImport("Kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Public Shared Function GetVolumeInformation(ByVal RootPathName As String, _
                                                ByVal VolumeNameBuffer As System.Text.StringBuilder, _
                                                ByVal VolumeNameSize As Integer, _
                                                ByRef VolumeSerialNumber As Integer, _
                                                ByRef MaximumComponentLength As Integer, _
                                                ByRef FileSystemFlags As Integer, _
                                                ByVal FileSystemNameBuffer As System.Text.StringBuilder, _
                                                ByVal nFileSystemNameSize As Integer _
                                               ) As Boolean
    End Function

End Class
