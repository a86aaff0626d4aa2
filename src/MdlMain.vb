' Parses attribute switches such as +r or -h, the /s and /d options and at most one path or file
' mask from the command line, then walks the chosen folder and applies the requested changes. Main
' folds every +x switch into a mask of bits to set and every -x switch into a mask of bits to
' clear. It then hands both masks, the folder and the file mask to Analyse. Analyse prints each
' file's current attribute letters through ShowAttr before changing it, and also passes
' compression changes to NTInternalCompression. The console title is replaced for the run and
' restored at the end or when help is shown.
Imports System.IO

Module MdlMain

    ''' <summary>
    ''' Holds the console title found at start-up so that Main and ShowHelp can put it back.
    ''' </summary>
    Dim mConsoleHeader As String

    Sub Main(ByVal pArgs() As String)
        ' Bits to add and bits to remove; both start at zero and Analyse applies them as (current
        ' Or lOr) And Not lAnd, so "+r -r" in one run leaves read-only cleared.
        Dim lOr As FileAttributes = Nothing
        Dim lAnd As FileAttributes = Nothing
        Dim lDirectory As Boolean = False
        Dim lSubDir As Boolean = False
        ' With no path argument these defaults select every file in the current folder.
        Dim lFile As String = "*"
        Dim lPath As String = "."

        mConsoleHeader = Console.Title
        Console.Title = "Attrib " & String.Join(" ", pArgs)


        ' Arguments are lower-cased before matching, so "+R" and "/S" work like "+r" and "/s".
        For Each lElem As String In pArgs
            Dim lArgument As String = lElem.ToLower
            Select Case lArgument
                Case "+r"
                    lOr = lOr Or FileAttributes.ReadOnly
                Case "-r"
                    lAnd = lAnd Or FileAttributes.ReadOnly
                Case "+a"
                    lOr = lOr Or FileAttributes.Archive
                Case "-a"
                    lAnd = lAnd Or FileAttributes.Archive
                Case "+s"
                    lOr = lOr Or FileAttributes.System
                Case "-s"
                    lAnd = lAnd Or FileAttributes.System
                Case "+h"
                    lOr = lOr Or FileAttributes.Hidden
                Case "-h"
                    lAnd = lAnd Or FileAttributes.Hidden
                Case "+c"
                    lOr = lOr Or FileAttributes.Compressed
                Case "-c"
                    lAnd = lAnd Or FileAttributes.Compressed
                Case "+e"
                    lOr = lOr Or FileAttributes.Encrypted
                Case "-e"
                    lAnd = lAnd Or FileAttributes.Encrypted
                ' The i switches are inverted because the flag is NotContentIndexed: allowing
                ' indexing clears it, forbidding indexing sets it.
                Case "+i"
                    lAnd = lAnd Or FileAttributes.NotContentIndexed
                Case "-i"
                    lOr = lOr Or FileAttributes.NotContentIndexed
                Case "/s"
                    lSubDir = True
                Case "/d"
                    lDirectory = True
                Case "/?", "-?"
                    ShowHelp()
                    Exit Sub
                Case Else
                    ' Only one path argument is accepted; once lPath has moved away from its "."
                    ' default, a second one shows help and ends the run.
                    If lPath.Length > 0 And lPath <> "." Then
                        ShowHelp()
                        Exit Sub
                    End If

                    ' For example "C:\Data\*.txt" splits into C:, Data and *.txt; the last piece
                    ' becomes the mask and the rest, rejoined, becomes the folder.
                    If lElem.Contains("\") Then
                        Dim lPathElem() As String = lElem.Split(New Char() {"\"})
                        Dim lPathMerge As List(Of String)
                        lFile = lPathElem(lPathElem.Length - 1)
                        lPathMerge = New List(Of String)
                        lPathMerge.AddRange(lPathElem)
                        lPathMerge.RemoveAt(lPathMerge.Count - 1)
                        lElem = String.Join(Path.DirectorySeparatorChar, lPathMerge.ToArray)

                        For Each lChar As Char In Path.GetInvalidPathChars()
                            If lElem.Contains(lChar) Then
                                ShowHelp()
                                Exit Sub
                            End If
                        Next

                        ' The trailing separator makes a bare drive such as "C:" resolve to the
                        ' drive root "C:\" rather than to that drive's current folder.
                        lPath = Path.GetFullPath(lElem & "\")

                        ' An empty mask later means GetFiles without a pattern; if the last piece
                        ' names an existing folder, as in "C:\Data\Logs", that folder is used and
                        ' all its files are listed.
                        If lFile = "*.*" Then lFile = ""
                        If Directory.Exists(Path.Combine(lPath, lFile)) Then
                            lPath = Path.Combine(lPath, lFile)
                            lFile = ""
                        End If
                    Else
                        ' A bare argument is a mask inside the current folder; "*.*" keeps the "*"
                        ' default.
                        lPath = Path.GetFullPath(".")
                        If lElem <> "*.*" Then lFile = lElem
                    End If
            End Select
        Next

        Analyse(lOr, lAnd, lDirectory, lSubDir, lFile, lPath)
        Console.Title = mConsoleHeader

    End Sub
    Private Sub ShowHelp()
        Console.Write(My.Resources.Help)
        Console.Title = mConsoleHeader
    End Sub
    Private Sub Analyse(ByVal lOr As FileAttributes, ByVal lAnd As FileAttributes, ByVal lDirectory As Boolean, ByVal lSubDir As Boolean, ByVal lFile As String, ByVal lPath As String)
        ' Folders waiting to be processed; the stack gives a depth-first walk in which the
        ' subfolder pushed last is visited first.
        Dim lLstPaths As New Stack(Of String)
        Dim lLstFiles() As String
        Dim lDirInfo As DirectoryInfo


        lLstPaths.Push(lPath)

        Do While (lLstPaths.Count > 0)

            lPath = lLstPaths.Pop()

            ' With /d every visited folder, the starting one included, gets the same masks;
            ' compression is applied non-recursively, so it reaches the folder and its direct
            ' subfolders and files.
            If lDirectory = True Then
                lDirInfo = New DirectoryInfo(lPath)
                Try
                    lDirInfo.Attributes = (lDirInfo.Attributes Or lOr) And Not lAnd
                    If lOr And FileAttributes.Compressed Then
                        Attrib.NTInternalCompression.CompressDirectory(lDirInfo.FullName, False, Attrib.NTInternalCompression.COMPRESS_METHOD._LZNT1)
                    Else
                        If lAnd And FileAttributes.Compressed Then Attrib.NTInternalCompression.UnCompressFile(lDirInfo.FullName)
                    End If

                Catch ex As Exception
                    Console.WriteLine("Exception lors de la modification des attributs de ""{0}"" : {1}", lDirInfo.FullName, ex.Message)
                End Try
            End If

            ' If listing the subfolders or the files fails, the folder is reported and skipped.
            Try
                If lSubDir = True Then
                    For Each lDir As String In Directory.GetDirectories(lPath)
                        lLstPaths.Push(lDir)
                    Next
                End If

                ' An empty mask lists every file; otherwise the mask filters, e.g. "*.txt".
                If lFile.Length = 0 Then
                    lLstFiles = Directory.GetFiles(lPath)
                Else
                    lLstFiles = Directory.GetFiles(lPath, lFile)
                End If
            Catch ex As Exception
                Console.WriteLine("Exception lors de l'accès à ""{0}"" : {1}", lPath, ex.Message)
                Continue Do
            End Try


            For Each lFil As String In lLstFiles
                ' Letters are printed before any change, so the listing shows the attributes each
                ' file had on entry.
                ShowAttr(lFil)
                Try
                    ' With no + or - switch the run only lists attributes. Example: ReadOnly Or
                    ' Archive, with lOr = Hidden and lAnd = Archive, becomes ReadOnly Or Hidden.
                    If lOr <> 0 Or lAnd <> 0 Then
                        File.SetAttributes(lFil, (File.GetAttributes(lFil) Or lOr) And Not lAnd)

                        ' If both +c and -c are given, the set branch wins because it is tested
                        ' first.
                        If lOr And FileAttributes.Compressed Then
                            NTInternalCompression.CompressFile(lFil, NTInternalCompression.COMPRESS_METHOD._LZNT1)
                        ElseIf lAnd And FileAttributes.Compressed Then
                            NTInternalCompression.UnCompressFile(lFil)
                        End If
                    End If
                Catch ex As Exception
                    Console.WriteLine("Exception lors de la modification des attributs de ""{0}"" : {1}", lFil, ex.Message)

                End Try
            Next
        Loop

    End Sub
    Private Sub ShowAttr(ByVal pFileName As String)
        Dim lAttr As FileAttributes
        Dim lLetters As String = ""

        lAttr = File.GetAttributes(pFileName)

        If (lAttr And FileAttributes.Archive) > 0 Then lLetters &= "A" Else lLetters &= " "
        If (lAttr And FileAttributes.ReadOnly) > 0 Then lLetters &= "R" Else lLetters &= " "
        If (lAttr And FileAttributes.Hidden) > 0 Then lLetters &= "H" Else lLetters &= " "
        If (lAttr And FileAttributes.System) > 0 Then lLetters &= "S" Else lLetters &= " "
        If (lAttr And FileAttributes.Encrypted) > 0 Then lLetters &= "E" Else lLetters &= " "
        If (lAttr And FileAttributes.NotContentIndexed) > 0 Then lLetters &= " " Else lLetters &= "I"
        If (lAttr And FileAttributes.Compressed) > 0 Then lLetters &= "C" Else lLetters &= " "
        Console.WriteLine("{0} {1}", lLetters, pFileName)
    End Sub

End Module
