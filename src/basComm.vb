Option Explicit On

' Common helpers that Main calls: paths, file info, deletion and the program's own name and version.
Module basComm

    '処理結果
    Public Enum eRetCode
        normal = 0
        failed = -1
    End Enum

    'ファイル情報
    Public Structure pinfFile
        Dim DateWrite As Date               '最終更新日時
    End Structure

    'フォルダとファイル名の結合
    Public Function pAdd_PathFileNet(ByVal pFolder As String, ByVal pFile As String) As String
        ' Path.Combine drops pFolder when pFile is rooted; otherwise "C:\a" and "b.log" give
        ' "C:\a\b.log".
        Return Path.Combine(pFolder, pFile)
    End Function

    '実行ファイルのフルパス
    Public Function pGetAppExeNameFull() As String
        ' When the program is started through the dotnet host, this is the path of the .dll, and
        ' pGetAppExeName and pGetPath2Exe are both derived from it.
        Return Assembly.GetExecutingAssembly().Location
    End Function

    '実行ファイル名
    Public Function pGetAppExeName() As String
        Return Path.GetFileName(pGetAppExeNameFull())
    End Function

    '実行ファイルのフォルダ
    Public Function pGetPath2Exe() As String
        Return Path.GetDirectoryName(pGetAppExeNameFull())
    End Function

    'バージョン (pFull = False : major.minor)
    Public Function pGetAppVersion(ByVal pFull As Boolean) As String
        Dim pVer As Version = Assembly.GetExecutingAssembly().GetName().Version
        Return If(pFull, pVer.ToString(), pVer.ToString(2))
    End Function

    '文字列を数値に (数値でなければ 0)
    Public Function pIn2Number(ByVal pText As String) As Double
        Dim pNum As Double = 0
        ' TryParse writes 0 on failure, so text that is not a number, and Nothing, both return 0.
        ' Parsing uses the current culture, so the decimal separator depends on the machine.
        Double.TryParse(pText, pNum)
        Return pNum
    End Function

    'パスからフォルダ部分 (ルートは Nothing、フォルダなしは "")
    Public Function pGetFilePathName2PathNameNet(ByVal pPath As String) As String
        Return Path.GetDirectoryName(pPath)
    End Function

    'パスからファイル名 (拡張子付き)
    Public Function pGetFilePathName2FileNameNet(ByVal pPath As String) As String
        Return Path.GetFileName(pPath)
    End Function

    'パスから拡張子 (ドットなし)
    Public Function pGetFileName2ExtendNameNet(ByVal pPath As String) As String
        ' "a.tar.gz" gives "gz", and a name without an extension gives "".
        Return Path.GetExtension(pPath).TrimStart("."c)
    End Function

    'フォルダの存在確認
    Public Function pChk_Folder(ByVal pFolder As String) As eRetCode
        ' Directory.Exists returns False instead of throwing for invalid or inaccessible paths, so
        ' those also report failed.
        Return If(Directory.Exists(pFolder), eRetCode.normal, eRetCode.failed)
    End Function

    'ファイル削除 (失敗時は pMsgError に理由)
    Public Function pFileDelete(ByVal pPath As String, ByRef pMsgError As String) As eRetCode
        Try
            ' File.Delete does not throw for a file that is already gone, so that case returns
            ' normal. Locked or read-only files throw and land in the Catch.
            File.Delete(pPath)
            Return eRetCode.normal
        Catch ex As Exception
            ' pMsgError is only written on failure, so a caller reusing the variable should clear
            ' it first.
            pMsgError = ex.Message
            Return eRetCode.failed
        End Try
    End Function

    'ファイル情報の取得 (pUtc = True : UTC、pDate = False : 日時を読まない)
    Public Function pGetFileInfo(ByVal pPath As String, ByVal pUtc As Boolean, ByVal pDate As Boolean) As pinfFile
        ' When pDate is False, DateWrite keeps the default Date value.
        Dim pInfo As New pinfFile
        If pDate Then
            pInfo.DateWrite = If(pUtc, File.GetLastWriteTimeUtc(pPath), File.GetLastWriteTime(pPath))
        End If
        Return pInfo
    End Function

    '指定ミリ秒の待機
    Public Sub pSleepDoEvents(ByVal pMilliseconds As Integer)
        ' The calling thread blocks for the whole interval, and nothing else runs on it meanwhile.
        Thread.Sleep(pMilliseconds)
    End Sub

End Module
