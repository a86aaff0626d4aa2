''' <summary>
''' Sends the file-system compression control codes through DeviceIoControl for single files, for
''' folders and for a folder's contents. Every public operation first passes the first three
''' characters of the path, such as "C:\", to CompressionIsSupported, so paths must be full and
''' begin with a drive letter. Each change opens the object under the "\\.\" prefix with no sharing,
''' sends FSCTL_SET_COMPRESSION with a two-byte format value, then closes the handle. UnCompressFile
''' asks FileCompressionState first and leaves uncompressed objects alone. Results come back as the
''' last Win32 error code, or as -1 or -2 for the skipped cases.
''' </summary>
Public Class NTInternalCompression
    ' Get the error state : Marshal.GetLastWin32Error

    Public Enum COMPRESS_METHOD As Integer
        ''' <summary>
        ''' These values become the Short input buffer of the set call, e.g. 2 for LZNT1.
        ''' </summary>
        _DEFAULT = NativeMethods.COMPRESSION_FORMAT_DEFAULT
        ' Compress using CopMressionFormatDefault.
        _LZNT1 = NativeMethods.COMPRESSION_FORMAT_LZNT1
        ' Compress using CompressionFormatLzn1.
    End Enum

    ''' <summary>
    ''' Returns -2 without touching the file when the volume lacks compression support, otherwise
    ''' the last Win32 error after the control call; path needs at least three characters or
    ''' Substring throws.
    ''' </summary>
    Public Shared Function CompressFile(ByVal path As String, Optional ByVal method As COMPRESS_METHOD = COMPRESS_METHOD._LZNT1) As Integer
        If CompressionIsSupported(path.Substring(0, 3)) Then
            Dim handle As IntPtr
            Dim bytesReturned As Integer
            ' Kept so that the read-only flag, if present, is restored after the handle is closed.
            Dim attributes As IO.FileAttributes = IO.File.GetAttributes(path)

            ' With share mode none, the open fails while another process holds the file open. The
            ' prefix gives, for example, "\\.\C:\Data\a.txt". A read-only file refuses the write
            ' access that the control code needs, so the flag is lifted until the handle is closed.
            IO.File.SetAttributes(path, attributes And Not IO.FileAttributes.ReadOnly)
            ' The flags argument is FILE_SHARE_NONE, which is zero, so no special open flags are
            ' requested.
            handle = NativeMethods.CreateFile("\\.\" & path, _
                                              NativeMethods.GENERIC_ALL, _
                                              NativeMethods.FILE_SHARE_NONE, _
                                              IntPtr.Zero, _
                                              NativeMethods.OPEN_EXISTING, _
                                              NativeMethods.FILE_SHARE_NONE, _
                                              IntPtr.Zero)
            bytesReturned = 0
            ' The input buffer is the format value, sized as a Short (2 bytes); no output is
            ' needed, so the output pointer and size are empty.
            NativeMethods.SetIoCompression(handle, _
                                           NativeMethods.FSCTL_SET_COMPRESSION, _
                                           method, _
                                           System.Runtime.InteropServices.Marshal.SizeOf(GetType(Short)), _
                                           IntPtr.Zero, _
                                           Nothing, _
                                           bytesReturned, _
                                           IntPtr.Zero)
            NativeMethods.CloseHandle(handle)
            ' Restoring after CloseHandle puts back read-only for a file that had it.
            IO.File.SetAttributes(path, attributes)
        Else
            Return -2
        End If

        ' Reports the last error recorded by the native calls, so 0 normally means the change went
        ' through.
        Return System.Runtime.InteropServices.Marshal.GetLastWin32Error

    End Function

    ''' <summary>
    ''' Returns -2 for an unsupported volume, -1 when the object is not compressed, otherwise the
    ''' last Win32 error after clearing compression.
    ''' </summary>
    Public Shared Function UnCompressFile(ByVal path As String) As Integer
        If CompressionIsSupported(path.Substring(0, 3)) Then
            ' Checking first avoids opening, and touching the attributes of, objects that are
            ' already uncompressed.
            If FileCompressionState(path) Then
                Dim handle As IntPtr
                Dim bytesReturned As Integer
                Dim attributes As IO.FileAttributes = IO.File.GetAttributes(path)

                ' As in CompressFile, read-only is lifted until the handle is closed. Backup
                ' semantics let the path be a folder as well as a file.
                IO.File.SetAttributes(path, attributes And Not IO.FileAttributes.ReadOnly)
                handle = NativeMethods.CreateFile("\\.\" & path, _
                                                  NativeMethods.GENERIC_ALL, _
                                                  NativeMethods.FILE_SHARE_NONE, _
                                                  IntPtr.Zero, _
                                                  NativeMethods.OPEN_EXISTING, _
                                                  NativeMethods.FILE_FLAG_BACKUP_SEMANTICS, _
                                                  IntPtr.Zero)
                bytesReturned = 0
                ' COMPRESSION_FORMAT_NONE as the input value clears compression.
                NativeMethods.SetIoCompression(handle, _
                                               NativeMethods.FSCTL_SET_COMPRESSION, _
                                               NativeMethods.COMPRESSION_FORMAT_NONE, _
                                               System.Runtime.InteropServices.Marshal.SizeOf(GetType(Short)), _
                                               IntPtr.Zero, Nothing, _
                                               bytesReturned, _
                                               IntPtr.Zero)
                NativeMethods.CloseHandle(handle)
                IO.File.SetAttributes(path, attributes)
            Else
                Return -1
            End If
        Else
            Return -2
        End If
        Return System.Runtime.InteropServices.Marshal.GetLastWin32Error

    End Function

    ''' <summary>
    ''' True only when the volume supports compression, the object opens and the query yields a
    ''' nonzero format; every other path returns False.
    ''' </summary>
    Public Shared Function FileCompressionState(ByVal path As String) As Boolean

        If CompressionIsSupported(path.Substring(0, 3)) Then
            Dim handle As IntPtr
            Dim bytesReturned As Integer
            Dim retVal As Short

            ' The query needs read access only, so a read-only file opens too; backup semantics
            ' let the path be a folder.
            handle = NativeMethods.CreateFile("\\.\" & path, _
                                             NativeMethods.FILE_READ_DATA, _
                                             NativeMethods.FILE_SHARE_NONE, _
                                             IntPtr.Zero, _
                                             NativeMethods.OPEN_EXISTING, _
                                             NativeMethods.FILE_FLAG_BACKUP_SEMANTICS, _
                                             IntPtr.Zero)

            ' A failed query leaves 0, so a file that cannot be opened is not reported compressed.
            retVal = 0
            bytesReturned = 0
            ' The get call takes no input, so the input value and size are zero; the output is the
            ' current format as a Short, e.g. 2 for LZNT1 or 0 for none.
            NativeMethods.GetIoCompression(handle, _
                                           NativeMethods.FSCTL_GET_COMPRESSION, _
                                           NativeMethods.COMPRESSION_FORMAT_NONE, _
                                           NativeMethods.COMPRESSION_FORMAT_NONE, _
                                           retVal, _
                                           System.Runtime.InteropServices.Marshal.SizeOf(GetType(Short)), _
                                           bytesReturned, _
                                           IntPtr.Zero)
            NativeMethods.CloseHandle(handle)
            ' Any nonzero format counts as compressed.
            If retVal Then
                Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Expects a volume root such as "C:\"; both name buffers hold 128 characters and are passed
    ''' with that size.
    ''' </summary>
    Public Shared Function CompressionIsSupported(ByVal volume As String) As Boolean
        Dim unusedVolumeName As New Text.StringBuilder(128)
        Dim fileSystemName As New Text.StringBuilder(128)
        Dim fileSystemFlags As Integer = 0

        ' Serial number and component length are not wanted and are passed as Nothing; if the call
        ' fails, the flags stay 0 and the answer is False.
        UnsafeMethods.GetVolumeInformation(volume, unusedVolumeName, 128, Nothing, Nothing, fileSystemFlags, fileSystemName, 128)
        If (fileSystemFlags And UnsafeMethods.FS_FILE_COMPRESSION) Then Return True Else Return False

    End Function

    ''' <summary>
    ''' Marks the folder itself, then its subfolders, then its files with the chosen format;
    ''' recursive decides whether those lists cover the whole tree or only direct children. Returns
    ''' at once on a volume without compression support.
    ''' </summary>
    Public Shared Sub CompressDirectory(ByVal path As String, ByVal recursive As Boolean, Optional ByVal method As COMPRESS_METHOD = COMPRESS_METHOD._LZNT1)

        If Not CompressionIsSupported(path.Substring(0, 3)) Then Exit Sub

        Dim strFiles() As String
        Dim handle As IntPtr
        Dim bytesReturned As Integer
        Dim subfolder As String
        Dim i As Integer

        ' Backup semantics let CreateFile open a folder rather than a file.
        handle = NativeMethods.CreateFile("\\.\" & path, _
                                          NativeMethods.GENERIC_ALL, _
                                          NativeMethods.FILE_SHARE_NONE, _
                                          IntPtr.Zero, _
                                          NativeMethods.OPEN_EXISTING, _
                                          NativeMethods.FILE_FLAG_BACKUP_SEMANTICS, _
                                          IntPtr.Zero)
        bytesReturned = 0
        NativeMethods.SetIoCompression(handle, _
                                       NativeMethods.FSCTL_SET_COMPRESSION, _
                                       method, _
                                       System.Runtime.InteropServices.Marshal.SizeOf(GetType(Short)), _
                                       IntPtr.Zero, _
                                       Nothing, _
                                       bytesReturned, _
                                       IntPtr.Zero)
        NativeMethods.CloseHandle(handle)

        ' Convert.ToInt32 turns False into 0 and True into 1, the values of
        ' SearchOption.TopDirectoryOnly and SearchOption.AllDirectories.
        For Each subfolder In System.IO.Directory.GetDirectories(path, "*", Convert.ToInt32(recursive))
            handle = NativeMethods.CreateFile("\\.\" & subfolder, _
                                             NativeMethods.GENERIC_ALL, _
                                             NativeMethods.FILE_SHARE_NONE, _
                                             IntPtr.Zero, _
                                             NativeMethods.OPEN_EXISTING, _
                                             NativeMethods.FILE_FLAG_BACKUP_SEMANTICS, _
                                             IntPtr.Zero)
            NativeMethods.SetIoCompression(handle, _
                                           NativeMethods.FSCTL_SET_COMPRESSION, _
                                           method, _
                                           System.Runtime.InteropServices.Marshal.SizeOf(GetType(Short)), _
                                           IntPtr.Zero, _
                                           Nothing, _
                                           bytesReturned, _
                                           IntPtr.Zero)
            NativeMethods.CloseHandle(handle)
        Next

        ' Files are listed to the same depth as the subfolders above.
        strFiles = System.IO.Directory.GetFiles(path, "*", Convert.ToInt32(recursive))

        If strFiles.Length > 0 Then
            For i = 0 To strFiles.Length - 1
                Dim attributes As IO.FileAttributes = IO.File.GetAttributes(strFiles(i))

                ' As in CompressFile, read-only is lifted until the handle is closed.
                IO.File.SetAttributes(strFiles(i), attributes And Not IO.FileAttributes.ReadOnly)
                ' Files are opened without backup semantics, the flags argument again being zero.
                handle = NativeMethods.CreateFile("\\.\" & strFiles(i), _
                                                  NativeMethods.GENERIC_ALL, _
                                                  NativeMethods.FILE_SHARE_NONE, _
                                                  IntPtr.Zero, _
                                                  NativeMethods.OPEN_EXISTING, _
                                                  NativeMethods.FILE_SHARE_NONE, _
                                                  IntPtr.Zero)

                NativeMethods.SetIoCompression(handle, _
                                               NativeMethods.FSCTL_SET_COMPRESSION, _
                                               method, _
                                               System.Runtime.InteropServices.Marshal.SizeOf(GetType(Short)), _
                                               IntPtr.Zero, Nothing, _
                                               bytesReturned, _
                                               IntPtr.Zero)
                NativeMethods.CloseHandle(handle)
                ' Restoring after CloseHandle puts back read-only on files that had it.
                IO.File.SetAttributes(strFiles(i), attributes)
            Next
        End If
    End Sub
End Class
