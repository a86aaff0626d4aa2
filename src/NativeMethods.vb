''' <summary>
''' Constants and kernel32 declarations for opening handles and issuing the compression control
''' codes.
''' </summary>
Public Class NativeMethods

    Friend Const GENERIC_ALL = &H10000000
    Friend Const FILE_SHARE_NONE = 0 'Prevents other threads from accessing the file while the lock is in place.

    Friend Const FILE_SHARE_READ = 1 'Allows other threads to read the file while your thread has it locked.

    Friend Const FILE_SHARE_WRITE = 2

    Friend Const OPEN_EXISTING = 3
    ' Opens the file. The function fails if the file does not exist. See the Remarks section.

    Friend Const FILE_READ_DATA = 1
    Friend Const FILE_WRITE_DATA = 2

    ''' <summary>
    ''' Needed for CreateFile to open a directory rather than a file.
    ''' </summary>
    Friend Const FILE_FLAG_BACKUP_SEMANTICS = &H2000000

    ' Methods used to determine how memory is to be accessed
    Friend Const METHOD_NEITHER = 3
    Friend Const FILE_ANY_ACCESS = 0
    Friend Const METHOD_BUFFERED = 0

    ' Device types used in control codes.
    Friend Const FILE_DEVICE_FILE_SYSTEM = &H9

    ' Specifies that no compression is to be used when you are writing data to
    ' the file or directory to which the handle refers.

    Friend Const COMPRESSION_FORMAT_NONE = &H0

    ' Specifies that the default compression algorithm (currently LZNT1) is to be
    ' used when you are writing data to the file or directory to which the handle
    ' refers.

    Friend Const COMPRESSION_FORMAT_DEFAULT = &H1

    ' Specifies that the LZNT1 compression algorithm is to be used when you are
    ' writing data to the file or directory to which the handle refers.

    Friend Const COMPRESSION_FORMAT_LZNT1 = &H2

    ''' <summary>
    ''' CreateFileA is the ANSI entry point, so the path is marshalled as ANSI.
    ''' </summary>
    Friend Declare Function CreateFile Lib "kernel32" Alias "CreateFileA" _
                                        (ByVal lpFileName As String, _
                                        ByVal dwDesiredAccess As Integer, _
                                        ByVal dwShareMode As UInteger, _
                                        ByVal lpSecurityAttributes As IntPtr, _
                                        ByVal dwCreationDisposition As UInteger, _
                                        ByVal dwFlagsAndAttributes As UInteger, _
                                        ByVal hTemplateFile As IntPtr) As IntPtr

    Friend Declare Function CloseHandle Lib "kernel32" _
                               (ByVal hObject As IntPtr) _
                               As Boolean

    ''' <summary>
    ''' Both functions alias DeviceIoControl with different buffer types. The set form sends a Short
    ''' and reads nothing back; the get form reads the format back as a Short.
    ''' </summary>
    Friend Declare Auto Function SetIoCompression Lib "kernel32" _
     Alias "DeviceIoControl" (ByVal hDevice As IntPtr, _
     ByVal dwIoControlCode As UInteger, ByRef lpInBuffer As Short, _
     ByVal nInBufferSize As UInteger, _
     ByVal lpOutBuffer As IntPtr, _
     ByVal nOutBufferSize As UInteger, _
     ByRef lpBytesReturned As UInteger, _
     ByVal lpOverlapped As IntPtr) _
     As Integer

    Friend Declare Auto Function GetIoCompression Lib "kernel32" _
     Alias "DeviceIoControl" (ByVal hDevice As IntPtr, _
     ByVal dwIoControlCode As UInteger, ByRef lpInBuffer As Short, _
     ByVal nInBufferSize As UInteger, _
     ByRef lpOutBuffer As Short, _
     ByVal nOutBufferSize As UInteger, _
     ByRef lpBytesReturned As UInteger, _
     ByVal lpOverlapped As IntPtr) _
     As Integer

    ''' <summary>
    ''' CTL_CODE(9, 15, 0, 0) = &amp;H90000 Or &amp;H3C = &amp;H9003C.
    ''' </summary>
    Friend Shared FSCTL_GET_COMPRESSION As UInteger = _
        CTL_CODE(FILE_DEVICE_FILE_SYSTEM, 15, METHOD_BUFFERED, FILE_ANY_ACCESS)
    ' FSCTL_SET_COMPRESSION, COMPRESSION TYPE CONTROL  

    Friend Shared FSCTL_SET_COMPRESSION As UInteger = _
        CTL_CODE(FILE_DEVICE_FILE_SYSTEM, 16, METHOD_BUFFERED, FILE_READ_DATA Or FILE_WRITE_DATA)

    ''' <summary>
    ''' Layout: device type from bit 16, access in bits 14-15, function in bits 2-13, method in bits
    ''' 0-1. For FSCTL_SET_COMPRESSION, access 3 gives &amp;H90000 Or &amp;HC000 Or &amp;H40 =
    ''' &amp;H9C040.
    ''' </summary>
    Private Shared Function CTL_CODE(ByVal DeviceType As UInteger, ByVal fct As UInteger, ByVal method As UInteger, ByVal access As UInteger) As UInteger
        Return ((DeviceType << 16) Or (access << 14) Or (fct << 2) Or method)
    End Function

End Class
