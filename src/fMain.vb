Option Compare Text

''' <summary>
''' Main window that packs the current user's Favorites folder into one LZH archive and unpacks such
''' an archive back over the live Favorites. The archive holds the folder tree, a list of extra
''' folder attributes and the MenuOrder\Favorites registry order. Export and import both stage their
''' data in %Temp%\IEFTEMP, and each run deletes that folder and rebuilds it, so files left by an
''' earlier run never mix in. An import can start from the Import button, or from a file path on the
''' command line that fMain_Load confirms and fMain_Shown then carries out.
''' </summary>
Public Class fMain

    ''' <summary>
    ''' P/Invoke entry into Unlha32.dll. It takes one command line of archiver switches and returns
    ''' an Integer. Every caller treats 0 as success and any other value as failure. Callers pass 0
    ''' for the window handle and Nothing for both the output buffer and its size, so no text output
    ''' is collected. Nothing for the Integer dwSize arrives as 0. Auto lets the platform choose the
    ''' Unicode or ANSI entry point, and LPTStr marshals szOutput to match.
    ''' </summary>
    Friend Declare Auto Function Unlha Lib "Unlha32.dll" (ByVal hWnd As Integer, ByVal szCmdLine As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPTStr)> ByVal szOutput As String, ByVal dwSize As Integer) As Integer

    ''' <summary>
    ''' Archive path that came from the command line and that the user approved in fMain_Load.
    ''' fMain_Shown imports only when this is non-empty, so the empty default means no import is
    ''' pending. The hand-off works because Load always runs before Shown.
    ''' </summary>
    Private strCmdPath As String = ""

    ''' <summary>
    ''' Puts the version in the title and checks for an archive path argument. If the user agrees to
    ''' import it, the path is only stored here. Because the work waits for Shown, the window and
    ''' its status box are already on screen when the long import starts.
    ''' </summary>
    Private Sub fMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim strCmdLine() As String
        Dim strPath As String
        Dim strMessage As String
        Dim intAnswer As Integer

        Try
            ' Appends ProductVersion to the designer's title text. A failure here is reported in a
            ' box, and loading continues.
            Me.Text = Me.Text & Application.ProductVersion
        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Try

        ' Element 0 is the executable path, so a file passed or dropped on the program arrives at
        ' index 1. Any further arguments are ignored.
        strCmdLine = System.Environment.GetCommandLineArgs()

        If (strCmdLine.Length >= 2) Then

            strPath = strCmdLine(1)
            ' A path that is not an existing file is ignored without a message, and the form opens
            ' normally for use with its buttons.
            If System.IO.File.Exists(strPath) Then

                strMessage = "お気に入りのインポート処理を実行しますか？" & Environment.NewLine & Environment.NewLine & _
                             "この処理を行なうと現在のお気に入りが選択されたお気に入りに全て書き換わります。" & Environment.NewLine & Environment.NewLine & _
                             "インポート処理を実行する場合は <はい> を、中止する場合は <いいえ> を選択してください。"

                ' The message warns that all current favorites will be replaced. Button2 makes No
                ' the default, so pressing Enter declines.
                intAnswer = MessageBox.Show(strMessage, Application.ProductName, System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Information, System.Windows.Forms.MessageBoxDefaultButton.Button2)

                ' MessageBox.Show returns a DialogResult. DialogResult.Yes and vbYes share the
                ' value 6, so the comparison through the Integer holds.
                If intAnswer = vbYes Then

                    strCmdPath = strPath

                Else

                    ' Declining closes the form while it is still loading. strCmdPath stays empty,
                    ' so Shown would not import in any case.
                    Me.Close()

                End If


            End If


        End If

    End Sub

    ''' <summary>
    ''' Runs the command-line import with the same steps as cmdImport_Click, minus the file dialog
    ''' and the confirmation. The steps are: locate Favorites, check path lengths, extract the
    ''' archive, adjust the Links folder name for this OS, patch the .reg file and the attribute
    ''' list, move the current favorites into a dated backup, merge in the extracted ones, restore
    ''' attributes, import the order and recycle the backup. The form closes afterwards whatever the
    ''' outcome.
    ''' </summary>
    Private Sub fMain_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown

        Dim flgResult As Boolean
        Dim strMsg As String

        ' Empty when there was no argument, the file was missing or the user chose No, in which
        ' case Shown does nothing.
        If strCmdPath.Length > 0 Then

            Try

                Dim strZipPath As String
                Dim strFavoritesPath As String
                Dim strCommand As String
                Dim lngErrorCode As Integer
                Dim strExDirPath As String
                Dim strExFavoritesPath As String
                Dim strTargetPath As String
                Dim strFileName As String
                Dim strDirName As String
                Dim strDirectories() As String
                Dim strFiles() As String
                Dim dirInfo As System.IO.DirectoryInfo
                Dim fileInfo As System.IO.FileInfo
                Dim directories() As String
                Dim files() As String
                Dim IEname As String
                Dim fbname As String
                Dim objReader As System.IO.StreamReader
                Dim objWriter As System.IO.StreamWriter
                Dim retStr As String
                Dim findStr As String
                Dim replaceStr As String
                Dim enc As System.Text.Encoding
                Dim regKey As Microsoft.Win32.RegistryKey
                Dim proc As System.Diagnostics.Process
                Dim strErr As String = ""
                Dim lngBackupPath As Long
                Dim lngFavPath As Long

                ' Becomes True only when the Try block runs to its end. Exit Try and every
                ' exception leave it False, which selects the failure message below.
                flgResult = False

                strZipPath = strCmdPath

                Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

                '------------------------------------------------------------------------------------------------------
                'インポート処理開始
                '------------------------------------------------------------------------------------------------------
                txtStatus.Text = Environment.NewLine
                txtStatus.Text = txtStatus.Text & " >>> お気に入りのインポート処理を開始しました。"
                txtStatus.Text = txtStatus.Text & Environment.NewLine
                Me.Refresh()

                '------------------------------------------------------------------------------------------------------
                'お気に入りのフォルダ名を取得
                '------------------------------------------------------------------------------------------------------
                regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders", False)
                ' "User Shell Folders" may store the location with environment variables such as
                ' %USERPROFILE%, and RegistryKey.GetValue expands them by default. A missing key
                ' or value raises NullReferenceException here, which the general Catch reports.
                strFavoritesPath = regKey.GetValue("Favorites").ToString
                regKey.Close()

                '------------------------------------------------------------------------------------------------------
                'お気に入り内のファイル名が260文字を超えているかどうかのチェック
                '------------------------------------------------------------------------------------------------------
                strErr = ""
                ' Every file will later move under Favorites(yyyy-MM-dd), so its new length is its
                ' old length minus the Favorites root plus the backup root. The "(yyyy-MM-dd)"
                ' literal is only measured: its 12 characters match the formatted date in
                ' brackets. With a 20-character Favorites path the backup root is 32, so a
                ' 228-character file path becomes 240 and passes, while a 248-character path
                ' becomes 260 and is listed.
                lngFavPath = strFavoritesPath.Length
                lngBackupPath = (strFavoritesPath & "(yyyy-MM-dd)").Length
                ' Searches all subfolders, so a deep file can block the import even if the
                ' top-level names are short.
                strFiles = System.IO.Directory.GetFiles(strFavoritesPath, "*", System.IO.SearchOption.AllDirectories)
                For Each fileName In strFiles
                    If (fileName.Length - lngFavPath + lngBackupPath) >= 260 Then
                        If strErr.Length > 0 Then
                            strErr = strErr & Environment.NewLine & Environment.NewLine
                        End If
                        ' The +1 drops the backslash after the Favorites root, so the list shows
                        ' relative names such as "Folder\Site.url".
                        strErr = strErr & fileName.Substring(lngFavPath + 1)
                    End If
                Next
                If strErr.Length > 0 Then
                    strMsg = "お気に入りのファイル名が長すぎます。以下のファイル名を修正してから再度実行してください。" & Environment.NewLine & Environment.NewLine & strErr
                    ' Long lists are cut at 1500 characters and marked with "...", which keeps the
                    ' message box a usable size.
                    If strMsg.Length > 1500 Then
                        strMsg = strMsg.Substring(0, 1500) & "..."
                    End If
                    MessageBox.Show(strMsg, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
                    Me.Cursor = System.Windows.Forms.Cursors.Default
                    ' Exit Try skips both Catch blocks, so the cursor is reset here by hand.
                    ' flgResult is still False, so the user also sees the failure message, and the
                    ' form closes.
                    Exit Try
                End If

                '------------------------------------------------------------------------------------------------------
                'エクスポートファイルの解凍
                '------------------------------------------------------------------------------------------------------
                txtStatus.Text = txtStatus.Text & Environment.NewLine
                txtStatus.Text = txtStatus.Text & "   > お気に入りのデータを解凍"
                Me.Refresh()
                ' The staging folder is deleted permanently rather than sent to the Recycle Bin,
                ' so the extraction starts from an empty folder.
                strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP"
                '一時フォルダが存在する場合は削除
                If System.IO.Directory.Exists(strExDirPath) Then
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(strExDirPath, _
                                            Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                                            Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                End If
                ' The archive path and the destination folder are each quoted so that spaces
                ' survive. The destination ends with a backslash, and "*.*" selects every entry.
                ' The switches pass to the DLL unchanged.
                strCommand = "e -d1 -n1 -y1 " & ControlChars.Quote & strZipPath & ControlChars.Quote & _
                    " " & ControlChars.Quote & System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\" & ControlChars.Quote & " *.*"
                ' Nothing for the Integer size converts to 0. A non-zero result ends the import
                ' through Exit Try, with the failure message.
                lngErrorCode = Unlha(0, strCommand, Nothing, Nothing)
                '解凍処理が成功かどうか
                If lngErrorCode <> 0 Then
                    Me.Cursor = System.Windows.Forms.Cursors.Default
                    Exit Try
                Else
                    txtStatus.Text = txtStatus.Text & "  > 完了"
                    txtStatus.Text = txtStatus.Text & Environment.NewLine
                End If

                '------------------------------------------------------------------------------------------------------
                'エクスポートフォルダの名称確認
                '------------------------------------------------------------------------------------------------------
                txtStatus.Text = txtStatus.Text & "   > お気に入りのファイルを復元"
                Me.Refresh()
                ' IEname is the name the archive is expected to use, coming from the other OS
                ' family, and fbname is the name used on this machine. On major version 5 the
                ' archive's "Links" becomes "リンク". On every other version, "リンク" becomes "Links",
                ' because Case 6 and Case Else set the same pair.
                Select Case Environment.OSVersion.Version.Major
                    Case 5
                        IEname = "Links"
                        fbname = "リンク"
                    Case 6
                        IEname = "リンク"
                        fbname = "Links"
                    Case Else
                        IEname = "リンク"
                        fbname = "Links"
                End Select
                strExFavoritesPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites\" & IEname
                strTargetPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites\" & fbname
                ' The rename happens only when the archive has the IEname folder and lacks the
                ' fbname folder. If it has both or neither, the tree is left alone.
                ' RenameDirectory takes only the new leaf name, not a path.
                If System.IO.Directory.Exists(strExFavoritesPath) Then
                    If Not System.IO.Directory.Exists(strTargetPath) Then
                        Microsoft.VisualBasic.FileIO.FileSystem.RenameDirectory(strExFavoritesPath, fbname)
                    End If
                End If

                '------------------------------------------------------------------------------------------------------
                'Windows 7 の場合、復元するお気に入りフォルダの名称変換
                '------------------------------------------------------------------------------------------------------
                strExFavoritesPath = "[HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\MenuOrder\Favorites\" & IEname & "]"
                strTargetPath = "[HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\MenuOrder\Favorites\" & fbname & "]"
                strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites.reg"
                If System.IO.File.Exists(strExDirPath) Then
                    ' Encoding.Default is only a fallback, because StreamReader detects a byte
                    ' order mark. A UTF-16 export from reg.exe is therefore read correctly, and
                    ' CurrentEncoding, taken after the read, writes the file back in the same
                    ' encoding.
                    objReader = New System.IO.StreamReader(strExDirPath, System.Text.Encoding.Default)
                    enc = objReader.CurrentEncoding
                    retStr = objReader.ReadToEnd()
                    objReader.Close()
                    ' The file is rewritten only when the new-name header is absent, so a file
                    ' that already has it does not end up with two such keys. The closing bracket
                    ' is part of the pattern, so deeper headers such as "...\Links\Sub]" do not
                    ' match.
                    If retStr.IndexOf(strTargetPath) = -1 Then
                        retStr = retStr.Replace(strExFavoritesPath, strTargetPath)
                        objWriter = New System.IO.StreamWriter(strExDirPath, False, enc)
                        objWriter.Write(retStr)
                        objWriter.Close()
                    End If
                End If


                '------------------------------------------------------------------------------------------------------
                'WindowsVista,7 の属性確認のためのリスト名称変更
                '------------------------------------------------------------------------------------------------------
                findStr = IEname & "|"
                replaceStr = fbname & "|"
                strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\DirAttributes.lst"
                If System.IO.File.Exists(strExDirPath) Then
                    objReader = New System.IO.StreamReader(strExDirPath, System.Text.Encoding.Default)
                    enc = objReader.CurrentEncoding
                    retStr = objReader.ReadToEnd()
                    objReader.Close()
                    ' If any line already uses the new name, no line is changed.
                    If retStr.IndexOf(replaceStr) = -1 Then
                        retStr = retStr.Replace(findStr, replaceStr)
                        objWriter = New System.IO.StreamWriter(strExDirPath, False, enc)
                        objWriter.Write(retStr)
                        objWriter.Close()
                    End If
                End If

                '------------------------------------------------------------------------------------------------------
                'エクスポートファイルの移動
                '------------------------------------------------------------------------------------------------------
                strTargetPath = strFavoritesPath & "(" & System.DateTime.Today.ToString("yyyy-MM-dd") & ")"
                '移動先のディレクトリが存在するかどうか
                '無ければ作成
                Microsoft.VisualBasic.FileIO.FileSystem.CreateDirectory(strTargetPath)
                'お気に入り内のディレクトリを走査
                strDirectories = System.IO.Directory.GetDirectories(strFavoritesPath)
                For Each strDirName In strDirectories
                    'リンクフォルダの移動とごみ箱移動
                    If strDirName Like "*" & "\" & fbname Then
                        '移動フォルダの紐付け
                        dirInfo = New System.IO.DirectoryInfo(strDirName)
                        strExDirPath = strDirName
                        strTargetPath = strFavoritesPath & "(" & System.DateTime.Today.ToString("yyyy-MM-dd") & ")" & "\" & dirInfo.Name
                        ' Overwrite True replaces same-named files left in a backup from an
                        ' earlier run on the same day.
                        Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(strExDirPath, strTargetPath, True)
                        '移動元の紐付け解除
                        dirInfo = Nothing
                        'リンクフォルダの完全削除
                        directories = System.IO.Directory.GetDirectories(strDirName)
                        For Each directory In directories
                            ' Subfolders are removed with their contents, permanently. Their
                            ' copies already sit in the dated backup.
                            Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(directory, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                        Next
                        '残ったファイルの完全削除
                        files = System.IO.Directory.GetFiles(strDirName)
                        ' Top-level files in the Links folder are deleted permanently, except
                        ' desktop.ini. The copy made above keeps them in the backup.
                        For Each file In files
                            If Not (file Like "*" & "\" & "desktop.ini") Then
                                Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(file)
                            End If
                        Next
                    Else
                        '移動フォルダの紐付け
                        dirInfo = New System.IO.DirectoryInfo(strDirName)
                        strExDirPath = strDirName
                        strTargetPath = strFavoritesPath & "(" & System.DateTime.Today.ToString("yyyy-MM-dd") & ")" & "\" & dirInfo.Name
                        ' Overwrite True merges into a same-named folder already present in the
                        ' backup instead of failing.
                        Microsoft.VisualBasic.FileIO.FileSystem.MoveDirectory(strExDirPath, strTargetPath, True)
                        '移動元の紐付け解除
                        dirInfo = Nothing
                    End If
                Next
                'お気に入り内のファイルを走査
                strFiles = System.IO.Directory.GetFiles(strFavoritesPath)
                For Each strFileName In strFiles
                    ' The root desktop.ini stays in the live folder. Every other top-level file
                    ' moves into the backup, replacing any file of the same name there.
                    If Not (strFileName Like "*" & "\" & "desktop.ini") Then
                        '移動ファイルの紐付け
                        fileInfo = New System.IO.FileInfo(strFileName)
                        strExDirPath = strFileName
                        strTargetPath = strFavoritesPath & "(" & System.DateTime.Today.ToString("yyyy-MM-dd") & ")" & "\" & fileInfo.Name
                        Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(strExDirPath, strTargetPath, True)
                        '移動元の紐付け解除
                        fileInfo = Nothing
                    End If
                Next

                '------------------------------------------------------------------------------------------------------
                'ダウンロードフォルダのdesktop.iniファイルの移動
                '------------------------------------------------------------------------------------------------------
                strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites\desktop.ini"
                If System.IO.File.Exists(strExDirPath) Then
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(strExDirPath, _
                                            Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                                            Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                End If
                strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites\" & fbname & "\desktop.ini"
                If System.IO.File.Exists(strExDirPath) Then
                    Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(strExDirPath, _
                                            Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                                            Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
                End If

                '------------------------------------------------------------------------------------------------------
                'フォルダの移動
                '------------------------------------------------------------------------------------------------------
                strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites"
                strTargetPath = strFavoritesPath
                ' Overwrite True merges the extracted tree into the live Favorites and replaces
                ' same-named files. IEFTEMP\Favorites no longer exists afterwards.
                Microsoft.VisualBasic.FileIO.FileSystem.MoveDirectory(strExDirPath, strTargetPath, True)

                '------------------------------------------------------------------------------------------------------
                'Windows Vista,7 の場合、フォルダ属性の復元
                '------------------------------------------------------------------------------------------------------
                Try
                    strTargetPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\DirAttributes.lst"
                    If (System.IO.File.Exists(strTargetPath)) Then
                        objReader = New System.IO.StreamReader(strTargetPath, System.Text.Encoding.Default)
                        While objReader.Peek() >= 0
                            strFileName = objReader.ReadLine
                            ' GetFullPath resolves ".." segments in the stored relative path. The
                            ' StartsWith test against the normalized root plus a trailing
                            ' backslash rejects entries that resolve outside Favorites, such as
                            ' "..\Other|1". It also rejects entries in a sibling like
                            ' "FavoritesX".
                            strTargetPath = System.IO.Path.GetFullPath(strFavoritesPath & "\" & strFileName.Split("|")(0))
                            If (System.IO.Directory.Exists(strTargetPath)) And strTargetPath.StartsWith(System.IO.Path.GetFullPath(strFavoritesPath & "\")) Then
                                dirInfo = New System.IO.DirectoryInfo(strTargetPath)
                                ' Or only adds flags and never clears any. A stored 1 on a folder
                                ' whose attributes are 16 gives 17. A non-numeric second field, or
                                ' a line with no "|", throws, and the inner Catch stops reading at
                                ' that line.
                                dirInfo.Attributes = dirInfo.Attributes Or CInt(strFileName.Split("|")(1))
                                dirInfo = Nothing
                            End If
                        End While
                        objReader.Close()
                    End If

                Catch ex As Exception
                    MessageBox.Show(ex.Message, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                End Try

                '------------------------------------------------------------------------------------------------------
                'レジストリからお気に入りの順序情報をインポート
                '------------------------------------------------------------------------------------------------------
                txtStatus.Text = txtStatus.Text & "  > 完了"
                txtStatus.Text = txtStatus.Text & Environment.NewLine
                txtStatus.Text = txtStatus.Text & "   > お気に入りの並び順を復元"
                Me.Refresh()
                ' The order file is imported only when it exists and every key header in it lies
                ' under MenuOrder\Favorites. Otherwise this step is skipped but is still reported
                ' as done.
                If IsFavoritesOrderRegFile(Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites.reg") Then
                    proc = New System.Diagnostics.Process
                    ' On major version 5 the file goes to regedit with "/s /i". On every other
                    ' version it goes to reg.exe "import". Both run with a hidden window.
                    Select Case Environment.OSVersion.Version.Major
                        Case 5
                            proc.StartInfo.FileName = Environment.GetEnvironmentVariable("SystemRoot") & "\regedit.exe"
                            proc.StartInfo.Arguments = "/s /i " & ControlChars.Quote & Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites.reg" & ControlChars.Quote
                            proc.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                        Case Else
                            proc.StartInfo.FileName = Environment.GetEnvironmentVariable("SystemRoot") & "\system32\reg.exe"
                            proc.StartInfo.Arguments = "import " & ControlChars.Quote & Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites.reg" & ControlChars.Quote
                            proc.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                    End Select
                    proc.Start()
                    ' WaitForExit blocks the UI thread until the import process ends, so the
                    ' registry write finishes before the backup is recycled and success is
                    ' reported.
                    proc.WaitForExit()
                    proc.Close()
                    proc.Dispose()
                End If

                '------------------------------------------------------------------------------------------------------
                '古いお気に入りの退避
                '------------------------------------------------------------------------------------------------------
                txtStatus.Text = txtStatus.Text & "  > 完了"
                txtStatus.Text = txtStatus.Text & Environment.NewLine

                txtStatus.Text = txtStatus.Text & "   > インポート処理前のお気に入りをごみ箱へ移動"
                Me.Refresh()
                ' The whole dated backup goes to the Recycle Bin, where the pre-import favorites
                ' can still be recovered. This includes anything merged into it by an earlier run
                ' on the same day.
                strTargetPath = strFavoritesPath & "(" & System.DateTime.Today.ToString("yyyy-MM-dd") & ")"
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(strTargetPath, _
                                        Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                                        Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)

                '------------------------------------------------------------------------------------------------------
                'インポート処理完了
                '------------------------------------------------------------------------------------------------------
                txtStatus.Text = txtStatus.Text & "  > 完了"
                txtStatus.Text = txtStatus.Text & Environment.NewLine
                txtStatus.Text = txtStatus.Text & Environment.NewLine
                txtStatus.Text = txtStatus.Text & " >>> お気に入りのインポート処理が完了しました。"
                txtStatus.Text = txtStatus.Text & Environment.NewLine
                Me.Refresh()

                Me.Cursor = System.Windows.Forms.Cursors.Default
                flgResult = True

            Catch ex As System.IO.IOException

                ' Holds the per-file errors reported by the exception, if it has any.
                Dim entry As DictionaryEntry
                Dim errcount As Integer

                Me.Cursor = System.Windows.Forms.Cursors.Default

                ' IOException from the Microsoft.VisualBasic.FileIO copy and move methods can
                ' carry per-file failures in Data, with the path as the key and the message as the
                ' value. Each one is shown with its path in quotes.
                If ex.Data.Count > 0 Then
                    errcount = 0
                    For Each entry In ex.Data
                        errcount += 1
                        MessageBox.Show(entry.Value & Environment.NewLine & Environment.NewLine & ControlChars.Quote & entry.Key & ControlChars.Quote, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                        ' The count is checked after each box, so at most five boxes appear. Any
                        ' further entries are not shown.
                        If errcount >= 5 Then Exit For
                    Next
                Else
                    MessageBox.Show(ex.Message, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                End If

            Catch ex As Exception
                ' Any other exception, such as a missing registry value or denied access, gets one
                ' box with its message.
                Me.Cursor = System.Windows.Forms.Cursors.Default

                MessageBox.Show(ex.Message, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End Try

            ' Exactly one closing message is shown. Early exits through Exit Try land on the
            ' failure text as well.
            If flgResult = True Then
                strMsg = "お気に入りのインポート処理が完了しました。"
                MessageBox.Show(strMsg, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
            Else
                strMsg = "お気に入りのインポート処理に失敗しました。処理を終了します。"
                MessageBox.Show(strMsg, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If

            ' The command-line import always ends the form here, whether it succeeded or failed.
            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' Exports the Favorites. The user picks a target file, and file path lengths are checked.
    ''' Favorites is copied into IEFTEMP\Favorites, non-default folder attributes go into
    ''' DirAttributes.lst and the MenuOrder\Favorites key goes into Favorites.reg. IEFTEMP is then
    ''' packed into IEFTEMP.lzh, which moves to the chosen path. The live Favorites folder is only
    ''' read.
    ''' </summary>
    Private Sub cmdExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExport.Click

        Dim flgResult As Boolean
        Dim strMsg As String

        Try

            Dim sfd As System.Windows.Forms.SaveFileDialog
            Dim strZipPath As String
            Dim strFavoritesPath As String
            Dim strDirName As String
            Dim strDirectories() As String
            Dim strFiles() As String
            Dim dirInfo As System.IO.DirectoryInfo
            Dim objWriter As System.IO.StreamWriter
            Dim regKey As Microsoft.Win32.RegistryKey
            Dim proc As System.Diagnostics.Process
            Dim strCommand As String
            Dim lngErrorCode As Integer
            Dim strExDirPath As String
            Dim strTargetPath As String
            Dim strErr As String = ""
            Dim lngFavPath As Long
            Dim lngTempPath As Long
            Dim strDirectoryAttributes As String = ""

            flgResult = False

            '------------------------------------------------------------------------------------------------------
            'エクスポートファイルの保存ダイアログ表示
            '------------------------------------------------------------------------------------------------------
            sfd = New System.Windows.Forms.SaveFileDialog
            sfd.Filter = "IEお気に入りファイル (*.IEF)|*.IEF|すべてのファイル (*.*)|*.*"
            ' Cancel leaves the Sub at once, before the closing message, so no success or failure
            ' box appears.
            If sfd.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If
            strZipPath = sfd.FileName
            sfd.Dispose()

            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

            '------------------------------------------------------------------------------------------------------
            'エクスポート処理開始
            '------------------------------------------------------------------------------------------------------
            txtStatus.Text = Environment.NewLine
            txtStatus.Text = txtStatus.Text & " >>> お気に入りのエクスポート処理を開始しました。"
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            Me.Refresh()

            '------------------------------------------------------------------------------------------------------
            'お気に入りのフォルダ名を取得
            '------------------------------------------------------------------------------------------------------
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders", False)
            strFavoritesPath = regKey.GetValue("Favorites").ToString
            regKey.Close()

            '------------------------------------------------------------------------------------------------------
            'お気に入り内のファイル名が260文字を超えているかどうかのチェック
            '------------------------------------------------------------------------------------------------------
            strErr = ""
            lngFavPath = strFavoritesPath.Length
            ' This check measures against the staging copy, not the backup: new length = old
            ' length − Favorites root + the length of %Temp%\IEFTEMP\Favorites. With Temp at
            ' "C:\Temp" that root is 25 characters. With a 20-character Favorites path, a
            ' 255-character file path becomes 260 and is listed.
            lngTempPath = (System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites").Length
            strFiles = System.IO.Directory.GetFiles(strFavoritesPath, "*", System.IO.SearchOption.AllDirectories)
            For Each fileName In strFiles
                If (fileName.Length - lngFavPath + lngTempPath) >= 260 Then
                    If strErr.Length > 0 Then
                        strErr = strErr & Environment.NewLine & Environment.NewLine
                    End If
                    strErr = strErr & fileName.Substring(lngFavPath + 1)
                End If
            Next
            If strErr.Length > 0 Then
                strMsg = "お気に入りのファイル名が長すぎます。以下のファイル名を修正してから再度実行してください。" & Environment.NewLine & Environment.NewLine & strErr
                If strMsg.Length > 1500 Then
                    strMsg = strMsg.Substring(0, 1500) & "..."
                End If
                MessageBox.Show(strMsg, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
                Me.Cursor = System.Windows.Forms.Cursors.Default
                Exit Try
            End If

            '------------------------------------------------------------------------------------------------------
            'お気に入りファイルのコピー
            '------------------------------------------------------------------------------------------------------
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            txtStatus.Text = txtStatus.Text & "   > お気に入りのファイルを保存"
            Me.Refresh()
            strExDirPath = Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP"
            '一時フォルダが存在する場合は削除
            If System.IO.Directory.Exists(strExDirPath) Then
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(strExDirPath, _
                                        Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                                        Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            End If

            strTargetPath = strFavoritesPath
            strExDirPath = Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites"
            ' The whole tree is copied with overwrite True. The staging folder was just deleted,
            ' so nothing there is replaced.
            Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(strTargetPath, strExDirPath, True)

            '------------------------------------------------------------------------------------------------------
            'フォルダ属性の保存(windows 7,Vista)
            '------------------------------------------------------------------------------------------------------
            Try
                strDirectoryAttributes = ""
                lngFavPath = strFavoritesPath.Length
                strDirectories = System.IO.Directory.GetDirectories(strFavoritesPath, "*", System.IO.SearchOption.AllDirectories)
                For Each strDirName In strDirectories
                    dirInfo = New System.IO.DirectoryInfo(strDirName)
                    ' Xor clears the Directory flag that every folder has, and a non-zero
                    ' remainder means other flags are set. For ReadOnly plus Directory, 1 + 16 =
                    ' 17, and 17 Xor 16 = 1. A folder with only Directory gives 0 and is skipped.
                    If (dirInfo.Attributes Xor System.IO.FileAttributes.Directory) > 0 Then
                        If strDirectoryAttributes.Length > 0 Then
                            strDirectoryAttributes = strDirectoryAttributes & Environment.NewLine
                        End If
                        ' Writes the relative path, "|", and the flags as a number. VB string
                        ' concatenation turns the enum into its numeric value, which the import
                        ' reads back with CInt. Lines are joined with NewLine, with none after the
                        ' last.
                        strDirectoryAttributes = strDirectoryAttributes & strDirName.Substring(lngFavPath + 1) & "|" & (dirInfo.Attributes Xor System.IO.FileAttributes.Directory)
                    End If
                    dirInfo = Nothing
                Next
                ' The file exists only when at least one folder had extra flags. The import checks
                ' for it before use.
                If strDirectoryAttributes.Length > 0 Then
                    strExDirPath = Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\DirAttributes.lst"
                    objWriter = New System.IO.StreamWriter(strExDirPath, False, System.Text.Encoding.Default)
                    objWriter.Write(strDirectoryAttributes)
                    objWriter.Close()
                End If

            Catch ex As Exception
                MessageBox.Show(ex.Message, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End Try

            '------------------------------------------------------------------------------------------------------
            'レジストリからお気に入りの順序情報をエクスポート
            '------------------------------------------------------------------------------------------------------
            txtStatus.Text = txtStatus.Text & "  > 完了"
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            txtStatus.Text = txtStatus.Text & "   > お気に入りの並び順を保存"
            Me.Refresh()
            ' Exports the MenuOrder\Favorites key into the fresh staging folder, so no earlier
            ' Favorites.reg is present. If the key does not exist, no file appears, and the later
            ' import skips its order step.
            proc = New System.Diagnostics.Process
            Select Case Environment.OSVersion.Version.Major
                Case 5
                    ' On major version 5 regedit "/s /e" writes the file. Every other version uses
                    ' reg.exe "export". Both run hidden, and the export waits below until the
                    ' process ends.
                    proc.StartInfo.FileName = Environment.GetEnvironmentVariable("SystemRoot") & "\regedit.exe"
                    proc.StartInfo.Arguments = "/s /e " & ControlChars.Quote & Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites.reg" & ControlChars.Quote & " " & ControlChars.Quote & "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\MenuOrder\Favorites" & ControlChars.Quote
                    proc.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                Case Else
                    proc.StartInfo.FileName = Environment.GetEnvironmentVariable("SystemRoot") & "\system32\reg.exe"
                    proc.StartInfo.Arguments = "export " & ControlChars.Quote & "HKCU\Software\Microsoft\Windows\CurrentVersion\Explorer\MenuOrder\Favorites" & ControlChars.Quote & " " & ControlChars.Quote & Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites.reg" & ControlChars.Quote
                    proc.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
            End Select
            proc.Start()
            proc.WaitForExit()
            proc.Close()
            proc.Dispose()

            '------------------------------------------------------------------------------------------------------
            'エクスポートファイルの圧縮
            '------------------------------------------------------------------------------------------------------
            txtStatus.Text = txtStatus.Text & "  > 完了"
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            txtStatus.Text = txtStatus.Text & "   > お気に入りのデータを圧縮"
            Me.Refresh()
            ' A leftover IEFTEMP.lzh is removed first, so the archive is built new rather than
            ' added to an existing one.
            strExDirPath = Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP.lzh"
            '一時保存ファイルが存在する場合は削除
            If System.IO.File.Exists(strExDirPath) Then
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(strExDirPath, _
                                        Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                                        Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            End If
            ' Packs everything under IEFTEMP\: the Favorites folder, Favorites.reg and, when
            ' present, DirAttributes.lst. These are the same relative paths the import expects
            ' after extracting into IEFTEMP.
            strCommand = "a -d1 -n1 -jm0 " & ControlChars.Quote & Environment.GetEnvironmentVariable("Temp") & _
                                            "\IEFTEMP.lzh" & ControlChars.Quote & " " & ControlChars.Quote & _
                                            Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\" & ControlChars.Quote & " *.*"
            lngErrorCode = Unlha(0, strCommand, Nothing, Nothing)
            '圧縮処理が成功かどうか
            If lngErrorCode <> 0 Then
                Me.Cursor = System.Windows.Forms.Cursors.Default
                Exit Try
            End If
            strExDirPath = Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP.lzh"
            strTargetPath = strZipPath
            ' Overwrite True replaces an existing file at the chosen path. The SaveFileDialog has
            ' already asked about overwriting by default.
            Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(strExDirPath, strTargetPath, True)

            '------------------------------------------------------------------------------------------------------
            'エクスポート処理完了
            '------------------------------------------------------------------------------------------------------
            txtStatus.Text = txtStatus.Text & "  > 完了"
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            txtStatus.Text = txtStatus.Text & " >>> お気に入りのエクスポート処理が完了しました。"
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            Me.Refresh()

            Me.Cursor = System.Windows.Forms.Cursors.Default
            flgResult = True

        Catch ex As System.IO.IOException

            Dim entry As DictionaryEntry
            Dim errcount As Integer

            Me.Cursor = System.Windows.Forms.Cursors.Default

            If ex.Data.Count > 0 Then
                errcount = 0
                For Each entry In ex.Data
                    errcount += 1
                    MessageBox.Show(entry.Value & Environment.NewLine & Environment.NewLine & ControlChars.Quote & entry.Key & ControlChars.Quote, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                    If errcount >= 5 Then Exit For
                Next
            Else
                MessageBox.Show(ex.Message, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            Me.Cursor = System.Windows.Forms.Cursors.Default

            MessageBox.Show(ex.Message, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Try

        If flgResult = True Then
            strMsg = "お気に入りのエクスポート処理が完了しました。"
            MessageBox.Show(strMsg, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        Else
            strMsg = "お気に入りのエクスポート処理に失敗しました。処理を終了します。"
            MessageBox.Show(strMsg, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If

    End Sub

    ''' <summary>
    ''' Imports through the button. It works like fMain_Shown but picks the archive with a dialog
    ''' and confirms first. Afterwards the form stays open instead of closing.
    ''' </summary>
    Private Sub cmdImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdImport.Click

        Dim flgResult As Boolean
        Dim strMsg As String

        Try

            Dim ofd As System.Windows.Forms.OpenFileDialog
            Dim strZipPath As String
            Dim strFavoritesPath As String
            Dim strCommand As String
            Dim lngErrorCode As Integer
            Dim strExDirPath As String
            Dim strExFavoritesPath As String
            Dim strTargetPath As String
            Dim strFileName As String
            Dim strDirName As String
            Dim strDirectories() As String
            Dim strFiles() As String
            Dim dirInfo As System.IO.DirectoryInfo
            Dim fileInfo As System.IO.FileInfo
            Dim directories() As String
            Dim files() As String
            Dim IEname As String
            Dim fbname As String
            Dim objReader As System.IO.StreamReader
            Dim objWriter As System.IO.StreamWriter
            Dim retStr As String
            Dim findStr As String
            Dim replaceStr As String
            Dim enc As System.Text.Encoding
            Dim regKey As Microsoft.Win32.RegistryKey
            Dim proc As System.Diagnostics.Process
            Dim strErr As String = ""
            Dim lngBackupPath As Long
            Dim lngFavPath As Long

            flgResult = False

            '------------------------------------------------------------------------------------------------------
            'インポートファイルの読込ダイアログ表示
            '------------------------------------------------------------------------------------------------------
            ofd = New System.Windows.Forms.OpenFileDialog
            ofd.Filter = "IEお気に入りファイル (*.IEF)|*.IEF|すべてのファイル (*.*)|*.*"
            ' Cancelling the file dialog leaves the Sub with no message and nothing changed.
            If ofd.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If
            strZipPath = ofd.FileName
            ofd.Dispose()

            '------------------------------------------------------------------------------------------------------
            'インポート処理を続けるかどうかの確認
            '------------------------------------------------------------------------------------------------------
            strMsg = "お気に入りのインポート処理を実行しますか？" & Environment.NewLine & Environment.NewLine & _
                     "この処理を行なうと現在のお気に入りが選択されたお気に入りに全て書き換わります。" & Environment.NewLine & Environment.NewLine & _
                     "インポート処理を実行する場合は <はい> を、中止する場合は <いいえ> を選択してください。"

            ' Compares the DialogResult directly. Only Yes goes on, and No or closing the box
            ' exits silently.
            Select Case MessageBox.Show(strMsg, Application.ProductName, System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Information, System.Windows.Forms.MessageBoxDefaultButton.Button2)
                Case System.Windows.Forms.DialogResult.Yes
                    '何もしない
                Case Else
                    Exit Sub
            End Select

            Me.Cursor = System.Windows.Forms.Cursors.WaitCursor

            '------------------------------------------------------------------------------------------------------
            'インポート処理開始
            '------------------------------------------------------------------------------------------------------
            txtStatus.Text = Environment.NewLine
            txtStatus.Text = txtStatus.Text & " >>> お気に入りのインポート処理を開始しました。"
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            Me.Refresh()

            '------------------------------------------------------------------------------------------------------
            'お気に入りのフォルダ名を取得
            '------------------------------------------------------------------------------------------------------
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders", False)
            ' Reads the Favorites location as in fMain_Shown, with environment variables expanded
            ' and a missing value reported by the general Catch.
            strFavoritesPath = regKey.GetValue("Favorites").ToString
            regKey.Close()

            '------------------------------------------------------------------------------------------------------
            'お気に入り内のファイル名が260文字を超えているかどうかのチェック
            '------------------------------------------------------------------------------------------------------
            strErr = ""
            lngFavPath = strFavoritesPath.Length
            ' Same backup-length rule as the command-line import: 12 extra characters for
            ' "(yyyy-MM-dd)" after the Favorites root.
            lngBackupPath = (strFavoritesPath & "(yyyy-MM-dd)").Length
            strFiles = System.IO.Directory.GetFiles(strFavoritesPath, "*", System.IO.SearchOption.AllDirectories)
            For Each fileName In strFiles
                If (fileName.Length - lngFavPath + lngBackupPath) >= 260 Then
                    If strErr.Length > 0 Then
                        strErr = strErr & Environment.NewLine & Environment.NewLine
                    End If
                    strErr = strErr & fileName.Substring(lngFavPath + 1)
                End If
            Next
            If strErr.Length > 0 Then
                strMsg = "お気に入りのファイル名が長すぎます。以下のファイル名を修正してから再度実行してください。" & Environment.NewLine & Environment.NewLine & strErr
                If strMsg.Length > 1500 Then
                    strMsg = strMsg.Substring(0, 1500) & "..."
                End If
                MessageBox.Show(strMsg, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning)
                Me.Cursor = System.Windows.Forms.Cursors.Default
                ' Leaves with flgResult False, so the long-name warning is followed by the failure
                ' message. The form stays open.
                Exit Try
            End If

            '------------------------------------------------------------------------------------------------------
            'エクスポートファイルの解凍
            '------------------------------------------------------------------------------------------------------
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            txtStatus.Text = txtStatus.Text & "   > お気に入りのデータを解凍"
            Me.Refresh()
            strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP"
            '一時フォルダが存在する場合は削除
            If System.IO.Directory.Exists(strExDirPath) Then
                ' Clears the staging folder permanently, so only this archive's entries are there
                ' after the extraction.
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(strExDirPath, _
                                        Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                                        Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            End If

            strCommand = "e -d1 -n1 -y1 " & ControlChars.Quote & strZipPath & ControlChars.Quote & _
                    " " & ControlChars.Quote & System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\" & ControlChars.Quote & " *.*"
            ' A non-zero result skips every later step. Favorites has not been touched yet at this
            ' point.
            lngErrorCode = Unlha(0, strCommand, Nothing, Nothing)
            '解凍処理が成功かどうか
            If lngErrorCode <> 0 Then
                Me.Cursor = System.Windows.Forms.Cursors.Default
                Exit Try
            Else
                txtStatus.Text = txtStatus.Text & "  > 完了"
                txtStatus.Text = txtStatus.Text & Environment.NewLine
            End If

            '------------------------------------------------------------------------------------------------------
            'エクスポートフォルダの名称確認
            '------------------------------------------------------------------------------------------------------
            txtStatus.Text = txtStatus.Text & "   > お気に入りのファイルを復元"
            Me.Refresh()
            ' On major version 5, the archive's "Links" becomes "リンク". Version 6 and every later
            ' version rename the other way.
            Select Case Environment.OSVersion.Version.Major
                Case 5
                    IEname = "Links"
                    fbname = "リンク"
                Case 6
                    IEname = "リンク"
                    fbname = "Links"
                Case Else
                    IEname = "リンク"
                    fbname = "Links"
            End Select
            strExFavoritesPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites\" & IEname
            strTargetPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites\" & fbname
            If System.IO.Directory.Exists(strExFavoritesPath) Then
                If Not System.IO.Directory.Exists(strTargetPath) Then
                    ' The rename happens only if the archive lacks a folder under the local name
                    ' already.
                    Microsoft.VisualBasic.FileIO.FileSystem.RenameDirectory(strExFavoritesPath, fbname)
                End If
            End If

            '------------------------------------------------------------------------------------------------------
            'Windows 7 の場合、復元するお気に入りフォルダの名称変換
            '------------------------------------------------------------------------------------------------------
            strExFavoritesPath = "[HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\MenuOrder\Favorites\" & IEname & "]"
            strTargetPath = "[HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\MenuOrder\Favorites\" & fbname & "]"
            strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites.reg"
            If System.IO.File.Exists(strExDirPath) Then
                objReader = New System.IO.StreamReader(strExDirPath, System.Text.Encoding.Default)
                enc = objReader.CurrentEncoding
                retStr = objReader.ReadToEnd()
                objReader.Close()
                ' The exact bracketed header is swapped only when the file has no header under the
                ' new name.
                If retStr.IndexOf(strTargetPath) = -1 Then
                    retStr = retStr.Replace(strExFavoritesPath, strTargetPath)
                    objWriter = New System.IO.StreamWriter(strExDirPath, False, enc)
                    objWriter.Write(retStr)
                    objWriter.Close()
                End If
            End If

            '------------------------------------------------------------------------------------------------------
            'WindowsVista,7 の属性確認のためのリスト名称変更
            '------------------------------------------------------------------------------------------------------
            findStr = IEname & "|"
            replaceStr = fbname & "|"
            strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\DirAttributes.lst"
            If System.IO.File.Exists(strExDirPath) Then
                objReader = New System.IO.StreamReader(strExDirPath, System.Text.Encoding.Default)
                enc = objReader.CurrentEncoding
                retStr = objReader.ReadToEnd()
                objReader.Close()
                ' If any entry already uses the new name, the whole list is left as extracted.
                If retStr.IndexOf(replaceStr) = -1 Then
                    retStr = retStr.Replace(findStr, replaceStr)
                    objWriter = New System.IO.StreamWriter(strExDirPath, False, enc)
                    objWriter.Write(retStr)
                    objWriter.Close()
                End If
            End If

            '------------------------------------------------------------------------------------------------------
            'エクスポートファイルの移動
            '------------------------------------------------------------------------------------------------------
            strTargetPath = strFavoritesPath & "(" & System.DateTime.Today.ToString("yyyy-MM-dd") & ")"
            '移動先のディレクトリが存在するかどうか
            '無ければ作成
            Microsoft.VisualBasic.FileIO.FileSystem.CreateDirectory(strTargetPath)
            'お気に入り内のディレクトリを走査
            strDirectories = System.IO.Directory.GetDirectories(strFavoritesPath)
            ' Top-level folders only. The Links folder is copied and emptied, and all others are
            ' moved whole into the dated backup.
            For Each strDirName In strDirectories
                'リンクフォルダの移動とごみ箱移動
                If strDirName Like "*" & "\" & fbname Then
                    '移動フォルダの紐付け
                    dirInfo = New System.IO.DirectoryInfo(strDirName)
                    strExDirPath = strDirName
                    strTargetPath = strFavoritesPath & "(" & System.DateTime.Today.ToString("yyyy-MM-dd") & ")" & "\" & dirInfo.Name
                    ' The copy comes first, so the emptying below never loses data that is not
                    ' already in the backup.
                    Microsoft.VisualBasic.FileIO.FileSystem.CopyDirectory(strExDirPath, strTargetPath, True)
                    '移動元の紐付け解除
                    dirInfo = Nothing
                    'リンクフォルダの完全削除
                    directories = System.IO.Directory.GetDirectories(strDirName)
                    For Each directory In directories
                        ' Deletes each subfolder of the Links folder with everything inside,
                        ' permanently.
                        Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(directory, Microsoft.VisualBasic.FileIO.DeleteDirectoryOption.DeleteAllContents)
                    Next
                    '残ったファイルの完全削除
                    files = System.IO.Directory.GetFiles(strDirName)
                    For Each file In files
                        If Not (file Like "*" & "\" & "desktop.ini") Then
                            ' Every file but desktop.ini is deleted permanently, leaving the Links
                            ' folder and its desktop.ini in place.
                            Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(file)
                        End If
                    Next
                Else
                    '移動フォルダの紐付け
                    dirInfo = New System.IO.DirectoryInfo(strDirName)
                    strExDirPath = strDirName
                    strTargetPath = strFavoritesPath & "(" & System.DateTime.Today.ToString("yyyy-MM-dd") & ")" & "\" & dirInfo.Name
                    ' Moves the folder into the backup with overwrite True, so a same-day backup
                    ' folder of that name is merged.
                    Microsoft.VisualBasic.FileIO.FileSystem.MoveDirectory(strExDirPath, strTargetPath, True)
                    '移動元の紐付け解除
                    dirInfo = Nothing
                End If
            Next
            'お気に入り内のファイルを走査
            strFiles = System.IO.Directory.GetFiles(strFavoritesPath)
            For Each strFileName In strFiles
                If Not (strFileName Like "*" & "\" & "desktop.ini") Then
                    '移動ファイルの紐付け
                    fileInfo = New System.IO.FileInfo(strFileName)
                    strExDirPath = strFileName
                    strTargetPath = strFavoritesPath & "(" & System.DateTime.Today.ToString("yyyy-MM-dd") & ")" & "\" & fileInfo.Name
                    ' Top-level files other than desktop.ini move into the backup, replacing
                    ' same-named files there.
                    Microsoft.VisualBasic.FileIO.FileSystem.MoveFile(strExDirPath, strTargetPath, True)
                    '移動元の紐付け解除
                    fileInfo = Nothing
                End If
            Next

            '------------------------------------------------------------------------------------------------------
            'ダウンロードフォルダのdesktop.iniファイルの移動
            '------------------------------------------------------------------------------------------------------
            strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites\desktop.ini"
            If System.IO.File.Exists(strExDirPath) Then
                ' The archive's desktop.ini files are removed so that the merge below keeps the
                ' live ones.
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(strExDirPath, _
                                        Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                                        Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            End If
            strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites\" & fbname & "\desktop.ini"
            If System.IO.File.Exists(strExDirPath) Then
                Microsoft.VisualBasic.FileIO.FileSystem.DeleteFile(strExDirPath, _
                                        Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                                        Microsoft.VisualBasic.FileIO.RecycleOption.DeletePermanently)
            End If

            '------------------------------------------------------------------------------------------------------
            'フォルダの移動
            '------------------------------------------------------------------------------------------------------
            strExDirPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites"
            strTargetPath = strFavoritesPath
            ' Merges the extracted tree into the live Favorites with overwrite True.
            Microsoft.VisualBasic.FileIO.FileSystem.MoveDirectory(strExDirPath, strTargetPath, True)

            '------------------------------------------------------------------------------------------------------
            'Windows Vista,7 の場合、フォルダ属性の復元
            '------------------------------------------------------------------------------------------------------
            Try
                strTargetPath = System.Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\DirAttributes.lst"
                If (System.IO.File.Exists(strTargetPath)) Then
                    objReader = New System.IO.StreamReader(strTargetPath, System.Text.Encoding.Default)
                    While objReader.Peek() >= 0
                        strFileName = objReader.ReadLine
                        ' Normalizes the relative path and keeps only targets inside the Favorites
                        ' root.
                        strTargetPath = System.IO.Path.GetFullPath(strFavoritesPath & "\" & strFileName.Split("|")(0))
                        If (System.IO.Directory.Exists(strTargetPath)) And strTargetPath.StartsWith(System.IO.Path.GetFullPath(strFavoritesPath & "\")) Then
                            dirInfo = New System.IO.DirectoryInfo(strTargetPath)
                            ' Adds the stored flags with Or. Existing flags stay, and a bad number
                            ' stops reading at the inner Catch.
                            dirInfo.Attributes = dirInfo.Attributes Or CInt(strFileName.Split("|")(1))
                            dirInfo = Nothing
                        End If
                    End While
                    objReader.Close()
                End If

            Catch ex As Exception
                MessageBox.Show(ex.Message, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End Try

            '------------------------------------------------------------------------------------------------------
            'レジストリからお気に入りの順序情報をインポート
            '------------------------------------------------------------------------------------------------------
            txtStatus.Text = txtStatus.Text & "  > 完了"
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            txtStatus.Text = txtStatus.Text & "   > お気に入りの並び順を復元"
            Me.Refresh()
            ' The file must exist and every key in it must lie under MenuOrder\Favorites, or the
            ' registry is left unchanged.
            If IsFavoritesOrderRegFile(Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites.reg") Then
                proc = New System.Diagnostics.Process
                Select Case Environment.OSVersion.Version.Major
                    Case 5
                        proc.StartInfo.FileName = Environment.GetEnvironmentVariable("SystemRoot") & "\regedit.exe"
                        proc.StartInfo.Arguments = "/s /i " & ControlChars.Quote & Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites.reg" & ControlChars.Quote
                        proc.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                    Case Else
                        proc.StartInfo.FileName = Environment.GetEnvironmentVariable("SystemRoot") & "\system32\reg.exe"
                        proc.StartInfo.Arguments = "import " & ControlChars.Quote & Environment.GetEnvironmentVariable("Temp") & "\IEFTEMP\Favorites.reg" & ControlChars.Quote
                        proc.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
                End Select
                proc.Start()
                ' Blocks until the registry import process exits, before the backup is recycled.
                proc.WaitForExit()
                proc.Close()
                proc.Dispose()
            End If

            '------------------------------------------------------------------------------------------------------
            '古いお気に入りの退避
            '------------------------------------------------------------------------------------------------------
            txtStatus.Text = txtStatus.Text & "  > 完了"
            txtStatus.Text = txtStatus.Text & Environment.NewLine

            txtStatus.Text = txtStatus.Text & "   > インポート処理前のお気に入りをごみ箱へ移動"
            Me.Refresh()
            strTargetPath = strFavoritesPath & "(" & System.DateTime.Today.ToString("yyyy-MM-dd") & ")"
            ' Recycles the dated backup, which also holds anything from an earlier same-day run.
            Microsoft.VisualBasic.FileIO.FileSystem.DeleteDirectory(strTargetPath, _
                                    Microsoft.VisualBasic.FileIO.UIOption.OnlyErrorDialogs, _
                                    Microsoft.VisualBasic.FileIO.RecycleOption.SendToRecycleBin)

            '------------------------------------------------------------------------------------------------------
            'インポート処理完了
            '------------------------------------------------------------------------------------------------------
            txtStatus.Text = txtStatus.Text & "  > 完了"
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            txtStatus.Text = txtStatus.Text & " >>> お気に入りのインポート処理が完了しました。"
            txtStatus.Text = txtStatus.Text & Environment.NewLine
            Me.Refresh()

            Me.Cursor = System.Windows.Forms.Cursors.Default
            ' Reached only when every step ran. It selects the success message below.
            flgResult = True

        Catch ex As System.IO.IOException

            Dim entry As DictionaryEntry
            Dim errcount As Integer

            Me.Cursor = System.Windows.Forms.Cursors.Default

            If ex.Data.Count > 0 Then
                errcount = 0
                ' Shows at most five per-file errors from the IOException's Data, each with its
                ' path in quotes.
                For Each entry In ex.Data
                    errcount += 1
                    MessageBox.Show(entry.Value & Environment.NewLine & Environment.NewLine & ControlChars.Quote & entry.Key & ControlChars.Quote, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                    If errcount >= 5 Then Exit For
                Next
            Else
                MessageBox.Show(ex.Message, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End If

        Catch ex As Exception
            Me.Cursor = System.Windows.Forms.Cursors.Default

            MessageBox.Show(ex.Message, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Try

        ' One closing message in every case. Unlike fMain_Shown, the form is not closed.
        If flgResult = True Then
            strMsg = "お気に入りのインポート処理が完了しました。"
            MessageBox.Show(strMsg, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
        Else
            strMsg = "お気に入りのインポート処理に失敗しました。処理を終了します。"
            MessageBox.Show(strMsg, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End If


    End Sub

    '並び順ファイルがお気に入りの順序情報のキーだけを含むかどうか
    Private Function IsFavoritesOrderRegFile(ByVal strRegPath As String) As Boolean

        ' Returns True only for an existing file in which every bracketed key header, with any
        ' leading "-" removed, equals this root or lies under it. Lines that are not headers, such
        ' as values and comments, are not checked. A file with no headers at all returns True, and
        ' a missing file returns False.
        Const strRootKey As String = "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Explorer\MenuOrder\Favorites"

        If Not System.IO.File.Exists(strRegPath) Then
            Return False
        End If

        Using objReader As New System.IO.StreamReader(strRegPath, System.Text.Encoding.Default)
            ' Peek returns -1 at the end of the file, so the loop reads every line. Each line is
            ' trimmed, so indented headers are still recognized.
            While objReader.Peek() >= 0
                Dim strLine As String = objReader.ReadLine().Trim()
                If strLine.StartsWith("[", StringComparison.Ordinal) Then
                    Dim intEnd As Integer = strLine.LastIndexOf("]"c)
                    ' The line starts with "[", so LastIndexOf cannot return 0. A result below 1
                    ' means no closing bracket, and a malformed header rejects the whole file.
                    If intEnd < 1 Then
                        Return False
                    End If
                    ' Takes the text between the first "[" and the last "]". For
                    ' "[HKEY_CURRENT_USER\...\Favorites\Links]" this is the key path without
                    ' brackets.
                    Dim strKey As String = strLine.Substring(1, intEnd - 1)
                    ' In .reg syntax a leading "-" asks for the key to be deleted. Stripping it
                    ' makes deletion lines pass the same root check, so they cannot reach keys
                    ' elsewhere.
                    If strKey.StartsWith("-", StringComparison.Ordinal) Then
                        strKey = strKey.Substring(1)
                    End If
                    ' The comparison ignores case. Requiring the "\" after the root accepts
                    ' "...\Favorites\Links" but rejects a sibling such as "...\FavoritesX".
                    If Not (String.Equals(strKey, strRootKey, StringComparison.OrdinalIgnoreCase) OrElse _
                            strKey.StartsWith(strRootKey & "\", StringComparison.OrdinalIgnoreCase)) Then
                        Return False
                    End If
                End If
            End While
        End Using

        ' Reached only when no header failed the checks.
        Return True

    End Function

    ''' <summary>
    ''' Opens ReadMe.txt from the program's own folder with whatever program Windows associates with
    ''' .txt files. A missing file or a missing association shows an error box instead.
    ''' </summary>
    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click

        Try
            System.Diagnostics.Process.Start(Application.StartupPath & "\ReadMe.txt")

        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
        End Try

    End Sub

End Class
