' Console tool that either deletes old .txt or .log files or lists log folders. Main reads
' /KEY:value arguments, splits each at its first colon, and then chooses one mode. With /SEARCH or
' /SAMPLE, it finds folders under the given root whose names match "Log*.*" and writes them to
' folderlist.txt next to the executable, encoded as Shift-JIS. In /SAMPLE mode that file holds
' batch commands instead of a plain list. Otherwise /F names a folder and file pattern, and
' matching files written more than /D days ago are deleted.
Option Explicit On
Imports System.IO

Imports System.Text
Imports System.Threading

Module fensaNo

    Private Const mMSG_ERROR As String = "[ERROR] : "
    ''' <summary>
    ''' Ten spaces, the same width as "[ERROR] : ", so continuation lines of an error line up under
    ''' the message text.
    ''' </summary>
    Private Const mSP_ERROR As String = "          "
    Private mSP1 As String = Space(1)
    Private mSP2 As String = Space(2)
    Private mSP3 As String = Space(3)
    Private mSP4 As String = Space(4)
    Private mSP5 As String = Space(5)

    Sub Main()

        'Shift-JIS を使えるようにする
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)

        'コマンドライン
        'arg(0) ・・・ 実行する上での引数
        Dim arg() As String = Nothing

        'コマンドライン解析
        Dim pCmd As String = ""                 '１つの引数
        Dim pCnt As Integer = 0                 '引数の数
        ' Executable file name from the running assembly's location, used only in the usage text.
        Dim pAppName As String = IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        Dim pExeKind As String = pAppName & _
                                 "<半角スペース>/F:Folder + FileName /D:DayNum OR /SEARCH:FolderName  OR /SAMPLE:FolderName"

        'メッセージ
        Dim pMsg As String = ""                 'ロール別の処理状況
        Dim pMsgError As String = ""                'エラー処理
        Dim pParameter As String = ""                'パラメーター(全部）

        '処理開始
        Dim pTimeStart As Date = Now
        Dim pFlgError As Boolean = False
        Dim Index As Integer = 0
        Dim pKey As String = ""
        Dim pArg As String = ""
        Dim pFolerName As String = ""
        Dim pWork As String = ""
        Dim pSubFolderName As String = ""
        Dim pFileName As String = ""
        Dim pFilePrefix As String = ""
        Dim pFilePath As String = ""
        Dim pExtendname As String = ""
        ' Default age in days when /D is not given; the clamp further down keeps any value within
        ' 31 to 365.
        Dim pDayNum As Integer = 31
        Dim pTimeLimit As Date = Now()
        Dim pFlgFile As Boolean = False

        Dim aryFile() As String = Nothing
        Dim aryFolder() As String = Nothing

        Dim paramFile As pinfFile

        Dim pCntRemove As Integer = 0
        Dim pCntCheck As Integer = 0
        Dim pFlgSample As Boolean = False
        Dim pRetVal As basComm.eRetCode

        '作業folderlist.txt
        Dim FilePutDirectories As String = _
                            pAdd_PathFileNet(pGetPath2Exe(), "folderlist.txt")
        Dim swFile As StreamWriter = Nothing

        '-----------------------------------------------------------------------------
        '   開始
        '-----------------------------------------------------------------------------
        pMsg = "Start BrimeVex ..." & pTimeStart.ToString("HH:mm:ss")
        Console.WriteLine(pMsg)

        '以下、処理
        Try

            'コマンドの引数がない場合
            arg = System.Environment.GetCommandLineArgs()
            ' GetCommandLineArgs puts the executable path in element 0, so a length of 1 means the
            ' user passed no arguments.
            If arg.Length = 1 Then
                pMsgError = mSP1 & "Arguments are required."
                pMsgError += vbCrLf & mSP_ERROR & pExeKind
                Console.WriteLine(pMsgError)
                pFlgError = True
                Exit Try
            End If

            'パラメーター取得
            For pCnt = 1 To arg.Length - 1
                ' Joins all user arguments with single spaces, used only to echo them back in the
                ' missing-folder error.
                If pParameter.Length = 0 Then
                    pParameter = arg(pCnt)
                Else
                    pParameter = pParameter & " " & arg(pCnt)
                End If
            Next
            ' Sentinel text; unknown arguments are appended to it, so a later inequality test
            ' shows whether any were seen.
            pMsgError = mMSG_ERROR & "The arguments are invalid"

            '配列の変数を１つずつ見ていく
            '   空白が含まれないことを前提
            For pCnt = 1 To arg.Length - 1
                pCmd = arg(pCnt)
                '最初のコロンの位置part1,part2を求める
                Index = InStr(pCmd, ":") 'コロンの位置
                pKey = Mid(pCmd, 1, Index)
                pArg = Mid(pCmd, Index + 1)
                ' A "?" anywhere in a value prints usage, sets pFlgError and stops reading further
                ' arguments.
                If pArg.IndexOf("?") > -1 Then
                    pMsgError = mMSG_ERROR & "The arguments are as follows."
                    pMsgError += vbCrLf & mSP_ERROR & pExeKind
                    Console.WriteLine(pMsgError)
                    pFlgError = True
                    Exit For
                End If
                ' Keys match regardless of case, and a repeated key overwrites the earlier value;
                ' /SAMPLE sets pFlgSample, which a later /SEARCH does not clear.
                Select Case pKey.ToUpper
                    Case "/F:"
                        pFolerName = pArg
                    Case "/D:"
                        pDayNum = CInt(pIn2Number(pArg))
                    Case "/SEARCH:"
                        pSubFolderName = pArg
                    Case "/SAMPLE:"
                        pFlgSample = True
                        pSubFolderName = pArg
                    Case Else
                        pMsgError = pMsgError & vbCrLf & arg(pCnt)
                End Select
            Next
            ' Order matters: usage errors come first, then unknown arguments, then a missing
            ' folder; search mode beats /F when both are given.
            If pFlgError Then
                Exit Try
            ElseIf pMsgError <> mMSG_ERROR & "The arguments are invalid" Then
                ' One or more unknown arguments were collected above.
                Console.WriteLine(pMsgError)
            ElseIf pFolerName.Length = 0 And pSubFolderName.Length = 0 Then
                pMsgError = mMSG_ERROR & "The arguments are invalid. The input folder is not specified."
                pMsgError += vbCrLf & mSP_ERROR & " parameter : " & pParameter
                pMsgError += vbCrLf & mSP_ERROR & pExeKind
                Console.WriteLine(pMsgError)
            ElseIf pSubFolderName.Length > 0 Then
                ' Search mode takes precedence; pWork is only checked for Nothing here, and the
                ' directory search uses pSubFolderName itself.
                pWork = pGetFilePathName2PathNameNet(pSubFolderName)
                If IsNothing(pWork) Then
                    pMsgError = mMSG_ERROR & "The search folder is not set."
                    pMsgError += vbCrLf & mSP_ERROR & " Folder : " & pWork
                    Console.WriteLine(pMsgError)
                    Exit Try
                End If

                ' Recursive search for directories matching "Log*.*" at any depth under the given
                ' root.
                aryFolder = Directory.GetDirectories(pSubFolderName, "Log*.*", SearchOption.AllDirectories)

                If aryFolder.Count = 0 Then
                    pMsgError = mMSG_ERROR & "Log folder does not exist."
                    pMsgError += vbCrLf & mSP_ERROR & " Folder : " & pSubFolderName
                    Console.WriteLine(pMsgError)
                Else
                    pCntCheck = aryFolder.Count

                    '作業folderの削除
                    pFileDelete(FilePutDirectories, "")

                    '作業folderの書き込み
                    swFile = New StreamWriter(FilePutDirectories, False, _
                                    System.Text.Encoding.GetEncoding("Shift-JIS"))
                    ' Plain search mode writes one folder path per line; sample mode writes a
                    ' batch script into the same folderlist.txt.
                    If Not pFlgSample Then
                        For pCnt = 0 To aryFolder.Count - 1
                            swFile.WriteLine(aryFolder(pCnt))
                        Next
                    Else
                        swFile.WriteLine("REM ----#----#----#----#----#----#----#----#----#----#")
                        swFile.WriteLine("REM Application : " & pGetAppExeName())
                        swFile.WriteLine("REM Version     : " & pGetAppVersion(True))
                        swFile.WriteLine("REM Date        : " & _
                                         Now.ToString("yyyy/MM/dd HH:mm:ss"))
                        swFile.WriteLine("REM ----#----#----#----#----#----#----#----#----#----#")
                        swFile.WriteLine("")
                        swFile.WriteLine("@ECHO OFF")
                        swFile.WriteLine("CLS")
                        swFile.WriteLine("")
                        swFile.WriteLine("cd /d %~dp0")
                        swFile.WriteLine("")
                        swFile.WriteLine("ECHO.")
                        swFile.WriteLine("")
                        swFile.WriteLine("ECHO Folder Top : " & pSubFolderName)
                        swFile.WriteLine("ECHO.")
                        swFile.WriteLine("")
                        swFile.WriteLine("SET APP=""" & pGetAppExeNameFull() & """")
                        ' Every generated command uses a fixed age of 93 days, which lies inside
                        ' the 31 to 365 clamp.
                        swFile.WriteLine("SET DAYNUM=93")
                        swFile.WriteLine("")
                        For pCnt = 0 To aryFolder.Count - 1
                            ReDim aryFile(0)
                            ' All files below this Log folder are listed, but only the first one
                            ' serves as the naming sample.
                            aryFile = Directory.GetFiles(aryFolder(pCnt), "*.*", SearchOption.AllDirectories)
                            swFile.WriteLine("ECHO.")
                            swFile.WriteLine("")
                            If aryFile.Count = 0 Then
                                ' An empty Log folder falls back to a lowercased "folder\*.txt"
                                ' pattern.
                                swFile.WriteLine("%APP% ""/F:" & aryFolder(pCnt).ToLower & "\*.txt"" /D:%DAYNUM%")
                            Else
                                pExtendname = pGetFileName2ExtendNameNet(aryFile(0)).Trim.ToLower
                                pFileName = pGetFilePathName2FileNameNet(aryFile(0))
                                ' InStr returns the 1-based position of the first "_" or 0; for
                                ' "app_01.log" Index is 4, so Substring(0, 4) gives "app_" and the
                                ' prefix is "app_*", while a name without "_" gives Substring(0,
                                ' 0) and the prefix "*".
                                Index = InStr(pFileName, "_")
                                If Index = -1 Then
                                    pFilePrefix = "*"
                                Else
                                    pFilePrefix = pFileName.Substring(0, Index) & "*"
                                End If
                                ' Builds a pattern such as "folder\app_*.log" for the generated /F
                                ' argument.
                                pFilePath = pAdd_PathFileNet(aryFolder(pCnt), pFilePrefix & "." & pExtendname)
                                swFile.WriteLine("%APP% ""/F:" & pFilePath & """ /D:%DAYNUM%")
                                swFile.WriteLine("REM File Sample = " & pFileName)
                            End If
                        Next
                        swFile.WriteLine("")
                        swFile.WriteLine("TIMEOUT 10")
                        swFile.WriteLine("")
                        swFile.WriteLine("exit 0")
                    End If
                    swFile.Close()

                End If
            Else
                ' The /F value is a folder plus a file name or pattern; only its directory part
                ' must exist.
                pWork = pGetFilePathName2PathNameNet(pFolerName)
                pRetVal = pChk_Folder(pWork)
                If pRetVal = basComm.eRetCode.failed Then
                    pMsgError = mMSG_ERROR & "The folder does not exist."
                    pMsgError += vbCrLf & mSP_ERROR & " Foder : " & pWork
                    Console.WriteLine(pMsgError)
                Else
                    ' The extension comes from the /F value; only "txt" or "log" set pFlgFile, so
                    ' any other extension ends processing.
                    pExtendname = pGetFileName2ExtendNameNet(pFolerName).Trim.ToLower
                    If pExtendname = "txt" Then
                        pFlgFile = True
                    ElseIf pExtendname = "log" Then
                        pFlgFile = True
                    Else
                        pMsgError = mMSG_ERROR & "The file extension is not allowed."
                        pMsgError &= vbCrLf & mSP_ERROR & "Only .txt and .log are permitted."
                        Console.WriteLine(pMsgError)
                    End If
                End If
            End If
            ' pFlgFile is the only gate to deletion; search mode, argument errors and missing
            ' folders all leave it False.
            If Not pFlgFile Then
                Exit Try
            End If

            '日値のminとmax
            If pDayNum <= 30 Then pDayNum = 31
            ' Together with the line above, this keeps the age within 31 to 365: /D:10 becomes 31,
            ' /D:400 becomes 365, and /D:93 stays 93.
            If (pDayNum >= 365) Then pDayNum = 365

            'ファイール検索
            pFileName = pGetFilePathName2FileNameNet(pFolerName).ToLower.Replace("." & pExtendname, "")
            ' The lowercased name has ".ext" stripped and then added back, so a pattern like
            ' "app_*.log" is searched in pWork and in all its subfolders.
            aryFile = Directory.GetFiles(pWork, pFileName & "." & pExtendname, SearchOption.AllDirectories)
            If aryFile.Count = 0 Then
                pMsgError = mSP2 & "The file does not exist."
                Console.WriteLine(pMsgError)
            Else
                Console.WriteLine(mSP1 & " Foder     : " & pWork)
                Console.WriteLine(mSP1 & " File Name : " & pFileName & "." & pExtendname)
                ' Cutoff is now minus pDayNum days; with 93, anything last written more than 93
                ' days ago is a candidate.
                pTimeLimit = DateAdd(DateInterval.Day, pDayNum * -1, Now())
                For pCnt = 0 To aryFile.Count - 1
                    '読み込み日付
                    paramFile = pGetFileInfo(aryFile(pCnt), False, True)
                    ' Files written at or after the cutoff are kept; only older ones reach the
                    ' delete.
                    If paramFile.DateWrite >= pTimeLimit Then
                        Continue For
                    End If
                    'File削除
                    pRetVal = pFileDelete(aryFile(pCnt), "")
                    ' A delete that reports failure is skipped and not counted.
                    If pRetVal = basComm.eRetCode.failed Then
                        Continue For
                    End If
                    '削除件数
                    pCntRemove += 1
                    ' Pauses after each deletion except every tenth; counts 1 to 9 pause, and 10
                    ' does not.
                    If pCntRemove Mod 10 <> 0 Then
                        pSleepDoEvents(10)
                    End If
                Next pCnt
            End If


            '-------------------------------------------------------------------------------------
        Catch ex As Exception
            ' Any exception ends processing and prints its message; the summary below still runs.
            pMsgError = mMSG_ERROR & " " & ex.Message
            Console.WriteLine(pMsgError)
        End Try

        '削除件数
        If pSubFolderName.Length = 0 Then
            ' In /F mode the deletion count is printed even after an error; "#,0" formats 1234 as
            ' "1,234".
            pMsgError = mSP2 & "Number of deleted files : " & pCntRemove.ToString("#,0") & " .."
        Else
            pMsgError = mSP2 & "Folder List Put : " & FilePutDirectories
        End If
        Console.WriteLine(pMsgError)
        ' Final pause through pSleepDoEvents after the summary, before Main returns.
        pSleepDoEvents(1000)

    End Sub

End Module
