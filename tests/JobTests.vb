' Runs the built program as its users do, on folders that each test makes. The tests of one class
' run one after another, so the runs that write folderlist.txt beside the program never overlap.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new class instance per test, so each test gets its own root folder, which
    ''' Dispose removes.
    ''' </summary>
    Private ReadOnly mRoot As String = Path.Combine(Path.GetTempPath(), "fensano-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The program writes this list beside itself, which is the test build output folder.
    ''' </summary>
    Private ReadOnly mListFile As String = Path.Combine(AppContext.BaseDirectory, "folderlist.txt")

    Private Shared Function Run(ParamArray pArgs() As String) As String
        ' The tests start the built dll through the dotnet host from its own folder, so relative
        ' output lands in the base directory.
        Dim pInfo As New ProcessStartInfo("dotnet") With {
            .WorkingDirectory = AppContext.BaseDirectory,
            .RedirectStandardOutput = True, .UseShellExecute = False}
        pInfo.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "fensaNo.dll"))
        For Each pArg In pArgs
            pInfo.ArgumentList.Add(pArg)
        Next
        Using pProc = Process.Start(pInfo)
            ' Reading all output before WaitForExit keeps a full stdout pipe from blocking the
            ' child and hanging the test.
            Dim pOut = pProc.StandardOutput.ReadToEnd()
            pProc.WaitForExit()
            Return pOut
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(mRoot) Then Directory.Delete(mRoot, True)
    End Sub

    Private Function NewFolder(ParamArray pSubs() As String) As String
        ' CreateDirectory also makes missing parents, so "a/LogApp" creates "a" too. Existing
        ' folders are left as they are.
        Directory.CreateDirectory(mRoot)
        For Each pSub In pSubs
            Directory.CreateDirectory(Path.Combine(mRoot, pSub))
        Next
        Return mRoot
    End Function

    Private Shared Function MakeFile(pFolder As String, pName As String, pDaysOld As Integer) As String
        Dim pPath = Path.Combine(pFolder, pName)
        File.WriteAllText(pPath, "x")
        ' Backdating the write time makes a file's age controllable; for example, a file made 50
        ' days old against /D:40 is old enough to go.
        File.SetLastWriteTime(pPath, Now.AddDays(-pDaysOld))
        Return pPath
    End Function

    <Fact> Public Sub DeletesOldMatchingFilesInSubfolders()
        Dim pDir = NewFolder("sub")
        Dim pOld = MakeFile(Path.Combine(pDir, "sub"), "app_1.log", 50)
        ' Each kept file fails exactly one rule: the first is too young (1 day), the second has a
        ' name that does not match app_*, and the third has the .txt extension rather than .log.
        Dim pKept = {MakeFile(pDir, "app_2.log", 1), MakeFile(pDir, "other_1.log", 50), MakeFile(pDir, "app_3.txt", 50)}

        ' The only file deleted sits in "sub", so the pattern search reaches subfolders, and the
        ' count shows that no other file matched.
        Dim pOut = Run("/F:" & pDir & "/app_*.log", "/D:40")

        Assert.False(File.Exists(pOld))
        Assert.All(pKept, Sub(p) Assert.True(File.Exists(p), p))
        Assert.Contains("Number of deleted files : 1 ..", pOut)
    End Sub

    <Fact> Public Sub SearchListsOnlyLogFoldersInShiftJis()
        Dim pRoot = NewFolder("a/LogApp", "a/Data", "Log日本", "b/logs")

        Dim pOut = Run("/SEARCH:" & pRoot)

        ' On .NET Core the Shift-JIS code page is available only after registering this provider.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim pLines = File.ReadAllLines(mListFile, Encoding.GetEncoding("Shift-JIS"))
        ' Sorting by length fixes the order (5 characters before 8). Data and lowercase logs are
        ' absent from the expected list.
        Assert.Equal({Path.Combine(pRoot, "Log日本"), Path.Combine(pRoot, "a/LogApp")}, pLines.OrderBy(Function(p) p.Length))
        Assert.Contains("Folder List Put : " & mListFile, pOut)
    End Sub

    <Fact> Public Sub SampleWritesABatchLinePerLogFolder()
        Dim pRoot = NewFolder("LogApp", "LogEmpty")
        MakeFile(Path.Combine(pRoot, "LogApp"), "name_01.log", 1)

        Run("/SAMPLE:" & pRoot)

        Dim pLines = File.ReadAllLines(mListFile)
        Assert.Contains("SET APP=""" & Path.Combine(AppContext.BaseDirectory, "fensaNo.dll") & """", pLines)
        ' The folder holding name_01.log yields the pattern name_*.log, while the empty LogEmpty
        ' folder gets a lowercased path with \*.txt.
        Assert.Contains("%APP% ""/F:" & Path.Combine(pRoot, "LogApp", "name_*.log") & """ /D:%DAYNUM%", pLines)
        Assert.Contains("%APP% ""/F:" & Path.Combine(pRoot, "logempty") & "\*.txt"" /D:%DAYNUM%", pLines)
    End Sub

    <Fact> Public Sub UsageIsPrintedWithoutArgumentsOrWithAQuestionMark()
        Dim pUsage = "/F:Folder + FileName /D:DayNum OR /SEARCH:FolderName  OR /SAMPLE:FolderName"
        Dim pOut = Run()
        Assert.Contains("Arguments are required.", pOut)
        Assert.Contains(pUsage, pOut)
        pOut = Run("?")
        Assert.Contains("The arguments are as follows.", pOut)
        Assert.Contains(pUsage, pOut)
    End Sub

    ''' <summary>
    ''' With /D:5 taken literally, the 20-day file would be deleted, so its survival shows the lower
    ''' bound applies. With /D:1000, deleting the 400-day file shows the upper bound applies.
    ''' </summary>
    <Theory>
    <InlineData("/D:5", 35, 20)>
    <InlineData("/D:1000", 400, 300)>
    Public Sub DaysAreKeptBetween31And365(pDays As String, pGoneAge As Integer, pKeptAge As Integer)
        Dim pDir = NewFolder()
        Dim pGone = MakeFile(pDir, "a_gone.log", pGoneAge)
        Dim pKept = MakeFile(pDir, "a_kept.log", pKeptAge)

        Run("/F:" & pDir & "/a_*.log", pDays)

        Assert.False(File.Exists(pGone))
        Assert.True(File.Exists(pKept))
    End Sub

    <Fact> Public Sub OnlyTxtAndLogFilesAreDeleted()
        Dim pDir = NewFolder()
        Dim pCsv = MakeFile(pDir, "a.csv", 50)
        Dim pTxt = MakeFile(pDir, "a.txt", 50)

        ' The .csv file is refused with a message and left on disk, while a 50-day-old .txt is
        ' deleted even without /D.
        Assert.Contains("The file extension is not allowed.", Run("/F:" & pCsv))
        Assert.True(File.Exists(pCsv))
        Run("/F:" & pTxt)
        Assert.False(File.Exists(pTxt))
    End Sub

    <Fact> Public Sub MistakesAreReported()
        Dim pDir = NewFolder()
        Dim pMissing = Path.Combine(pDir, "missing")

        Assert.Contains("The input folder is not specified.", Run("/D:40"))
        Assert.Contains("The folder does not exist.", Run("/F:" & pMissing & "/a.log"))
        Assert.Contains("The file does not exist.", Run("/F:" & pDir & "/a.log"))
        ' A missing search folder produces an error line rather than an empty list.
        Assert.Contains("[ERROR] :", Run("/SEARCH:" & pMissing))
    End Sub

End Class
