Imports System.IO
Imports Xunit

''' <summary>
''' Runs the program through its entry point (MdlMain.Main) in a temp folder made current, and
''' reads what it writes to the console. One class, so that its tests never run side by side.
''' </summary>
Public Class AttribTests
    Implements IDisposable

    ''' <summary>
    ''' Unique temp folder for this test instance, seeded with a.txt, b.log and sub\c.txt; xUnit
    ''' builds a new instance per test, so each test starts from these three fresh files.
    ''' </summary>
    Private ReadOnly mRoot As String
    ''' <summary>
    ''' Saved so that Dispose can put the process-wide current directory back, since the constructor
    ''' changes it for the whole process.
    ''' </summary>
    Private ReadOnly mOldDir As String
    Private ReadOnly mOldOut As TextWriter

    ''' <summary>
    ''' The current directory is switched last, so that relative arguments such as "*.txt" or
    ''' ".\sub" resolve inside mRoot.
    ''' </summary>
    Public Sub New()
        mRoot = Path.Combine(Path.GetTempPath(), "attrib-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(mRoot, "sub"))
        File.WriteAllText(Path.Combine(mRoot, "a.txt"), "a")
        File.WriteAllText(Path.Combine(mRoot, "b.log"), "b")
        File.WriteAllText(Path.Combine(mRoot, "sub", "c.txt"), "c")
        mOldDir = Directory.GetCurrentDirectory()
        mOldOut = Console.Out
        Directory.SetCurrentDirectory(mRoot)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Console and current directory are restored before the folder is deleted, so later tests
        ' see the original process state.
        Console.SetOut(mOldOut)
        Directory.SetCurrentDirectory(mOldDir)
        ' Every entry is reset to Normal first, which clears the ReadOnly flags that the tests set
        ' before the recursive delete.
        For Each lEntry As String In Directory.GetFileSystemEntries(mRoot, "*", SearchOption.AllDirectories)
            File.SetAttributes(lEntry, FileAttributes.Normal)
        Next
        Directory.Delete(mRoot, True)
    End Sub

    Private Function Run(ParamArray pArgs() As String) As String
        Dim lOut As New StringWriter()
        Console.SetOut(lOut)
        ' The argument array is wrapped in an Object() so that Invoke passes it as Main's single
        ' String() parameter, not as separate arguments.
        GetType(NTInternalCompression).Assembly.EntryPoint.Invoke(Nothing, New Object() {pArgs})
        ' Only reached if Main returns normally; if it throws, Dispose still restores the original
        ' writer.
        Console.SetOut(mOldOut)
        Return lOut.ToString()
    End Function

    Private Function Full(ByVal pName As String) As String
        Return Path.Combine(mRoot, pName)
    End Function

    Private Function IsReadOnly(ByVal pName As String) As Boolean
        ' Masks the ReadOnly bit out of the attribute flags; any non-zero result means it is set.
        Return (File.GetAttributes(Full(pName)) And FileAttributes.ReadOnly) <> 0
    End Function

    <Fact>
    Public Sub ListPrintsMatchingFilesWithLettersAndChangesNothing()
        ' Without /S, a pattern matches only the current folder, so sub\c.txt is neither listed
        ' nor changed.
        Dim lOut As String = Run("*.txt")
        Assert.Contains("     I  " & Full("a.txt"), lOut)
        Assert.DoesNotContain("b.log", lOut)
        Assert.DoesNotContain("c.txt", lOut)

        lOut = Run("sub\*.txt")
        Assert.Contains("c.txt", lOut)
        Assert.DoesNotContain("a.txt", lOut)

        ' A folder path with no wildcard lists the files inside that folder.
        lOut = Run(".\sub")
        Assert.Contains(Full(Path.Combine("sub", "c.txt")), lOut)
        Assert.False(IsReadOnly("a.txt"))
    End Sub

    <Fact>
    Public Sub SetAndClearShowThePreviousStateAndChangeTheFile()
        ' The printed line shows the attributes before the change: the first run prints no R, and
        ' the -R run then prints the R set by +R.
        Assert.Contains("     I  " & Full("a.txt"), Run("+R", "a.txt"))
        Assert.True(IsReadOnly("a.txt"))
        Assert.False(IsReadOnly("b.log"))

        Assert.Contains(" R   I  " & Full("a.txt"), Run("-R", "a.txt"))
        Assert.False(IsReadOnly("a.txt"))
    End Sub

    <Fact>
    Public Sub SubfoldersAreWalkedOnlyWithS()
        Assert.DoesNotContain("c.txt", Run("+R", "*.txt"))
        Assert.False(IsReadOnly(Path.Combine("sub", "c.txt")))

        Assert.Contains("c.txt", Run("+R", "/S", "*.txt"))
        Assert.True(IsReadOnly(Path.Combine("sub", "c.txt")))
    End Sub

    <Fact>
    Public Sub DChangesTheFolderToo()
        ' Without /D, only the folder's contents are changed and the folder keeps its own
        ' attributes.
        Run("+R", ".\sub")
        Assert.False(IsReadOnly("sub"))

        Run("+R", "/D", ".\sub")
        Assert.True(IsReadOnly("sub"))
        Assert.True(IsReadOnly(Path.Combine("sub", "c.txt")))
    End Sub

    <Fact>
    Public Sub MissingFolderIsReportedAndTheRunEnds()
        Assert.Contains("Exception lors de l'accès à """, Run("nope\*.txt"))

        Dim lOut As String = Run("/S", "nope\*.txt")
        Assert.Contains("Exception lors de l'accès à """, lOut)
        Assert.DoesNotContain("Exception lors de la modification", lOut)

        ' The modification error appears only once /D and a change are given together, because the
        ' missing folder itself then becomes a target.
        lOut = Run("/S", "/D", "+R", "nope\*.txt")
        Assert.Contains("Exception lors de l'accès à """, lOut)
        Assert.Contains("Exception lors de la modification des attributs de """, lOut)
    End Sub

    <Fact>
    Public Sub HelpIsPrintedForQuestionMarkASecondPathAndABadFolder()
        Dim lHelp As String = Run("/?")
        Assert.Contains("/S", lHelp)
        Assert.Contains("/D", lHelp)
        ' The help text is the same whether the switch is written /? or -?.
        Assert.Equal(lHelp, Run("-?"))

        ' When a second path is given, the run prints help and changes no file.
        Assert.Equal(lHelp, Run("+R", "a.txt", "b.log"))
        Assert.False(IsReadOnly("a.txt"))

        ' A path holding a null character also gives help, with nothing changed.
        Assert.Equal(lHelp, Run("+R", "s" & ChrW(0) & "ub\*.txt"))
        Assert.False(IsReadOnly(Path.Combine("sub", "c.txt")))
    End Sub

    <Fact>
    Public Sub CompressionIsSetAndCleared()
        Assert.DoesNotContain("Exception", Run("+C", "*.txt"))
        Assert.True(NTInternalCompression.FileCompressionState(Full("a.txt")))
        Assert.False(NTInternalCompression.FileCompressionState(Full("b.log")))

        Assert.DoesNotContain("Exception", Run("-C", "a.txt"))
        Assert.False(NTInternalCompression.FileCompressionState(Full("a.txt")))
        ' The test expects UnCompressFile to return -1 on a file that is already uncompressed, and
        ' CompressFile to return 0.
        Assert.Equal(-1, NTInternalCompression.UnCompressFile(Full("a.txt")))
        Assert.Equal(0, NTInternalCompression.CompressFile(Full("a.txt")))

        Assert.DoesNotContain("Exception", Run("+C", "/D", ".\sub"))
        Assert.True(NTInternalCompression.FileCompressionState(Full(Path.Combine("sub", "c.txt"))))
        Assert.True(NTInternalCompression.FileCompressionState(Full("sub")))

        Run("-C", "/D", ".\sub")
        Assert.False(NTInternalCompression.FileCompressionState(Full("sub")))
    End Sub

    <Fact>
    Public Sub ReadOnlyFilesAreCompressedAndUncompressedAndStayReadOnly()
        ' Compression succeeds on a file made read-only in the same run, and the -C run leaves the
        ' ReadOnly flag in place.
        Run("+R", "+C", "a.txt")
        Assert.True(NTInternalCompression.FileCompressionState(Full("a.txt")))

        Run("-C", "a.txt")
        Assert.False(NTInternalCompression.FileCompressionState(Full("a.txt")))
        Assert.True(IsReadOnly("a.txt"))

        ' /D compresses every file of the folder, b.log too, although the pattern leaves it out.
        Run("+R", "b.log")
        Run("+C", "/D", "*.txt")
        Assert.True(NTInternalCompression.FileCompressionState(Full("b.log")))
        Assert.True(IsReadOnly("b.log"))
    End Sub
End Class
