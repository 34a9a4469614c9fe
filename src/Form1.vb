Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization
''' <summary>
''' Windows form that updates town map data in one of two ways: by copying folders from another
''' drive, or by signing in to a cloud service and downloading one zip archive per town and data
''' type. Cloud downloads run asynchronously through WebClient events raised on the UI thread. They
''' share the ActiveDownloads list, which is capped at MaxConcurrentDownloads, and the two "download
''' all" queues advance from each completion handler.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' One in-flight download of one data type for one map item. Each task gets its own WebClient,
    ''' and the progress and completion handlers find the task again by comparing the event sender
    ''' with Downloader, so a client must never be shared between tasks. RemoveDownloadTask detaches
    ''' the handlers and disposes the client.
    ''' </summary>
    Private Class CloudDownloadTask
        Public ReadOnly Item As CloudMapItem
        Public ReadOnly TypeName As String
        Public ReadOnly ColumnIndex As Integer
        Public ReadOnly TargetDir As String
        Public ReadOnly DownloadUrl As String
        Public ReadOnly ZipPath As String
        ''' <summary>
        ''' Date text in yyyy-MM-dd form taken from the server's Last-Modified header before the
        ''' download started. It is written to the local version file after a successful install;
        ''' when it is empty, no version file is written.
        ''' </summary>
        Public ReadOnly RemoteLastModifiedDate As String
        Public ReadOnly Downloader As WebClient
        ''' <summary>
        ''' Last percentage the client reported, from 0 to 100. UpdateOverallProgress averages it
        ''' across active tasks, and the progress handler ignores repeats of the same value.
        ''' </summary>
        Public Progress As Integer

        Public Sub New(newItem As CloudMapItem, newTypeName As String, newColumnIndex As Integer, newTargetDir As String, newDownloadUrl As String, newZipPath As String, Optional newRemoteLastModifiedDate As String = "")
            Me.Item = newItem
            Me.TypeName = newTypeName
            Me.ColumnIndex = newColumnIndex
            Me.TargetDir = newTargetDir
            Me.DownloadUrl = newDownloadUrl
            Me.ZipPath = newZipPath
            Me.RemoteLastModifiedDate = newRemoteLastModifiedDate
            Me.Progress = 0
            Me.Downloader = New WebClient()
        End Sub
    End Class
    ''' <summary>
    ''' One entry of the account's access list. DisplayName is expected as "City-Town", and the
    ''' split parts become the local target folders. The button text and color fields remember each
    ''' button column's idle state so it can be restored when no download is running.
    ''' </summary>
    Private Class CloudMapItem
        Public ReadOnly DisplayName As String
        Public ReadOnly Version As String
        Public ReadOnly DataUrl As String
        Public ReadOnly CityName As String
        Public ReadOnly TownName As String
        Public Progress As Integer
        Public Status As String
        Public ListViewItem As ListViewItem
        ''' <summary>
        ''' Idle labels and colors for the two download buttons. SetDownloadButtonState replaces
        ''' them after a version check, and ResetDownloadSubItem restores whatever is stored here
        ''' after a cancel or failure.
        ''' </summary>
        Public AirPhotoButtonText As String = CloudAirPhotoTypeName
        Public AirPhotoButtonForeColor As Color = Color.Black
        Public LandButtonText As String = CloudLandTypeName
        Public LandButtonForeColor As Color = Color.Black

        Public Sub New(itemDisplayName As String, itemVersion As String, itemDataUrl As String)
            Me.DisplayName = itemDisplayName
            Me.Version = itemVersion
            Me.DataUrl = NormalizeUrl(itemDataUrl)

            ' Only the first two parts are used: "CityA-TownB-X" gives CityA and TownB. A name
            ' without '-' becomes the city with an empty town, so its target folders sit one level
            ' higher, directly under the city folder.
            Dim parts As String() = itemDisplayName.Split("-"c)
            If parts.Length >= 2 Then
                Me.CityName = parts(0)
                Me.TownName = parts(1)
            Else
                Me.CityName = itemDisplayName
                Me.TownName = ""
            End If
        End Sub

        Public Function GetDownloadUrl(remoteFolder As String) As String
            Dim url As String = DataUrl
            If Not url.EndsWith("/") Then url &= "/"
            If Not url.EndsWith("/" & remoteFolder & "/", StringComparison.OrdinalIgnoreCase) Then
                url &= remoteFolder & "/"
            End If

            ' EscapeDataString percent-encodes the file name, so spaces and non-ASCII characters
            ' in DisplayName are sent as UTF-8 escapes. Version is appended as it stands.
            Return url & Version & "/" & Uri.EscapeDataString(DisplayName & ".zip")
        End Function

        Private Shared Function NormalizeUrl(value As String) As String
            Dim url As String = (If(value, "")).Trim().Replace("\"c, "/"c)
            If url.StartsWith("https:/", StringComparison.OrdinalIgnoreCase) AndAlso Not url.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
                url = "https://" & url.Substring("https:/".Length)
            ElseIf url.StartsWith("http:/", StringComparison.OrdinalIgnoreCase) AndAlso Not url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) Then
                url = "http://" & url.Substring("http:/".Length)
            End If
            Return url
        End Function
    End Class
    Const DefaultAuthApiUrl As String = "https://www.mapservice.example/AuthApi.ashx"
    ''' <summary>
    ''' Upper limit on ActiveDownloads across both data types. A manual click beyond it gets a
    ''' message, while the queue starters return and wait for the next completion to free a slot.
    ''' </summary>
    Const MaxConcurrentDownloads As Integer = 3
    ''' <summary>
    ''' Positions of the two per-row button columns. They must match the order in which
    ''' SetupCloudListView adds columns, because mouse handling, drawing and button state all branch
    ''' on these numbers.
    ''' </summary>
    Const CloudAirPhotoColumnIndex As Integer = 3
    Const CloudLandColumnIndex As Integer = 4
    ''' <summary>
    ''' These labels double as task type keys. FindActiveTask and the cancel loops compare TypeName
    ''' with them, and button texts are built by appending "(無)" for missing, "(新)" for newer, or
    ''' "(ok)" for done.
    ''' </summary>
    Const CloudAirPhotoTypeName As String = "航照"
    Const CloudLandTypeName As String = "地籍"
    ''' <summary>
    ''' Row height is set through a 1-pixel-wide image list, because ListView has no direct
    ''' row-height property.
    ''' </summary>
    Const ListViewRowHeight As Integer = 36
    Const DownloadButtonVerticalPadding As Integer = 2
    ''' <summary>
    ''' Text files holding the date of the last installed archive. The land file sits in the town
    ''' folder itself, and the air photo file sits in the town's AirPhoto subfolder.
    ''' </summary>
    Const AirPhotoVersionFileName As String = "version.txt"
    Const LandVersionFileName As String = "land_version.txt"
    ''' <summary>
    ''' Path relative to the user's Documents folder. The file holds the remembered account as bytes
    ''' protected with ProtectedData.
    ''' </summary>
    Const RememberAccountRelativePath As String = "Common Files\Macrovision\SafeCast\Product Licenses\dataupdateID.dat"
    Private ReadOnly ListViewHeaderBackColor As Color = Color.FromArgb(240, 240, 240)
    Private ReadOnly CloudItems As New List(Of CloudMapItem)
    Private ReadOnly ActiveDownloads As New List(Of CloudDownloadTask)
    ''' <summary>
    ''' Rows waiting their turn in a "download all" run. The run starter dequeues them one at a time
    ''' as slots free up, and cancelling a run clears the queue.
    ''' </summary>
    Private ReadOnly PendingAirPhotoDownloadItems As New Queue(Of ListViewItem)
    Private ReadOnly PendingLandDownloadItems As New Queue(Of ListViewItem)
    ''' <summary>
    ''' One lock object per full target path, so two archives never unpack into the same folder at
    ''' once. Keys compare case-insensitively, like Windows paths, and ExtractLocksSync guards the
    ''' dictionary itself.
    ''' </summary>
    Private ReadOnly ExtractLocks As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly ExtractLocksSync As New Object()
    ''' <summary>
    ''' The button cell under the mouse pointer, drawn in the flat style. A column index of -1 means
    ''' no button cell is hovered.
    ''' </summary>
    Private HoveredDownloadItem As ListViewItem
    Private HoveredDownloadColumnIndex As Integer = -1
    ''' <summary>
    ''' Set while LoadRememberedAccount changes the checkbox, so that its CheckedChanged handler
    ''' does not clear the fields and delete the saved file.
    ''' </summary>
    Private IsLoadingRememberedAccount As Boolean = False
    ''' <summary>
    ''' True while a "download all" run is active. It draws the header text red, makes the next
    ''' header click cancel the run, and gates the counters updated in CloudDownloadFileCompleted.
    ''' </summary>
    Private IsProcessingAllAirPhotoDownloads As Boolean = False
    Private IsProcessingAllLandDownloads As Boolean = False
    Private IsCloudLoggedIn As Boolean = False
    ''' <summary>
    ''' Totals shown in a run's summary message. They are reset when a run starts and incremented
    ''' per finished, failed, cancelled or skipped row.
    ''' </summary>
    Private AirPhotoDownloadedTownCount As Integer = 0
    Private AirPhotoNotDownloadedCount As Integer = 0
    Private LandDownloadedTownCount As Integer = 0
    Private LandNotDownloadedCount As Integer = 0
    ''' <summary>
    ''' Root of the drive that disk copies read from, such as "D:\". Paths are formed by plain
    ''' concatenation, so it has to end with a separator, which GetPathRoot and the drive list
    ''' entries do.
    ''' </summary>
    Private dirName_source As String
    Private chkOK As Boolean
    ''' <summary>
    ''' Set by the exit button. The copy loops check it after each file and leave btnOK_Click at
    ''' once.
    ''' </summary>
    Private chkExit As Boolean = False

    ''' <summary>
    ''' Disk mode starts with the root of the running executable as the source, lets a drive chosen
    ''' in cbSourceRoot override it, and then picks a target drive different from the source.
    ''' </summary>
    Private Sub rbUpdateByDisk_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rbUpdateByDisk.CheckedChanged
        Dim appPath As String

        appPath = Process.GetCurrentProcess.MainModule.FileName
        dirName_source = System.IO.Path.GetPathRoot(appPath) ' 設定為地圖資料來源目錄 (磁片機代號）
        If cbSourceRoot.SelectedItem IsNot Nothing Then dirName_source = cbSourceRoot.SelectedItem.ToString() ' 已選取的來源磁碟優先

        If rbUpdateByDisk.Checked Then
            SelectDiskTargetRoot()
            UpdateTargetDiskLabel()
        End If
    End Sub

    ''' <summary>
    ''' Fills both drive lists with every logical drive that holds the map-data folder, then selects
    ''' a source drive. The drive of the current working directory is preferred; otherwise the first
    ''' listed drive is used.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cbAllRoot.Items.Clear()
        cbSourceRoot.Items.Clear()

        Dim fromDriveSelected As Boolean = False
        Dim currentRoot As String = System.IO.Path.GetPathRoot(System.Environment.CurrentDirectory) ' 執行程式所在磁碟機代號
        Dim allDrives As String() = System.IO.Directory.GetLogicalDrives() ' 取得所有連線的實體或實體碟區

        For Each allRoot As String In allDrives
            If System.IO.Directory.Exists(allRoot & "Renvaria\") Then
                cbAllRoot.Items.Add(allRoot) '把所有含有Renvaria資料夾的磁片機代號加入combobox
                cbSourceRoot.Items.Add(allRoot) '把所有含有Renvaria資料夾的磁片機代號加入combobox
            End If
        Next

        ' Compares the working-directory root with each listed root. Roots are unique, so at most
        ' one matches even though the loop does not stop early.
        For i As Integer = 0 To cbSourceRoot.Items.Count - 1
            If currentRoot = cbSourceRoot.Items.Item(i) Then
                SafeSetComboBoxSelectedIndex(cbSourceRoot, i) ' 找到比對的目錄 Renvaria,就選取
                fromDriveSelected = True ' 已經選擇完畢
            End If
        Next

        If fromDriveSelected = False AndAlso cbSourceRoot.Items.Count > 0 Then
            SafeSetComboBoxSelectedIndex(cbSourceRoot, 0)
        End If

        ' In cloud mode the last listed drive becomes the target; in disk mode the target is a
        ' drive other than the source.
        If rbUpdataByFTP.Checked Then
            SelectLastTargetRoot()
        Else
            SelectDiskTargetRoot()
        End If

        ' With no candidate drive, the source falls back to the current drive and the user is
        ' warned, while both lists stay empty.
        If cbSourceRoot.Items.Count = 0 Then
            dirName_source = currentRoot ' 設定為地圖資料來源目錄 (磁片機代號） 
            MsgBox("找不到包含 Renvaria 資料夾的磁碟。" & vbCrLf &
                   "請確認圖資是否已正確安裝。", vbOKOnly, "提醒")
        ElseIf cbSourceRoot.SelectedItem IsNot Nothing Then
            dirName_source = cbSourceRoot.SelectedItem.ToString()
        Else
            dirName_source = currentRoot
        End If

        TextBox2.PasswordChar = "*"
        ' Must run before any cloud list is loaded, because LoadCloudItems adds subitems in the
        ' column order created here.
        SetupCloudListView()
        LoadRememberedAccount()
    End Sub
    ''' <summary>
    ''' Creates the five columns at width 0 and then sizes them from the client width. OwnerDraw
    ''' hands painting to the DrawColumnHeader, DrawItem and DrawSubItem handlers, which draw the
    ''' two button columns and their headers as buttons.
    ''' </summary>
    Private Sub SetupCloudListView()
        ListView1.Clear()
        ListView1.View = View.Details
        ListView1.FullRowSelect = True
        ListView1.GridLines = True
        ListView1.HideSelection = False
        ListView1.OwnerDraw = True
        ' Double buffering reduces flicker, because button cells are invalidated on every progress
        ' step and hover change.
        EnableListViewDoubleBuffer(ListView1)
        UpdateTargetDiskLabel()
        ListView1.Columns.Add("圖資名稱", 0)
        ListView1.Columns.Add("地圖版本", 0)
        ListView1.Columns.Add("狀態", 0)
        ListView1.Columns.Add("航照下載(全)", 0)
        ListView1.Columns.Add("地籍下載(全)", 0)
        ConfigureListViewRowHeight()
        AdjustListViewColumnWidths()
    End Sub

    ''' <summary>
    ''' Disposes any earlier image list before replacing it. The images are never drawn; their
    ''' height alone sets the row height to ListViewRowHeight.
    ''' </summary>
    Private Sub ConfigureListViewRowHeight()
        If ListView1.SmallImageList IsNot Nothing Then
            ListView1.SmallImageList.Dispose()
        End If

        Dim rowImages As New ImageList()
        rowImages.ImageSize = New Size(1, ListViewRowHeight)
        ListView1.SmallImageList = rowImages
    End Sub

    ''' <summary>
    ''' Splits the client width into fixed shares of 26%, 15%, 14% and 22.5%, and gives the
    ''' remainder to the last column so rounding never leaves a gap. Example: a width of 800 gives
    ''' 208, 120, 112, 180 and 180.
    ''' </summary>
    Private Sub AdjustListViewColumnWidths()
        ' Resize can fire before the columns exist or while the control has no width, so both
        ' cases return without changes.
        If ListView1.Columns.Count < 5 Then Return

        Dim totalWidth As Integer = ListView1.ClientSize.Width
        If totalWidth <= 0 Then Return

        Dim firstWidth As Integer = CInt(totalWidth * 0.26)
        Dim secondWidth As Integer = CInt(totalWidth * 0.15)
        Dim thirdWidth As Integer = CInt(totalWidth * 0.14)
        Dim fourthWidth As Integer = CInt(totalWidth * 0.225)
        Dim fifthWidth As Integer = totalWidth - firstWidth - secondWidth - thirdWidth - fourthWidth

        ListView1.BeginUpdate()
        Try
            ListView1.Columns(0).Width = firstWidth
            ListView1.Columns(1).Width = secondWidth
            ListView1.Columns(2).Width = thirdWidth
            ListView1.Columns(3).Width = fourthWidth
            ListView1.Columns(4).Width = fifthWidth
        Finally
            ListView1.EndUpdate()
        End Try
    End Sub

    Private Sub ListView1_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles ListView1.Resize
        AdjustListViewColumnWidths()
    End Sub

    ''' <summary>
    ''' Ignores an empty list or an out-of-range index instead of letting SelectedIndex throw, so
    ''' callers can pass Count - 1 on an empty list.
    ''' </summary>
    Private Sub SafeSetComboBoxSelectedIndex(ByVal comboBox As ComboBox, ByVal index As Integer)
        If comboBox Is Nothing OrElse comboBox.Items.Count = 0 Then Return
        If index < 0 OrElse index >= comboBox.Items.Count Then Return
        comboBox.SelectedIndex = index
    End Sub

    Private Sub SelectLastTargetRoot()
        SafeSetComboBoxSelectedIndex(cbAllRoot, cbAllRoot.Items.Count - 1)
    End Sub

    ''' <summary>
    ''' Chooses a target drive other than the selected source. The loop does not stop at a match, so
    ''' the last non-source drive wins. With one candidate drive, that drive is selected even when
    ''' it is also the source.
    ''' </summary>
    Private Sub SelectDiskTargetRoot()
        Dim diskSelected As Boolean = False

        If cbAllRoot.Items.Count > 1 Then
            For i As Integer = 0 To cbAllRoot.Items.Count - 1
                ' Each change of selection raises cbAllRoot_SelectedIndexChanged, which reloads
                ' the city list for that drive.
                If cbSourceRoot.SelectedItem Is Nothing OrElse cbSourceRoot.SelectedItem <> cbAllRoot.Items(i) Then
                    SafeSetComboBoxSelectedIndex(cbAllRoot, i)
                    diskSelected = True
                End If
            Next
        End If

        If diskSelected = False AndAlso cbAllRoot.Items.Count > 0 Then
            SafeSetComboBoxSelectedIndex(cbAllRoot, 0)
        End If
    End Sub

    ''' <summary>
    ''' Shows the selected target root, or the last listed drive when nothing is selected, or an
    ''' empty target when the list is empty.
    ''' </summary>
    Private Sub UpdateTargetDiskLabel()
        If cbAllRoot.SelectedItem IsNot Nothing Then
            Label7.Text = "目標 : " & cbAllRoot.SelectedItem.ToString()
        ElseIf cbAllRoot.Items.Count > 0 Then
            Label7.Text = "目標 : " & cbAllRoot.Items(cbAllRoot.Items.Count - 1).ToString()
        Else
            Label7.Text = "目標 : "
        End If
    End Sub

    ''' <summary>
    ''' Disk-mode copy for one town, or for every town in cbTown when no town is chosen. For each
    ''' town it replaces the target's top-level files in the town folder and, when ticked, in the
    ''' AirPhoto and OtherMap subfolders with the source's files. chkOK becomes False when the
    ''' source lacks the folders, and then nothing is copied.
    ''' </summary>
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        chkOK = True
        ' Compares root strings, for example "D:\" with "D:\".
        If (dirName_source = cbAllRoot.SelectedItem.ToString) Then
            MsgBox("資料來源目錄與目標資料目錄不能相同", vbOKOnly, "錯誤")
            Exit Sub
        End If
        ' Rejects only when neither a city nor a town is selected. A city without a town continues
        ' to the all-towns branch.
        If (cbCity.SelectedItem Is Nothing And cbTown.SelectedItem Is Nothing) Then
            MsgBox("資料來源目錄與目標資料目錄尚未選取,請重新選取!!", vbOKOnly, "錯誤")
            Exit Sub
        End If
        If (chkLandMap.Checked = False And chkAirPhoto.Checked = False And chkOtherMap.Checked = False) Then
            MsgBox("您尚未選取要更新的圖資,請重新選取!!", vbOKOnly, "錯誤")
            Exit Sub
        End If
        If chkLandMap.Checked = False And chkOtherMap.Checked = False And chkAirPhoto.Checked = False Then chkOK = False

        If Not System.IO.Directory.Exists(dirName_source & "Renvaria\LandMap\") Then chkOK = False
        ' A selected town that is missing on the source drive stops the whole update.
        If cbTown.SelectedItem IsNot Nothing AndAlso Not System.IO.Directory.Exists(dirName_source & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & cbTown.SelectedItem.ToString & "\") Then chkOK = False ' 來源磁碟沒有此鄉鎮市

        Dim CopyAllCity As Boolean = False

        ' No town selected means every entry currently in cbTown is processed.
        If cbCity.SelectedItem.ToString <> "" And cbTown.SelectedItem Is Nothing Then
            CopyAllCity = True
        End If

        If chkOK Then
            Dim CityMapPath, AirPhotoPath, OtherMapPath, SourceMapPath, SourceAirPhotoPath, SourceOtherMapPath As String
            If CopyAllCity Then
                ' Target and source paths for each town are built from the same city and town
                ' names and differ only in the drive root.
                For i As Integer = 0 To cbTown.Items.Count - 1
                    If chkExit Then Exit Sub
                    Label4.Text = i + 1 & "/" & cbTown.Items.Count & "   " & cbTown.Items(i).ToString & "資料更新中..."
                    Dim TownStr As String = cbTown.Items(i).ToString

                    CityMapPath = cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & TownStr & "\"
                    AirPhotoPath = cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & TownStr & "\AirPhoto\"
                    OtherMapPath = cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & TownStr & "\OtherMap\"

                    SourceMapPath = dirName_source & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & TownStr & "\"
                    SourceAirPhotoPath = dirName_source & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & TownStr & "\AirPhoto\"
                    SourceOtherMapPath = dirName_source & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & TownStr & "\OtherMap\"
                    ' In this branch, towns missing on the source are skipped without a message.
                    If Not Directory.Exists(SourceMapPath) Then Continue For ' 來源磁碟沒有此鄉鎮市

                    ' Land files: existing files in the target town folder are deleted first, then
                    ' each source file is copied. Subfolders are left alone, because GetFiles
                    ' lists only the top-level files.
                    If chkLandMap.Checked = True Then
                        If Directory.Exists(CityMapPath) = False Then
                            If chkCreateDir.Checked Then
                                System.IO.Directory.CreateDirectory(CityMapPath)
                            End If
                        End If
                        ProgressBar1.Minimum = 0
                        ' The bar is rescaled for each folder, so it restarts for every folder and
                        ' every town.
                        ProgressBar1.Maximum = System.IO.Directory.GetFiles(SourceMapPath).Length
                        Dim k As Integer = 0
                        ' Deleting first matters because CopyFile calls File.Copy without
                        ' overwrite, which throws when the destination already exists.
                        For Each fi As String In System.IO.Directory.GetFiles(CityMapPath)
                            DeleteFile(fi)
                        Next
                        For Each fi As String In System.IO.Directory.GetFiles(SourceMapPath)
                            ' The target path is the source file path with its drive root replaced
                            ' by the target root. Example: with source "D:\" and target "E:\",
                            ' "D:\m\LandMap\C\T\a.shp" becomes "E:\m\LandMap\C\T\a.shp".
                            Dim Update_Path As String = fi.Replace(System.IO.Path.GetPathRoot(SourceMapPath), cbAllRoot.SelectedItem.ToString)
                            CopyFile(fi, Update_Path)
                            k += 1
                            ProgressBar1.Value = k
                            If chkExit Then Exit Sub
                        Next
                    End If
                    ' Air photo files are processed only when the source has the folder and the
                    ' target either has it or folder creation is allowed.
                    If chkAirPhoto.Checked = True AndAlso Directory.Exists(SourceAirPhotoPath) AndAlso (chkCreateDir.Checked OrElse Directory.Exists(AirPhotoPath)) Then
                        If Directory.Exists(AirPhotoPath) = False Then
                            If chkCreateDir.Checked Then
                                System.IO.Directory.CreateDirectory(AirPhotoPath)
                            End If
                        End If
                        ProgressBar1.Minimum = 0
                        ProgressBar1.Maximum = System.IO.Directory.GetFiles(SourceAirPhotoPath).Length
                        Dim k As Integer = 0
                        For Each fi As String In System.IO.Directory.GetFiles(AirPhotoPath)
                            DeleteFile(fi)
                        Next
                        For Each fi As String In System.IO.Directory.GetFiles(SourceAirPhotoPath)
                            Dim Update_Path As String = fi.Replace(System.IO.Path.GetPathRoot(fi), cbAllRoot.SelectedItem.ToString)
                            CopyFile(fi, Update_Path)
                            k += 1
                            ProgressBar1.Value = k
                            If chkExit Then Exit Sub
                        Next
                    End If

                    ' Other-map files follow the same rule as air photos: the source folder must
                    ' exist, and the target folder must exist or be creatable.
                    If chkOtherMap.Checked = True AndAlso Directory.Exists(SourceOtherMapPath) AndAlso (chkCreateDir.Checked OrElse Directory.Exists(OtherMapPath)) Then
                        If Directory.Exists(OtherMapPath) = False Then
                            If chkCreateDir.Checked Then
                                System.IO.Directory.CreateDirectory(OtherMapPath)
                            End If
                        End If
                        ProgressBar1.Minimum = 0
                        ProgressBar1.Maximum = System.IO.Directory.GetFiles(SourceOtherMapPath).Length
                        Dim k As Integer = 0
                        For Each fi As String In System.IO.Directory.GetFiles(OtherMapPath)
                            DeleteFile(fi)
                        Next
                        For Each fi As String In System.IO.Directory.GetFiles(SourceOtherMapPath)
                            Dim Update_Path As String = fi.Replace(System.IO.Path.GetPathRoot(fi), cbAllRoot.SelectedItem.ToString)
                            CopyFile(fi, Update_Path)
                            k += 1
                            ProgressBar1.Value = k
                            If chkExit Then Exit Sub
                        Next
                    End If
                Next
                Label4.Text = "更新完畢!"
            Else ' 指定某一個鄉鎮市的更新
                Label4.Text = cbTown.SelectedItem.ToString & "資料更新中..."


                CityMapPath = cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & cbTown.SelectedItem.ToString & "\"
                AirPhotoPath = cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & cbTown.SelectedItem.ToString & "\AirPhoto\"
                OtherMapPath = cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & cbTown.SelectedItem.ToString & "\OtherMap\"


                SourceMapPath = dirName_source & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & cbTown.SelectedItem.ToString & "\"
                SourceAirPhotoPath = dirName_source & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & cbTown.SelectedItem.ToString & "\AirPhoto\"
                SourceOtherMapPath = dirName_source & "Renvaria\LandMap\" & cbCity.SelectedItem.ToString & "\" & cbTown.SelectedItem.ToString & "\OtherMap\"
                If chkLandMap.Checked = True Then
                    If Directory.Exists(CityMapPath) = False Then
                        If chkCreateDir.Checked Then
                            System.IO.Directory.CreateDirectory(CityMapPath)
                        End If

                    End If
                    ProgressBar1.Minimum = 0
                    ProgressBar1.Maximum = System.IO.Directory.GetFiles(SourceMapPath).Length
                    Dim k As Integer = 0
                    For Each fi As String In System.IO.Directory.GetFiles(CityMapPath)
                        DeleteFile(fi)
                    Next
                    For Each fi As String In System.IO.Directory.GetFiles(SourceMapPath)
                        Dim Update_Path As String = fi.Replace(System.IO.Path.GetPathRoot(SourceMapPath), cbAllRoot.SelectedItem.ToString)
                        CopyFile(fi, Update_Path)
                        k += 1
                        ProgressBar1.Value = k
                        If chkExit Then Exit Sub
                    Next
                End If
                If chkAirPhoto.Checked = True AndAlso Directory.Exists(SourceAirPhotoPath) AndAlso (chkCreateDir.Checked OrElse Directory.Exists(AirPhotoPath)) Then
                    If Directory.Exists(AirPhotoPath) = False Then
                        If chkCreateDir.Checked Then
                            System.IO.Directory.CreateDirectory(AirPhotoPath)
                        End If
                    End If
                    ProgressBar1.Minimum = 0
                    ProgressBar1.Maximum = System.IO.Directory.GetFiles(SourceAirPhotoPath).Length
                    Dim k As Integer = 0
                    For Each fi As String In System.IO.Directory.GetFiles(AirPhotoPath)
                        DeleteFile(fi)
                    Next
                    For Each fi As String In System.IO.Directory.GetFiles(SourceAirPhotoPath)
                        Dim Update_Path As String = fi.Replace(System.IO.Path.GetPathRoot(fi), cbAllRoot.SelectedItem.ToString)
                        CopyFile(fi, Update_Path)
                        k += 1
                        ProgressBar1.Value = k
                        If chkExit Then Exit Sub
                    Next
                End If
                If chkOtherMap.Checked = True AndAlso Directory.Exists(SourceOtherMapPath) AndAlso (chkCreateDir.Checked OrElse Directory.Exists(OtherMapPath)) Then
                    If Directory.Exists(OtherMapPath) = False Then
                        If chkCreateDir.Checked Then
                            System.IO.Directory.CreateDirectory(OtherMapPath)
                        End If
                    End If
                    ProgressBar1.Minimum = 0
                    ProgressBar1.Maximum = System.IO.Directory.GetFiles(SourceOtherMapPath).Length
                    Dim k As Integer = 0
                    For Each fi As String In System.IO.Directory.GetFiles(OtherMapPath)
                        DeleteFile(fi)
                    Next
                    For Each fi As String In System.IO.Directory.GetFiles(SourceOtherMapPath)
                        Dim Update_Path As String = fi.Replace(System.IO.Path.GetPathRoot(fi), cbAllRoot.SelectedItem.ToString)
                        CopyFile(fi, Update_Path)
                        k += 1
                        ProgressBar1.Value = k
                        If chkExit Then Exit Sub
                    Next
                End If
                Label4.Text = "更新完畢!"
            End If
        End If
        ' False here means a source folder check failed before copying started, so no files were
        ' changed.
        If chkOK Then
            MsgBox("資料更新完成", vbOKOnly, "更新完畢!")
        Else
            MsgBox("資料來源目錄中找不到圖資,未更新任何資料", vbOKOnly, "錯誤")
        End If

    End Sub

    ''' <summary>
    ''' Copies one file when the source exists and sets the copy's attributes to Normal, so a
    ''' read-only flag on the source does not carry over. DoEvents keeps the form responsive and is
    ''' what lets the exit button set chkExit during a copy.
    ''' </summary>
    Private Sub CopyFile(ByVal Source_Path As String, ByVal Update_Path As String)

        If System.IO.File.Exists(Source_Path) = True Then
            System.IO.File.Copy(Source_Path, Update_Path)
            Dim fi As New System.IO.FileInfo(Update_Path)
            fi.Attributes = IO.FileAttributes.Normal

            Application.DoEvents()
        End If

    End Sub

    Private Sub DeleteFile(ByVal _path As String)
        If File.Exists(_path) = True Then
            System.IO.File.Delete(_path)
        End If

    End Sub

    ''' <summary>
    ''' Reloads the city list from the chosen target drive and selects the first city, which in turn
    ''' fills the town list.
    ''' </summary>
    Private Sub cbAllRoot_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbAllRoot.SelectedIndexChanged
        Dim renvariaCityPath As String
        cbCity.Items.Clear()
        UpdateTargetDiskLabel()
        If cbAllRoot.SelectedItem Is Nothing Then Exit Sub
        renvariaCityPath = cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\"
        If Not System.IO.Directory.Exists(renvariaCityPath) Then Exit Sub
        Dim diskRenvariaCities As String() = System.IO.Directory.GetDirectories(renvariaCityPath)
        For Each fi As String In diskRenvariaCities
            ' For a folder path, GetFileNameWithoutExtension returns its last segment, which is
            ' the city folder name.
            cbCity.Items.Add(System.IO.Path.GetFileNameWithoutExtension(fi))
        Next
        SafeSetComboBoxSelectedIndex(cbCity, 0)
    End Sub
    ''' <summary>
    ''' Towns come from the source drive when folder creation is on, since the target may not have
    ''' the town yet. Otherwise they come from the target drive, so only towns already present there
    ''' can be chosen.
    ''' </summary>
    Private Sub cbCity_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbCity.SelectedIndexChanged
        If cbCity.SelectedItem Is Nothing Then Exit Sub
        If chkCreateDir.Checked Then
            cbTown.Items.Clear()
            Dim CityMapPath As String
            CityMapPath = dirName_source & "Renvaria\LandMap\"
            If Not System.IO.Directory.Exists(CityMapPath) Then Exit Sub
            Dim CityName As String = cbCity.SelectedItem.ToString
            Dim renvariaTownPath As String = CityMapPath & CityName & "\"
            If Not System.IO.Directory.Exists(renvariaTownPath) Then Exit Sub
            Dim diskRenvariaTowns As String() = System.IO.Directory.GetDirectories(renvariaTownPath)
            For Each fi As String In diskRenvariaTowns
                cbTown.Items.Add(System.IO.Path.GetFileNameWithoutExtension(fi))
            Next
        Else
            cbTown.Items.Clear()
            If cbAllRoot.SelectedItem Is Nothing Then Exit Sub
            Dim diskMapPath As String = cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\"
            If Not System.IO.Directory.Exists(diskMapPath) Then Exit Sub
            Dim CityName As String = cbCity.SelectedItem.ToString
            Dim renvariaTownPath As String = diskMapPath & CityName & "\"
            If Not System.IO.Directory.Exists(renvariaTownPath) Then Exit Sub
            Dim diskRenvariaTowns As String() = System.IO.Directory.GetDirectories(renvariaTownPath)
            For Each fi As String In diskRenvariaTowns
                cbTown.Items.Add(System.IO.Path.GetFileNameWithoutExtension(fi))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Setting chkExit before closing lets a running copy loop stop at its next check.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If chkExit = False Then
            chkExit = True
        End If
        Me.Close()
    End Sub


    ''' <summary>
    ''' Switches the city list between the source drive and the target drive. With creation allowed,
    ''' any source city can be copied; otherwise only cities already on the target are listed, and
    ''' both boxes are blanked when there are none.
    ''' </summary>
    Private Sub chkCreateDir_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCreateDir.CheckedChanged
        cbCity.Items.Clear()
        cbTown.Items.Clear()
        If chkCreateDir.Checked Then
            Dim CityMapPath As String
            CityMapPath = dirName_source & "Renvaria\LandMap\"
            If Not System.IO.Directory.Exists(CityMapPath) Then Exit Sub
            Dim diskRenvariaCities As String() = System.IO.Directory.GetDirectories(CityMapPath)
            For Each fi As String In diskRenvariaCities
                cbCity.Items.Add(System.IO.Path.GetFileNameWithoutExtension(fi))
            Next
            SafeSetComboBoxSelectedIndex(cbCity, 0)
        Else
            If cbAllRoot.SelectedItem Is Nothing Then Exit Sub
            Dim diskMapPath As String = cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\"


            If Not System.IO.Directory.Exists(diskMapPath) Then
                cbCity.Text = ""
                cbTown.Text = ""
                Exit Sub
            End If
            Dim diskRenvariaCities As String() = System.IO.Directory.GetDirectories(diskMapPath)
            For Each fi As String In diskRenvariaCities
                cbCity.Items.Add(System.IO.Path.GetFileNameWithoutExtension(fi))
            Next
            If cbCity.Items.Count > 0 Then
                SafeSetComboBoxSelectedIndex(cbCity, 0)
            Else
                cbCity.Text = ""
                cbTown.Text = ""
            End If
        End If
    End Sub

    Private Sub cbSourceRoot_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbSourceRoot.SelectedIndexChanged
        If cbSourceRoot.SelectedItem Is Nothing Then Exit Sub
        ' The new source drive also changes the automatic target choice, because the target must
        ' differ from the source in disk mode.
        dirName_source = cbSourceRoot.SelectedItem.ToString
        If rbUpdateByDisk.Checked Then
            SelectDiskTargetRoot()
            UpdateTargetDiskLabel()
        End If

    End Sub

    ''' <summary>
    ''' Cloud mode picks the last listed drive as the target and shows the cloud panel; leaving
    ''' cloud mode hides the panel.
    ''' </summary>
    Private Sub rbUpdataByFTP_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rbUpdataByFTP.CheckedChanged
        If rbUpdataByFTP.Checked Then
            SelectLastTargetRoot()
            UpdateTargetDiskLabel()
            GroupBox5.Visible = True
        Else
            GroupBox5.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Acts as sign-in or sign-out depending on IsCloudLoggedIn. Sign-in posts the trimmed account
    ''' and password as JSON to the auth API. It expects a JSON object with success, message,
    ''' version, dataURL and access keys, and on success it fills the list and locks the fields.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        If IsCloudLoggedIn Then
            LogoutCloudAccount()
            Return
        End If

        If TextBox1.Text.Trim() = "" OrElse TextBox2.Text.Trim() = "" Then
            MsgBox("請輸入帳號及密碼", vbOKOnly, "提醒")
            Return
        End If

        Try
            Dim apiUrl As String = GetAuthApiUrl()
            Label4.Text = "正在連線：" & apiUrl
            GroupBox5.Text = "雲端圖資更新 - 正在連線"
            ' The request runs on the UI thread, so DoEvents paints the status texts before it
            ' blocks.
            Application.DoEvents()
            Button1.Enabled = False
            Button1.Text = "連線中..."
            Application.DoEvents()

            ' Enables TLS 1.0, 1.1 and 1.2 for all later HttpWebRequest and WebClient connections
            ' in the process, including the archive downloads.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

            Dim serializer As JavaScriptSerializer = New JavaScriptSerializer()
            Dim postData As New Dictionary(Of String, Object)
            postData("account") = TextBox1.Text.Trim()
            postData("password") = TextBox2.Text.Trim()
            Dim requestBytes() As Byte = Encoding.UTF8.GetBytes(serializer.Serialize(postData))

            Dim request = CType(WebRequest.Create(apiUrl), System.Net.HttpWebRequest)
            request.Method = "POST"
            request.ContentType = "application/json; charset=utf-8"
            ' Thirty-second limits, in milliseconds, for getting a response and for each stream
            ' read or write.
            request.Timeout = 30000
            request.ReadWriteTimeout = 30000
            request.ContentLength = requestBytes.Length

            Using requestStream As System.IO.Stream = request.GetRequestStream()
                requestStream.Write(requestBytes, 0, requestBytes.Length)
            End Using

            Dim responseText As String = ""
            Using response = CType(request.GetResponse(), System.Net.HttpWebResponse)
                Using reader As New System.IO.StreamReader(response.GetResponseStream(), Encoding.UTF8)
                    responseText = reader.ReadToEnd()
                End Using
            End Using

            ' JavaScriptSerializer returns a dictionary. "success" must be present and convert to
            ' True, so a missing key counts as a failure.
            Dim result As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(responseText)
            If result Is Nothing OrElse Not result.ContainsKey("success") OrElse Not Convert.ToBoolean(result("success")) Then
                Dim message As String = String.Empty
                If result IsNot Nothing AndAlso result.ContainsKey("message") Then
                    message = Convert.ToString(result("message"))
                End If
                ' A message mentioning expiry gets a dedicated dialog that includes the date when
                ' one is found. Any other failure shows a generic text, not the server's message.
                If IsServiceExpiredMessage(message) Then
                    ShowVerifyResultMessage(GetServiceExpiredMessage(message))
                Else
                    ShowVerifyResultMessage("驗證失敗")
                End If
                Return
            End If

            ' The account is saved only after the server accepts it.
            SaveRememberedAccountIfNeeded()
            LoadCloudItems(result)
            IsCloudLoggedIn = True
            TextBox1.Enabled = False
            TextBox2.Enabled = False
            Label4.Text = "雲端圖資清單載入完成，共 " & ListView1.Items.Count & " 筆"
            GroupBox5.Text = "雲端圖資更新 - 清單載入完成"
        Catch ex As Exception
            GroupBox5.Text = "雲端圖資更新 - 連線失敗"
            MsgBox("連線或驗證失敗：" & ex.Message, vbOKOnly, "錯誤")
        Finally
            Button1.Enabled = True
            ' Finally also runs on the early Return after a failed check, so the button is always
            ' re-enabled and its text follows the sign-in state.
            Button1.Text = If(IsCloudLoggedIn, "登出/離開", "登入")
        End Try
    End Sub

    ''' <summary>
    ''' Cancels every running client and removes each task, which detaches its handlers and disposes
    ''' the client. It then clears the queues, the run flags, the items and the hover state. Because
    ''' the handlers are removed right away, no completion handling runs afterwards for these
    ''' downloads.
    ''' </summary>
    Private Sub LogoutCloudAccount()
        ' ToArray iterates over a copy, because RemoveDownloadTask removes entries from
        ' ActiveDownloads inside the loop.
        For Each task In ActiveDownloads.ToArray()
            Try
                If task.Downloader.IsBusy Then task.Downloader.CancelAsync()
            Catch
            End Try
            RemoveDownloadTask(task)
        Next

        PendingAirPhotoDownloadItems.Clear()
        PendingLandDownloadItems.Clear()
        IsProcessingAllAirPhotoDownloads = False
        IsProcessingAllLandDownloads = False
        CloudItems.Clear()
        ListView1.Items.Clear()
        HoveredDownloadItem = Nothing
        HoveredDownloadColumnIndex = -1
        IsCloudLoggedIn = False
        TextBox1.Enabled = True
        TextBox2.Enabled = True
        Button1.Text = "登入"
        ProgressBar1.Value = 0
        Label4.Text = "已登出"
        GroupBox5.Text = "雲端圖資更新 - 尚未登入"
        ListView1.Invalidate()
    End Sub
    ''' <summary>
    ''' Unticking clears both fields and deletes the saved file. Ticking by itself saves nothing;
    ''' the file is written on the next successful sign-in.
    ''' </summary>
    Private Sub chkRememberAccount_CheckedChanged(sender As Object, e As EventArgs) Handles chkRememberAccount.CheckedChanged
        If IsLoadingRememberedAccount Then Return

        If chkRememberAccount.Checked = False Then
            TextBox1.Text = ""
            TextBox2.Text = ""
            DeleteRememberedAccountFile()
        End If
    End Sub

    ''' <summary>
    ''' Reads the saved file, unprotects it with the current user's key, and fills the account and
    ''' password from the first two lines. Any failure unticks the box, and
    ''' IsLoadingRememberedAccount keeps that from clearing the fields or deleting the file.
    ''' </summary>
    Private Sub LoadRememberedAccount()
        IsLoadingRememberedAccount = True
        Try
            Dim filePath As String = GetRememberAccountFilePath()
            If Not System.IO.File.Exists(filePath) Then
                chkRememberAccount.Checked = False
                Return
            End If

            Dim data As Byte() = System.IO.File.ReadAllBytes(filePath)
            Try
                data = System.Security.Cryptography.ProtectedData.Unprotect(data, Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser)
            Catch ex As System.Security.Cryptography.CryptographicException
                ' A file kept by an earlier version holds the plain lines; the next sign-in protects it.
            End Try
            Dim lines As String()
            Using reader As New System.IO.StreamReader(New System.IO.MemoryStream(data), Encoding.UTF8)
                ' Splitting on CRLF or LF accepts either line ending. A one-line file fills only
                ' the account, and an empty file leaves the account blank.
                lines = reader.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.None)
            End Using
            If lines.Length >= 1 Then TextBox1.Text = lines(0)
            If lines.Length >= 2 Then TextBox2.Text = lines(1)
            chkRememberAccount.Checked = True
        Catch ex As Exception
            chkRememberAccount.Checked = False
        Finally
            IsLoadingRememberedAccount = False
        End Try
    End Sub

    ''' <summary>
    ''' Writes the account and password joined by CRLF as UTF-8, protected for the current Windows
    ''' user, after creating the folder chain. Failures show a message and do not stop the sign-in.
    ''' </summary>
    Private Sub SaveRememberedAccountIfNeeded()
        If chkRememberAccount.Checked = False Then Return

        Try
            Dim filePath As String = GetRememberAccountFilePath()
            Dim directoryPath As String = System.IO.Path.GetDirectoryName(filePath)
            If Not System.IO.Directory.Exists(directoryPath) Then
                System.IO.Directory.CreateDirectory(directoryPath)
            End If

            Dim lines As String() = {TextBox1.Text.Trim(), TextBox2.Text.Trim()}
            Dim data As Byte() = Encoding.UTF8.GetBytes(String.Join(vbCrLf, lines))
            System.IO.File.WriteAllBytes(filePath, System.Security.Cryptography.ProtectedData.Protect(data, Nothing, System.Security.Cryptography.DataProtectionScope.CurrentUser))
        Catch ex As Exception
            MsgBox("帳號及密碼儲存失敗：" & ex.Message, vbOKOnly, "提醒")
        End Try
    End Sub

    Private Sub DeleteRememberedAccountFile()
        Try
            Dim filePath As String = GetRememberAccountFilePath()
            If System.IO.File.Exists(filePath) Then
                System.IO.File.Delete(filePath)
            End If
        Catch ex As Exception
            MsgBox("帳號及密碼記憶檔刪除失敗：" & ex.Message, vbOKOnly, "提醒")
        End Try
    End Sub

    Private Function GetRememberAccountFilePath() As String
        Return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), RememberAccountRelativePath)
    End Function
    ''' <summary>
    ''' Rebuilds CloudItems and the rows from a successful reply. Every item shares the reply's
    ''' single version and dataURL. Each row gets the name, version, status and two button cells,
    ''' and holds its CloudMapItem in Tag so that mouse and queue code can find it.
    ''' </summary>
    Private Sub LoadCloudItems(result As Dictionary(Of String, Object))
        CloudItems.Clear()
        ListView1.Items.Clear()

        ' Missing keys become empty strings, which produce URLs without a version segment rather
        ' than an error.
        Dim version As String = If(result.ContainsKey("version"), Convert.ToString(result("version")), "")
        Dim dataURL As String = If(result.ContainsKey("dataURL"), Convert.ToString(result("dataURL")), "")
        UpdateTargetDiskLabel()

        If Not result.ContainsKey("access") OrElse result("access") Is Nothing Then
            MsgBox("API 已驗證成功，但回傳資料沒有 access 欄位。", vbOKOnly, "提醒")
            Return
        End If

        Dim access As List(Of String) = GetAccessItems(result("access"))
        If access.Count = 0 Then
            MsgBox("API 已驗證成功，但 access 清單為空白。", vbOKOnly, "提醒")
            Return
        End If

        For Each accessItem As String In access
            Dim displayName As String = accessItem.Trim()
            If displayName = "" Then Continue For

            Dim item As New CloudMapItem(displayName, version, dataURL)
            CloudItems.Add(item)
            Dim lvItem As New ListViewItem(item.DisplayName)
            ' Without this the row style overrides the per-cell ForeColor used for button states.
            lvItem.UseItemStyleForSubItems = False
            lvItem.SubItems.Add(item.Version)
            lvItem.SubItems.Add("待下載")
            lvItem.SubItems.Add(CloudAirPhotoTypeName)
            lvItem.SubItems.Add(CloudLandTypeName)
            lvItem.Tag = item
            ' Two-way link: the row reaches the item through Tag, and the item reaches the row
            ' through ListViewItem, which every status and button update goes through.
            item.ListViewItem = lvItem
            ListView1.Items.Add(lvItem)
        Next

        AdjustListViewColumnWidths()
        ' Checks versions right after the list appears. This sends HEAD requests for every item
        ' and both types, blocking the UI between DoEvents calls.
        RefreshCloudMapVersionStates()
    End Sub

    ''' <summary>
    ''' Flattens the access value into trimmed, non-blank strings. It accepts a deserialized JSON
    ''' array, a string that itself contains a JSON array, or a single plain string. Example: the
    ''' text ["A-B"," ","C-D"] yields A-B and C-D.
    ''' </summary>
    Private Function GetAccessItems(accessValue As Object) As List(Of String)
        Dim accessItems As New List(Of String)
        If accessValue Is Nothing Then Return accessItems

        If TypeOf accessValue Is String Then
            Dim accessText As String = Convert.ToString(accessValue).Trim()
            ' A string that starts with "[" but does not parse falls through and is kept as one
            ' literal entry.
            If accessText.StartsWith("[") Then
                Try
                    Dim serializer As New JavaScriptSerializer()
                    Dim parsed As Object = serializer.DeserializeObject(accessText)
                    Return GetAccessItems(parsed)
                Catch
                End Try
            End If

            If accessText <> "" Then accessItems.Add(accessText)
            Return accessItems
        End If

        ' Strings are also IEnumerable, which is why they are handled above; here each one would
        ' otherwise be split into characters.
        If TypeOf accessValue Is System.Collections.IEnumerable Then
            For Each entry As Object In CType(accessValue, System.Collections.IEnumerable)
                If entry Is Nothing Then Continue For
                Dim accessText As String = Convert.ToString(entry).Trim()
                If accessText <> "" Then accessItems.Add(accessText)
            Next
        End If

        Return accessItems
    End Function

    ''' <summary>
    ''' For every item, compares the server date with the local version file for both data types. A
    ''' button is labelled "(無)" when the server has no archive, "(新)" in green when the local copy
    ''' is older, and plain otherwise. It needs a target drive, because the local paths come from
    ''' it.
    ''' </summary>
    Private Sub RefreshCloudMapVersionStates()
        If cbAllRoot.SelectedItem Is Nothing Then Return
        If CloudItems.Count = 0 Then Return

        Label4.Text = "正在檢查雲端圖資版本..."
        GroupBox5.Text = "雲端圖資更新 - 正在檢查版本"
        Application.DoEvents()
        For Each item As CloudMapItem In CloudItems
            item.Status = "檢查版本"
            UpdateCloudItemStatus(item)
            UpdateCloudDownloadState(item, "Airphoto", CloudAirPhotoTypeName, GetAirPhotoTargetDir(item), AirPhotoVersionFileName, CloudAirPhotoColumnIndex)
            UpdateCloudDownloadState(item, "landmaps", CloudLandTypeName, GetLandTargetDir(item), LandVersionFileName, CloudLandColumnIndex)
            ' A failure from either type's check keeps the failed status; otherwise the status
            ' goes back to pending.
            If item.Status <> "檢查失敗" Then
                item.Status = "待下載"
            End If
            UpdateCloudItemStatus(item)
            Application.DoEvents()
        Next

        Label4.Text = "雲端圖資版本檢查完成，共 " & ListView1.Items.Count & " 筆"
        GroupBox5.Text = "雲端圖資更新 - 清單載入完成"
    End Sub

    ''' <summary>
    ''' A not-found reply marks the button as having no data. Any other error, such as a missing
    ''' Last-Modified header or a network failure, marks the item as failed but leaves a plain
    ''' button that can still be clicked.
    ''' </summary>
    Private Sub UpdateCloudDownloadState(item As CloudMapItem, remoteFolder As String, typeName As String, targetDir As String, versionFileName As String, columnIndex As Integer)
        Dim downloadUrl As String = item.GetDownloadUrl(remoteFolder)
        Dim remoteLastModifiedDate As String = ""
        Try
            If Not TryGetRemoteLastModifiedDate(downloadUrl, remoteLastModifiedDate) Then
                SetDownloadButtonState(item, columnIndex, typeName & "(無)", Color.Black)
                Return
            End If

            If IsLocalMapVersionOlder(targetDir, versionFileName, remoteLastModifiedDate) Then
                SetDownloadButtonState(item, columnIndex, typeName & "(新)", Color.Green)
            Else
                SetDownloadButtonState(item, columnIndex, typeName, Color.Black)
            End If
        Catch ex As Exception
            item.Status = "檢查失敗"
            UpdateCloudItemStatus(item)
            SetDownloadButtonState(item, columnIndex, typeName, Color.Black)
            Label4.Text = item.DisplayName & " " & typeName & "版本檢查失敗：" & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Stores the text and color on the item first, so ResetDownloadSubItem can restore them later,
    ''' and then updates and repaints the visible cell when the row exists.
    ''' </summary>
    Private Sub SetDownloadButtonState(item As CloudMapItem, columnIndex As Integer, buttonText As String, foreColor As Color)
        If item Is Nothing Then Return

        If columnIndex = CloudAirPhotoColumnIndex Then
            item.AirPhotoButtonText = buttonText
            item.AirPhotoButtonForeColor = foreColor
        ElseIf columnIndex = CloudLandColumnIndex Then
            item.LandButtonText = buttonText
            item.LandButtonForeColor = foreColor
        End If

        If item.ListViewItem Is Nothing OrElse columnIndex < 0 OrElse columnIndex >= item.ListViewItem.SubItems.Count Then Return
        item.ListViewItem.SubItems(columnIndex).Text = buttonText
        item.ListViewItem.SubItems(columnIndex).ForeColor = foreColor
        InvalidateDownloadCell(item.ListViewItem, columnIndex)
    End Sub

    ''' <summary>
    ''' Falls back to the plain type name when the item is missing or its stored text is blank.
    ''' </summary>
    Private Function GetDefaultDownloadButtonText(item As CloudMapItem, columnIndex As Integer, typeName As String) As String
        If item Is Nothing Then Return typeName
        If columnIndex = CloudAirPhotoColumnIndex AndAlso Not String.IsNullOrWhiteSpace(item.AirPhotoButtonText) Then
            Return item.AirPhotoButtonText
        End If
        If columnIndex = CloudLandColumnIndex AndAlso Not String.IsNullOrWhiteSpace(item.LandButtonText) Then
            Return item.LandButtonText
        End If
        Return typeName
    End Function

    Private Function GetDefaultDownloadButtonForeColor(item As CloudMapItem, columnIndex As Integer) As Color
        If item IsNot Nothing AndAlso columnIndex = CloudAirPhotoColumnIndex Then Return item.AirPhotoButtonForeColor
        If item IsNot Nothing AndAlso columnIndex = CloudLandColumnIndex Then Return item.LandButtonForeColor
        Return Color.Black
    End Function

    ''' <summary>
    ''' Air photo archives unpack into the town's AirPhoto subfolder and land archives into the town
    ''' folder itself, both under the target drive's map folder.
    ''' </summary>
    Private Function GetAirPhotoTargetDir(item As CloudMapItem) As String
        Return cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & item.CityName & "\" & item.TownName & "\AirPhoto\"
    End Function

    Private Function GetLandTargetDir(item As CloudMapItem) As String
        Return cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & item.CityName & "\" & item.TownName & "\"
    End Function

    ''' <summary>
    ''' A click on either button cell starts that download, or cancels it when one is already
    ''' running for that item and type. The row is unselected afterwards so the full-row highlight
    ''' does not cover the buttons.
    ''' </summary>
    Private Sub ListView1_MouseDown(sender As Object, e As MouseEventArgs) Handles ListView1.MouseDown
        Dim info As ListViewHitTestInfo = ListView1.HitTest(e.Location)
        If info.Item Is Nothing OrElse info.SubItem Is Nothing Then Return

        ' IndexOf on the subitem collection gives the column of the clicked cell.
        Dim columnIndex As Integer = info.Item.SubItems.IndexOf(info.SubItem)
        Dim item = TryCast(info.Item.Tag, CloudMapItem)
        If item Is Nothing Then Return

        If cbAllRoot.SelectedItem Is Nothing Then
            MsgBox("請先指定更新目標磁碟", vbOKOnly, "錯誤")
            Return
        End If

        If columnIndex = CloudAirPhotoColumnIndex Then
            StartCloudMapDownload(item, info.Item, "Airphoto", CloudAirPhotoTypeName, cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & item.CityName & "\" & item.TownName & "\AirPhoto\", columnIndex)
        ElseIf columnIndex = CloudLandColumnIndex Then
            StartCloudMapDownload(item, info.Item, "landmaps", CloudLandTypeName, cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & item.CityName & "\" & item.TownName & "\", columnIndex)
        End If

        info.Item.Selected = False
    End Sub
    ''' <summary>
    ''' A click on a button column header starts a "download all" run, or cancels it when one is
    ''' running.
    ''' </summary>
    Private Sub ListView1_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles ListView1.ColumnClick
        If e.Column = CloudAirPhotoColumnIndex Then
            StartAllAirPhotoDownloads()
        ElseIf e.Column = CloudLandColumnIndex Then
            StartAllLandMapDownloads()
        End If
    End Sub

    ''' <summary>
    ''' Queues every row that has no running air photo task and whose button does not read "(無)",
    ''' then starts the first one. Rows marked "(無)" are counted as not downloaded at once.
    ''' </summary>
    Private Sub StartAllAirPhotoDownloads()
        If IsProcessingAllAirPhotoDownloads Then
            CancelAllAirPhotoDownloads()
            Return
        End If

        If cbAllRoot.SelectedItem Is Nothing Then
            MsgBox("請先指定更新目標磁碟", vbOKOnly, "錯誤")
            Return
        End If

        If ListView1.Items.Count = 0 Then
            MsgBox("目前沒有可下載的雲端圖資清單。", vbOKOnly, "提醒")
            Return
        End If

        PendingAirPhotoDownloadItems.Clear()
        AirPhotoDownloadedTownCount = 0
        AirPhotoNotDownloadedCount = 0
        For Each lvItem As ListViewItem In ListView1.Items
            Dim item As CloudMapItem = TryCast(lvItem.Tag, CloudMapItem)
            If item Is Nothing Then Continue For
            If FindActiveTask(item, CloudAirPhotoTypeName) IsNot Nothing Then Continue For
            ' The skip relies on the text left by the last version check, compared without regard
            ' to case.
            If IsCloudDownloadButtonText(lvItem, CloudAirPhotoColumnIndex, CloudAirPhotoTypeName & "(無)") Then
                AirPhotoNotDownloadedCount += 1
            Else
                PendingAirPhotoDownloadItems.Enqueue(lvItem)
            End If
        Next

        If PendingAirPhotoDownloadItems.Count = 0 Then
            ShowAirPhotoAllDownloadSummary()
            Return
        End If

        IsProcessingAllAirPhotoDownloads = True
        InvalidateDownloadHeader(CloudAirPhotoColumnIndex)
        StartNextQueuedAirPhotoDownload()
    End Sub

    ''' <summary>
    ''' Clears the queue and cancels running air photo tasks. Their completion handlers still run,
    ''' but with the run flag already False they add nothing to the counters and start nothing new.
    ''' </summary>
    Private Sub CancelAllAirPhotoDownloads()
        PendingAirPhotoDownloadItems.Clear()
        IsProcessingAllAirPhotoDownloads = False
        InvalidateDownloadHeader(CloudAirPhotoColumnIndex)
        ' Iterates over a copy, so changes to ActiveDownloads during the loop cannot break the
        ' enumeration.
        For Each task In New List(Of CloudDownloadTask)(ActiveDownloads)
            If task.TypeName <> CloudAirPhotoTypeName Then Continue For
            Try
                If task.Downloader.IsBusy Then task.Downloader.CancelAsync()
            Catch
            End Try
        Next
        Label4.Text = "航照圖全下載已中斷"
    End Sub
    ''' <summary>
    ''' Starts queued rows until one download actually begins or the queue is empty. Success is
    ''' detected by ActiveDownloads growing, because StartCloudMapDownload reports skips and
    ''' refusals only through messages. At most one task starts per call, and each completion calls
    ''' again.
    ''' </summary>
    Private Sub StartNextQueuedAirPhotoDownload()
        If Not IsProcessingAllAirPhotoDownloads Then Return
        If ActiveDownloads.Count >= MaxConcurrentDownloads Then Return

        While PendingAirPhotoDownloadItems.Count > 0
            Dim lvItem As ListViewItem = PendingAirPhotoDownloadItems.Dequeue()
            Dim item As CloudMapItem = TryCast(lvItem.Tag, CloudMapItem)
            If item Is Nothing Then Continue While
            If FindActiveTask(item, CloudAirPhotoTypeName) IsNot Nothing Then Continue While

            Dim beforeCount As Integer = ActiveDownloads.Count
            StartCloudMapDownload(item, lvItem, "Airphoto", CloudAirPhotoTypeName, cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & item.CityName & "\" & item.TownName & "\AirPhoto\", CloudAirPhotoColumnIndex)
            Dim started As Boolean = ActiveDownloads.Count > beforeCount
            Application.DoEvents()
            ' A row that was current, missing on the server, declined or refused counts as not
            ' downloaded, and the loop tries the next row.
            If started Then Return
            AirPhotoNotDownloadedCount += 1
        End While

        ' Reached when a call finds the queue empty. The run ends, the header is repainted, and
        ' the summary shows the counters gathered so far.
        IsProcessingAllAirPhotoDownloads = False
        InvalidateDownloadHeader(CloudAirPhotoColumnIndex)
        ShowAirPhotoAllDownloadSummary()
    End Sub
    Private Function IsCloudDownloadButtonText(lvItem As ListViewItem, columnIndex As Integer, buttonText As String) As Boolean
        If lvItem Is Nothing OrElse columnIndex < 0 OrElse columnIndex >= lvItem.SubItems.Count Then Return False
        Return String.Equals(lvItem.SubItems(columnIndex).Text, buttonText, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub ShowAirPhotoAllDownloadSummary()
        MsgBox("已完成" & AirPhotoDownloadedTownCount & "鄉鎮(市)航照圖下載" & vbCrLf &
               AirPhotoNotDownloadedCount & "筆航照影像未下載(不存在或clinet端航照圖已經是最新版)", vbOKOnly, "提醒")
    End Sub
    ''' <summary>
    ''' Same run logic as for air photos, using the land queue, counters and flag.
    ''' </summary>
    Private Sub StartAllLandMapDownloads()
        If IsProcessingAllLandDownloads Then
            CancelAllLandMapDownloads()
            Return
        End If

        If cbAllRoot.SelectedItem Is Nothing Then
            MsgBox("請先指定更新目標磁碟", vbOKOnly, "錯誤")
            Return
        End If

        If ListView1.Items.Count = 0 Then
            MsgBox("目前沒有可下載的雲端圖資清單。", vbOKOnly, "提醒")
            Return
        End If

        PendingLandDownloadItems.Clear()
        LandDownloadedTownCount = 0
        LandNotDownloadedCount = 0
        For Each lvItem As ListViewItem In ListView1.Items
            Dim item As CloudMapItem = TryCast(lvItem.Tag, CloudMapItem)
            If item Is Nothing Then Continue For
            If FindActiveTask(item, CloudLandTypeName) IsNot Nothing Then Continue For
            ' Every row without a running land task is queued, including rows whose button reads
            ' "(無)". StartCloudMapDownload's own check then decides whether each one downloads.
            PendingLandDownloadItems.Enqueue(lvItem)
        Next

        If PendingLandDownloadItems.Count = 0 Then
            ShowLandMapAllDownloadSummary()
            Return
        End If

        IsProcessingAllLandDownloads = True
        InvalidateDownloadHeader(CloudLandColumnIndex)
        StartNextQueuedLandMapDownload()
    End Sub

    Private Sub CancelAllLandMapDownloads()
        PendingLandDownloadItems.Clear()
        IsProcessingAllLandDownloads = False
        InvalidateDownloadHeader(CloudLandColumnIndex)
        For Each task In New List(Of CloudDownloadTask)(ActiveDownloads)
            If task.TypeName <> CloudLandTypeName Then Continue For
            Try
                If task.Downloader.IsBusy Then task.Downloader.CancelAsync()
            Catch
            End Try
        Next
        Label4.Text = "地籍圖全下載已中斷"
    End Sub

    Private Sub StartNextQueuedLandMapDownload()
        If Not IsProcessingAllLandDownloads Then Return
        If ActiveDownloads.Count >= MaxConcurrentDownloads Then Return

        While PendingLandDownloadItems.Count > 0
            Dim lvItem As ListViewItem = PendingLandDownloadItems.Dequeue()
            Dim item As CloudMapItem = TryCast(lvItem.Tag, CloudMapItem)
            If item Is Nothing Then Continue While
            If FindActiveTask(item, CloudLandTypeName) IsNot Nothing Then Continue While

            Dim beforeCount As Integer = ActiveDownloads.Count
            StartCloudMapDownload(item, lvItem, "landmaps", CloudLandTypeName, cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\" & item.CityName & "\" & item.TownName & "\", CloudLandColumnIndex)
            Dim started As Boolean = ActiveDownloads.Count > beforeCount
            Application.DoEvents()
            If started Then Return
            LandNotDownloadedCount += 1
        End While

        IsProcessingAllLandDownloads = False
        InvalidateDownloadHeader(CloudLandColumnIndex)
        ShowLandMapAllDownloadSummary()
    End Sub

    Private Sub ShowLandMapAllDownloadSummary()
        MsgBox("已完成" & LandDownloadedTownCount & "鄉鎮(市)地籍圖下載" & vbCrLf &
               LandNotDownloadedCount & "鄉鎮(市)地籍圖未下載(不存在或clinet端地籍圖已經是最新版)", vbOKOnly, "提醒")
    End Sub

    ''' <summary>
    ''' Main entry for one download. In order it refuses without a target drive, cancels instead
    ''' when the same item and type is already running, and refuses above the concurrency limit. It
    ''' then checks the folder names and sends a HEAD request for the archive date. It skips when
    ''' the archive is missing or an air photo is current, and asks first when land data is current.
    ''' Finally it registers a task and starts an asynchronous download into a unique temp zip.
    ''' </summary>
    Private Sub StartCloudMapDownload(item As CloudMapItem, lvItem As ListViewItem, remoteFolder As String, typeName As String, targetDir As String, columnIndex As Integer)
        If cbAllRoot.SelectedItem Is Nothing Then
            MsgBox("請先指定更新目標磁碟", vbOKOnly, "錯誤")
            Return
        End If

        Dim existingTask As CloudDownloadTask = FindActiveTask(item, typeName)
        If existingTask IsNot Nothing Then
            ' Cancelling is asynchronous. The task stays in ActiveDownloads until
            ' CloudDownloadFileCompleted sees the Cancelled flag and removes it.
            existingTask.Downloader.CancelAsync()
            item.Status = "取消中"
            UpdateCloudItemStatus(item)
            Return
        End If

        If ActiveDownloads.Count >= MaxConcurrentDownloads Then
            MsgBox("目前已達同時下載上限（" & MaxConcurrentDownloads & " 個），請稍候。", vbOKOnly, "提醒")
            Return
        End If

        Try
            ' Rebinds the item to the row the request came from, so that status writes go to that
            ' row.
            item.ListViewItem = lvItem
            ' Throwing here lands in the Catch below, so a bad name is reported as a start
            ' failure.
            If Not IsMapTargetDirInsideRoot(item, targetDir) Then Throw New Exception("圖資名稱不正確：" & item.DisplayName)
            Dim downloadUrl As String = item.GetDownloadUrl(remoteFolder)
            Dim remoteLastModifiedDate As String = ""

            If typeName = CloudAirPhotoTypeName OrElse typeName = CloudLandTypeName Then
                item.Status = "檢查版本"
                UpdateCloudItemStatus(item)
                Label4.Text = item.DisplayName & " " & typeName & "版本檢查中"
                Application.DoEvents()
                If Not TryGetRemoteLastModifiedDate(downloadUrl, remoteLastModifiedDate) Then
                    ' When another download for the same row is running, the shared status cell
                    ' keeps showing downloading instead of no data.
                    item.Status = If(HasActiveDownloadForItem(item, Nothing), "下載中", "無資料")
                    UpdateCloudItemStatus(item)
                    SetDownloadButtonState(item, columnIndex, typeName & "(無)", Color.Black)
                    Label4.Text = item.DisplayName & " " & typeName & "資料不存在"
                    MsgBox(item.DisplayName & " " & typeName & "資料不存在，伺服器上找不到此圖資。", vbOKOnly, "提醒")
                    Return
                End If
                ' Current air photo data is skipped without asking. Current land data asks whether
                ' to download anyway, and only "No" skips.
                If typeName = CloudAirPhotoTypeName AndAlso IsLocalAirPhotoLatest(targetDir, remoteLastModifiedDate) Then
                    item.Status = "已是最新版"
                    UpdateCloudItemStatus(item)
                    ResetDownloadSubItem(item, columnIndex, typeName)
                    Label4.Text = item.DisplayName & " " & typeName & "已是最新版"
                    MsgBox("您電腦中的航照圖已經是最新版,暫時不需要更新!", vbOKOnly, "提醒")
                    Return
                End If
                If typeName = CloudLandTypeName AndAlso Not IsLocalMapVersionOlder(targetDir, LandVersionFileName, remoteLastModifiedDate) Then
                    If ShowLandMapLatestDownloadConfirm(item.DisplayName) = DialogResult.No Then
                        item.Status = "已是最新版"
                        UpdateCloudItemStatus(item)
                        ResetDownloadSubItem(item, columnIndex, typeName)
                        Label4.Text = item.DisplayName & " " & typeName & "已是最新版"
                        Return
                    End If
                End If
            End If

            item.Status = "下載中"
            ' Each download gets a GUID-named file in a fixed subfolder of the temp directory, so
            ' concurrent downloads never share a file.
            Dim tempRoot As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "PadGISMapUpdate")
            If Not System.IO.Directory.Exists(tempRoot) Then System.IO.Directory.CreateDirectory(tempRoot)

            Dim zipPath As String = System.IO.Path.Combine(tempRoot, Guid.NewGuid().ToString("N") & ".zip")

            If System.IO.File.Exists(zipPath) Then System.IO.File.Delete(zipPath)

            Dim task As New CloudDownloadTask(item, typeName, columnIndex, targetDir, downloadUrl, zipPath, remoteLastModifiedDate)
            AddHandler task.Downloader.DownloadProgressChanged, AddressOf CloudDownloadProgressChanged
            AddHandler task.Downloader.DownloadFileCompleted, AddressOf CloudDownloadFileCompleted
            ' The task is registered before DownloadFileAsync starts, so progress and completion
            ' events, which look tasks up by client, always find it.
            ActiveDownloads.Add(task)
            UpdateCloudItemView(task)
            UpdateOverallProgress()
            UpdateDownloadStatusLabel()

            task.Downloader.DownloadFileAsync(New Uri(downloadUrl), zipPath)
        Catch ex As Exception
            ' A task exists here only if starting the download threw after the task was
            ' registered. Removing it disposes the client and frees the slot.
            Dim task As CloudDownloadTask = FindActiveTask(item, typeName)
            If task IsNot Nothing Then
                RemoveDownloadTask(task)
            End If

            MsgBox("下載啟動失敗：" & ex.Message, vbOKOnly, "錯誤")
        End Try
    End Sub

    ''' <summary>
    ''' Rejects a city or town name that is blank after trimming spaces and dots, such as "..", or
    ''' that contains characters not allowed in file names, including path separators. It then
    ''' requires the resolved target folder to start with the resolved map root of the target drive.
    ''' Empty names are allowed and simply drop a folder level.
    ''' </summary>
    Private Function IsMapTargetDirInsideRoot(item As CloudMapItem, targetDir As String) As Boolean
        For Each name As String In New String() {item.CityName, item.TownName}
            If String.IsNullOrEmpty(name) Then Continue For
            If name.Trim().Trim("."c) = "" Then Return False
            If name.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Next
        Dim rootDir As String = System.IO.Path.GetFullPath(cbAllRoot.SelectedItem.ToString & "Renvaria\LandMap\")
        Dim fullTargetDir As String = System.IO.Path.GetFullPath(targetDir)
        Return fullTargetDir.StartsWith(rootDir, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Only a change of percentage reaches the view, so the cell repaints at most once per percent.
    ''' </summary>
    Private Sub CloudDownloadProgressChanged(sender As Object, e As DownloadProgressChangedEventArgs)
        Dim task As CloudDownloadTask = FindTaskByDownloader(TryCast(sender, WebClient))
        If task Is Nothing Then Return
        If e.ProgressPercentage = task.Progress Then Return

        task.Progress = e.ProgressPercentage
        task.Item.Status = "下載中"
        UpdateCloudItemView(task)
        UpdateOverallProgress()
    End Sub

    ''' <summary>
    ''' Runs on the UI thread when a client finishes, with three outcomes: cancelled, failed or
    ''' downloaded. Each path updates the row, adjusts the run counters when the matching run is
    ''' active, and removes the task. It then tries both queue starters, because a slot has just
    ''' freed.
    ''' </summary>
    Private Sub CloudDownloadFileCompleted(sender As Object, e As AsyncCompletedEventArgs)
        Dim task As CloudDownloadTask = FindTaskByDownloader(TryCast(sender, WebClient))
        If task Is Nothing Then Return

        Dim item As CloudMapItem = task.Item
        Dim typeName As String = task.TypeName
        Dim columnIndex As Integer = task.ColumnIndex
        Dim downloadUrl As String = task.DownloadUrl
        Dim zipPath As String = task.ZipPath
        Dim targetDir As String = task.TargetDir

        ' Both a cell click on a running download and a run cancel end here. The button falls back
        ' to its stored idle state.
        If e.Cancelled Then
            item.Progress = 0
            ' When another type is still downloading for the same row, the shared status cell
            ' keeps showing downloading.
            item.Status = If(HasActiveDownloadForItem(item, task), "下載中", "已取消")
            ResetDownloadSubItem(item, columnIndex, typeName)
            UpdateCloudItemStatus(item)
            Label4.Text = item.DisplayName & " " & typeName & "下載已取消"
            If IsProcessingAllAirPhotoDownloads AndAlso typeName = CloudAirPhotoTypeName Then AirPhotoNotDownloadedCount += 1
            If IsProcessingAllLandDownloads AndAlso typeName = CloudLandTypeName Then LandNotDownloadedCount += 1
            RemoveDownloadTask(task)
            UpdateDownloadStatusLabel()
            StartNextQueuedAirPhotoDownload()
            StartNextQueuedLandMapDownload()
            Return
        End If

        If e.Error IsNot Nothing Then
            ResetDownloadSubItem(item, columnIndex, typeName)
            ' A not-found error gets its own message. Any other error shows the error text
            ' together with the URL.
            If IsDownloadNotFoundError(e.Error) Then
                item.Status = If(HasActiveDownloadForItem(item, task), "下載中", "無資料")
                UpdateCloudItemStatus(item)
                Label4.Text = item.DisplayName & " " & typeName & "資料不存在"
                MsgBox(item.DisplayName & " " & typeName & "資料不存在，伺服器上找不到此圖資。", vbOKOnly, "提醒")
            Else
                item.Status = If(HasActiveDownloadForItem(item, task), "下載中", "下載失敗")
                UpdateCloudItemStatus(item)
                MsgBox("下載失敗：" & e.Error.Message & vbCrLf & "網址：" & downloadUrl, vbOKOnly, "錯誤")
            End If
            If IsProcessingAllAirPhotoDownloads AndAlso typeName = CloudAirPhotoTypeName Then AirPhotoNotDownloadedCount += 1
            If IsProcessingAllLandDownloads AndAlso typeName = CloudLandTypeName Then LandNotDownloadedCount += 1
            RemoveDownloadTask(task)
            UpdateDownloadStatusLabel()
            StartNextQueuedAirPhotoDownload()
            StartNextQueuedLandMapDownload()
            Return
        End If

        ' Records whether unpacking and version writing finished, for the run counters below.
        Dim installCompleted As Boolean = False
        Try
            item.Status = "解壓縮"
            task.Progress = 100
            UpdateCloudItemView(task)
            Application.DoEvents()
            ' Unpacks into the target folder under a per-folder lock, and throws on a missing,
            ' empty or invalid archive.
            InstallMapZip(zipPath, targetDir)
            ' The version file is written only when the HEAD request produced a date. The stored
            ' button state then returns to plain, so a later reset shows the type name instead of
            ' "(新)".
            If typeName = CloudAirPhotoTypeName AndAlso Not String.IsNullOrWhiteSpace(task.RemoteLastModifiedDate) Then
                WriteAirPhotoVersionDate(targetDir, task.RemoteLastModifiedDate)
                SetDownloadButtonState(item, columnIndex, typeName, Color.Black)
            ElseIf typeName = CloudLandTypeName AndAlso Not String.IsNullOrWhiteSpace(task.RemoteLastModifiedDate) Then
                WriteLandVersionDate(targetDir, task.RemoteLastModifiedDate)
                SetDownloadButtonState(item, columnIndex, typeName, Color.Black)
            End If
            ' The cell shows "(ok)" in blue until a new version check or reset changes it.
            SetDownloadSubItemComplete(item, columnIndex, typeName)
            item.Status = If(HasActiveDownloadForItem(item, task), "下載中", "完成")
            UpdateCloudItemStatus(item)
            Label4.Text = item.DisplayName & " " & typeName & "更新完成"
            installCompleted = True
        Catch ex As Exception
            ResetDownloadSubItem(item, columnIndex, typeName)
            item.Status = If(HasActiveDownloadForItem(item, task), "下載中", "解壓失敗")
            UpdateCloudItemStatus(item)
            MsgBox("解壓縮或寫入失敗：" & ex.Message, vbOKOnly, "錯誤")
        End Try
        ' The temp archive is deleted whether installing succeeded or not.
        DeleteFile(zipPath)

        If IsProcessingAllAirPhotoDownloads AndAlso typeName = CloudAirPhotoTypeName Then
            If installCompleted Then
                AirPhotoDownloadedTownCount += 1
            Else
                AirPhotoNotDownloadedCount += 1
            End If
        End If
        If IsProcessingAllLandDownloads AndAlso typeName = CloudLandTypeName Then
            If installCompleted Then
                LandDownloadedTownCount += 1
            Else
                LandNotDownloadedCount += 1
            End If
        End If

        RemoveDownloadTask(task)
        UpdateDownloadStatusLabel()
        StartNextQueuedAirPhotoDownload()
        StartNextQueuedLandMapDownload()
    End Sub
    ''' <summary>
    ''' Matches by item identity and type key. At most one task exists per item and type, because
    ''' StartCloudMapDownload cancels instead of starting a second.
    ''' </summary>
    Private Function FindActiveTask(item As CloudMapItem, typeName As String) As CloudDownloadTask
        For Each task As CloudDownloadTask In ActiveDownloads
            If task.Item Is item AndAlso task.TypeName = typeName Then Return task
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Maps an event sender back to its task, and returns Nothing once the task has been removed.
    ''' </summary>
    Private Function FindTaskByDownloader(downloader As WebClient) As CloudDownloadTask
        If downloader Is Nothing Then Return Nothing

        For Each task As CloudDownloadTask In ActiveDownloads
            If task.Downloader Is downloader Then Return task
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Looks for another task of any type on the same item; excludeTask is the one currently
    ''' finishing. Passing Nothing checks every task.
    ''' </summary>
    Private Function HasActiveDownloadForItem(item As CloudMapItem, excludeTask As CloudDownloadTask) As Boolean
        For Each task As CloudDownloadTask In ActiveDownloads
            If task Is excludeTask Then Continue For
            If task.Item Is item Then Return True
        Next
        Return False
    End Function


    ''' <summary>
    ''' Handlers are detached before Dispose, so the disposed client cannot reach these handlers.
    ''' The task then leaves the list and the bar is refreshed.
    ''' </summary>
    Private Sub RemoveDownloadTask(task As CloudDownloadTask)
        If task Is Nothing Then Return

        RemoveHandler task.Downloader.DownloadProgressChanged, AddressOf CloudDownloadProgressChanged
        RemoveHandler task.Downloader.DownloadFileCompleted, AddressOf CloudDownloadFileCompleted
        task.Downloader.Dispose()
        ActiveDownloads.Remove(task)
        UpdateOverallProgress()
    End Sub

    ''' <summary>
    ''' Shows the mean percentage of the active downloads. Example: tasks at 40 and 71 show 55, the
    ''' integer division of 111 by 2.
    ''' </summary>
    Private Sub UpdateOverallProgress()
        ProgressBar1.Minimum = 0
        ProgressBar1.Maximum = 100

        If ActiveDownloads.Count = 0 Then
            ProgressBar1.Value = 0
            Return
        End If

        Dim totalProgress As Integer = 0
        For Each task In ActiveDownloads
            totalProgress += task.Progress
        Next

        ProgressBar1.Value = totalProgress \ ActiveDownloads.Count
    End Sub

    Private Sub UpdateDownloadStatusLabel()
        If ActiveDownloads.Count = 0 Then
            GroupBox5.Text = "雲端圖資更新 - 清單載入完成"
        Else
            GroupBox5.Text = "雲端圖資更新 - " & ActiveDownloads.Count & " 項下載進行中"
        End If
    End Sub

    ''' <summary>
    ''' Sends a HEAD request for the archive, following redirects, and throws when Last-Modified is
    ''' missing. Only the UTC calendar day is kept.
    ''' </summary>
    Private Function GetRemoteLastModifiedDate(downloadUrl As String) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create(downloadUrl), HttpWebRequest)
        request.Method = "HEAD"
        request.Timeout = 30000
        request.ReadWriteTimeout = 30000
        request.AllowAutoRedirect = True

        Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            Dim lastModifiedText As String = response.Headers(HttpResponseHeader.LastModified)
            If String.IsNullOrWhiteSpace(lastModifiedText) Then
                Throw New Exception("伺服器未回傳 Last-Modified：" & downloadUrl)
            End If
            Return ParseHttpLastModifiedDate(lastModifiedText)
        End Using
    End Function

    ''' <summary>
    ''' Returns False only for a not-found error. Every other failure is rethrown to the caller.
    ''' </summary>
    Private Function TryGetRemoteLastModifiedDate(downloadUrl As String, ByRef remoteLastModifiedDate As String) As Boolean
        Try
            remoteLastModifiedDate = GetRemoteLastModifiedDate(downloadUrl)
            Return True
        Catch ex As Exception
            If IsDownloadNotFoundError(ex) Then
                remoteLastModifiedDate = ""
                Return False
            End If
            ' Throw without an argument keeps the original stack trace.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Tries the RFC 1123, RFC 850 and asctime formats, then a general invariant parse, all read as
    ''' UTC. It returns just the UTC day as yyyy-MM-dd, so a time late in the UTC day is not shifted
    ''' to the local day.
    ''' </summary>
    Private Function ParseHttpLastModifiedDate(lastModifiedText As String) As String
        Dim dateValue As DateTime
        Dim formats As String() = {
            "r",
            "ddd, dd MMM yyyy HH':'mm':'ss 'GMT'",
            "dddd, dd'-'MMM'-'yy HH':'mm':'ss 'GMT'",
            "ddd MMM d HH':'mm':'ss yyyy"
        }

        If DateTime.TryParseExact(lastModifiedText, formats, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, dateValue) _
           OrElse DateTime.TryParse(lastModifiedText, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal, dateValue) Then
            Return dateValue.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        End If

        Throw New Exception("無法解析 Last-Modified 日期：" & lastModifiedText)
    End Function

    Private Function IsLocalAirPhotoLatest(targetDir As String, remoteLastModifiedDate As String) As Boolean
        Return Not IsLocalMapVersionOlder(targetDir, AirPhotoVersionFileName, remoteLastModifiedDate)
    End Function

    ''' <summary>
    ''' Returns True, meaning older, when the version file is missing or its first line is not a
    ''' yyyy-MM-dd date, so such folders are always offered the download. It returns False when the
    ''' remote text is not a valid date. Otherwise it compares whole days, so the same day counts as
    ''' current.
    ''' </summary>
    Private Function IsLocalMapVersionOlder(targetDir As String, versionFileName As String, remoteLastModifiedDate As String) As Boolean
        Dim versionPath As String = GetMapVersionPath(targetDir, versionFileName)
        If Not System.IO.File.Exists(versionPath) Then Return True

        Dim localVersionText As String = ""
        Using reader As New System.IO.StreamReader(versionPath, Encoding.UTF8)
            localVersionText = (reader.ReadLine() & "").Trim()
        End Using

        Dim localDate As DateTime
        Dim remoteDate As DateTime
        If Not DateTime.TryParseExact(localVersionText, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, localDate) Then Return True
        If Not DateTime.TryParseExact(remoteLastModifiedDate, "yyyy-MM-dd", CultureInfo.InvariantCulture, DateTimeStyles.None, remoteDate) Then Return False
        Return DateTime.Compare(localDate.Date, remoteDate.Date) < 0
    End Function

    Private Sub WriteAirPhotoVersionDate(targetDir As String, remoteLastModifiedDate As String)
        WriteMapVersionDate(targetDir, AirPhotoVersionFileName, remoteLastModifiedDate)
    End Sub

    Private Sub WriteLandVersionDate(targetDir As String, remoteLastModifiedDate As String)
        WriteMapVersionDate(targetDir, LandVersionFileName, remoteLastModifiedDate)
    End Sub

    ''' <summary>
    ''' Creates the folder when needed and overwrites the file with the date and a newline. The
    ''' reader uses only the first line, trimmed.
    ''' </summary>
    Private Sub WriteMapVersionDate(targetDir As String, versionFileName As String, remoteLastModifiedDate As String)
        If Not System.IO.Directory.Exists(targetDir) Then System.IO.Directory.CreateDirectory(targetDir)
        System.IO.File.WriteAllText(GetMapVersionPath(targetDir, versionFileName), remoteLastModifiedDate & Environment.NewLine, Encoding.UTF8)
    End Sub

    Private Function GetMapVersionPath(targetDir As String, versionFileName As String) As String
        Return System.IO.Path.Combine(targetDir, versionFileName)
    End Function

    ''' <summary>
    ''' Rejects a missing or zero-length archive before touching the folder, so a broken download
    ''' cannot delete the existing map files.
    ''' </summary>
    Private Sub InstallMapZip(zipPath As String, targetDir As String)
        If Not System.IO.File.Exists(zipPath) Then Throw New Exception("下載的壓縮檔不存在：" & zipPath)

        Dim zipInfo As New System.IO.FileInfo(zipPath)
        If zipInfo.Length <= 0 Then Throw New Exception("下載的壓縮檔大小為 0：" & zipPath)
        If Not System.IO.Directory.Exists(targetDir) Then System.IO.Directory.CreateDirectory(targetDir)

        ' Downloads of different items or types that resolve to the same folder unpack one after
        ' another.
        Dim extractLock As Object = GetExtractLock(targetDir)
        SyncLock extractLock
            ExtractZipByDotNet(zipPath, targetDir)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Creates one lock object per full path on first use. The outer lock keeps the check and the
    ''' insert together.
    ''' </summary>
    Private Function GetExtractLock(targetDir As String) As Object
        Dim targetKey As String = System.IO.Path.GetFullPath(targetDir)
        SyncLock ExtractLocksSync
            If Not ExtractLocks.ContainsKey(targetKey) Then
                ExtractLocks(targetKey) = New Object()
            End If
            Return ExtractLocks(targetKey)
        End SyncLock
    End Function

    ''' <summary>
    ''' Deletes only the top-level files with the listed map extensions. Version files, other files
    ''' and subfolders such as AirPhoto are kept.
    ''' </summary>
    Private Sub DeleteExistingMapFiles(targetDir As String)
        Dim mapFileExtensions As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {".dbf", ".lbs", ".lbt", ".shp", ".shx", ".lmi", ".mwsr", ".prj", ".cpg", ".sbn", ".sbx"}
        For Each filePath As String In System.IO.Directory.GetFiles(targetDir)
            If mapFileExtensions.Contains(System.IO.Path.GetExtension(filePath)) Then
                DeleteFile(filePath)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Makes two passes over the entries. The first pass only validates every file path, since
    ''' GetSafeZipRelativePath throws on a bad one, so a bad archive fails before anything is
    ''' deleted. The second pass deletes the old map files and writes each entry, overwriting files
    ''' with the same name.
    ''' </summary>
    Private Sub ExtractZipByDotNet(zipPath As String, targetDir As String)
        Try
            Dim targetRoot As String = System.IO.Path.GetFullPath(targetDir)
            Using archive As Compression.ZipArchive = Compression.ZipFile.OpenRead(zipPath)
                ' The old map files go only once the archive has opened and each entry's path is safe.
                For Each entry In archive.Entries
                    If Not String.IsNullOrEmpty(entry.Name) Then GetSafeZipRelativePath(entry.FullName)
                Next
                DeleteExistingMapFiles(targetDir)
                For Each entry In archive.Entries
                    ' An entry with an empty Name is a directory entry. Its folder is created when
                    ' a file inside it is written.
                    If String.IsNullOrEmpty(entry.Name) Then Continue For

                    Dim relativePath As String = GetSafeZipRelativePath(entry.FullName)
                    Dim destinationPath As String = System.IO.Path.Combine(targetRoot, relativePath)
                    Dim destinationDir As String = System.IO.Path.GetDirectoryName(destinationPath)
                    If Not String.IsNullOrEmpty(destinationDir) AndAlso Not System.IO.Directory.Exists(destinationDir) Then
                        System.IO.Directory.CreateDirectory(destinationDir)
                    End If

                    Using input As System.IO.Stream = entry.Open()
                        Using output As New System.IO.FileStream(destinationPath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
                            input.CopyTo(output)
                        End Using
                    End Using
                Next
            End Using
        Catch ex As IO.InvalidDataException
            ' ZipFile raises InvalidDataException for a damaged or non-zip file. It is wrapped
            ' here with the archive path, and the original is kept as the inner exception.
            Throw New Exception("下載檔不是有效的 ZIP 壓縮檔：" & zipPath, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts an entry path to a relative Windows path. It throws when the path is blank or
    ''' rooted, or when any segment is "." or "..", or contains a colon, so the combined path cannot
    ''' leave the target folder or name a drive. Example: "sub/a.shp" gives "sub\a.shp", while
    ''' "../a.shp" and "C:x" throw.
    ''' </summary>
    Private Function GetSafeZipRelativePath(entryFullName As String) As String
        If String.IsNullOrWhiteSpace(entryFullName) Then Throw New Exception("解壓路徑不安全：" & entryFullName)
        If System.IO.Path.IsPathRooted(entryFullName) Then Throw New Exception("解壓路徑不安全：" & entryFullName)

        Dim normalizedPath As String = entryFullName.Replace("/"c, System.IO.Path.DirectorySeparatorChar).TrimStart(System.IO.Path.DirectorySeparatorChar)
        Dim pathParts As String() = normalizedPath.Split(System.IO.Path.DirectorySeparatorChar)
        For Each pathPart In pathParts
            If pathPart = ".." OrElse pathPart = "." OrElse pathPart.Contains(":") Then
                Throw New Exception("解壓路徑不安全：" & entryFullName)
            End If
        Next
        Return normalizedPath
    End Function

    ''' <summary>
    ''' Treats an HTTP 404 response, or a message containing "404" or "找不到" in the exception or any
    ''' of its inner exceptions, as a missing archive.
    ''' </summary>
    Private Function IsDownloadNotFoundError(ex As Exception) As Boolean
        If ex Is Nothing Then Return False

        Dim webEx = TryCast(ex, WebException)
        If webEx IsNot Nothing Then
            Dim response = TryCast(webEx.Response, HttpWebResponse)
            If response IsNot Nothing AndAlso response.StatusCode = HttpStatusCode.NotFound Then Return True
        End If

        Dim message As String = ex.Message
        If message.Contains("404") OrElse message.Contains("找不到") Then Return True
        If ex.InnerException IsNot Nothing Then Return IsDownloadNotFoundError(ex.InnerException)
        Return False
    End Function



    ''' <summary>
    ''' Paints ordinary headers with a flat fill, a border and left-aligned text; the two button
    ''' column headers are drawn as buttons instead.
    ''' </summary>
    Private Sub ListView1_DrawColumnHeader(sender As Object, e As DrawListViewColumnHeaderEventArgs) Handles ListView1.DrawColumnHeader
        If e.ColumnIndex = CloudAirPhotoColumnIndex Then
            DrawAirPhotoDownloadAllHeaderButton(e)
            Return
        End If
        If e.ColumnIndex = CloudLandColumnIndex Then
            DrawLandDownloadAllHeaderButton(e)
            Return
        End If
        Using backBrush As New SolidBrush(ListViewHeaderBackColor)
            e.Graphics.FillRectangle(backBrush, e.Bounds)
        End Using
        Using borderPen As New Pen(SystemColors.ControlDark)
            e.Graphics.DrawRectangle(borderPen, e.Bounds.X, e.Bounds.Y, e.Bounds.Width - 1, e.Bounds.Height - 1)
        End Using

        Dim textBounds As New Rectangle(e.Bounds.X + 4, e.Bounds.Y, e.Bounds.Width - 8, e.Bounds.Height)
        TextRenderer.DrawText(e.Graphics, e.Header.Text, ListView1.Font, textBounds, Color.Black, TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
    End Sub

    ''' <summary>
    ''' Draws the header as a button whose text turns red while a run is active, showing that the
    ''' next click cancels the run.
    ''' </summary>
    Private Sub DrawAirPhotoDownloadAllHeaderButton(e As DrawListViewColumnHeaderEventArgs)
        Using backBrush As New SolidBrush(ListViewHeaderBackColor)
            e.Graphics.FillRectangle(backBrush, e.Bounds)
        End Using

        Dim buttonBounds As New Rectangle(e.Bounds.X + 3, e.Bounds.Y + 3, Math.Max(0, e.Bounds.Width - 6), Math.Max(0, e.Bounds.Height - 6))
        ControlPaint.DrawButton(e.Graphics, buttonBounds, ButtonState.Normal)
        Dim textColor As Color = If(IsProcessingAllAirPhotoDownloads, Color.Red, Color.Black)
        TextRenderer.DrawText(e.Graphics, "航照下載(全)", ListView1.Font, buttonBounds, textColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub

    Private Sub DrawLandDownloadAllHeaderButton(e As DrawListViewColumnHeaderEventArgs)
        Using backBrush As New SolidBrush(ListViewHeaderBackColor)
            e.Graphics.FillRectangle(backBrush, e.Bounds)
        End Using

        Dim buttonBounds As New Rectangle(e.Bounds.X + 3, e.Bounds.Y + 3, Math.Max(0, e.Bounds.Width - 6), Math.Max(0, e.Bounds.Height - 6))
        ControlPaint.DrawButton(e.Graphics, buttonBounds, ButtonState.Normal)
        Dim textColor As Color = If(IsProcessingAllLandDownloads, Color.Red, Color.Black)
        TextRenderer.DrawText(e.Graphics, "地籍下載(全)", ListView1.Font, buttonBounds, textColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub

    ''' <summary>
    ''' The index check only guards the call; the whole control is then invalidated, not just the
    ''' header.
    ''' </summary>
    Private Sub InvalidateDownloadHeader(columnIndex As Integer)
        If columnIndex < 0 OrElse columnIndex >= ListView1.Columns.Count Then Return
        ListView1.Invalidate()
    End Sub


    ''' <summary>
    ''' Rows use default drawing, and only the cells in the button columns are painted by hand.
    ''' </summary>
    Private Sub ListView1_DrawItem(sender As Object, e As DrawListViewItemEventArgs) Handles ListView1.DrawItem
        e.DrawDefault = True
    End Sub

    Private Sub ListView1_DrawSubItem(sender As Object, e As DrawListViewSubItemEventArgs) Handles ListView1.DrawSubItem
        If IsDownloadButtonColumn(e.ColumnIndex) Then
            DrawDownloadButtonSubItem(e)
            Return
        End If

        e.DrawDefault = True
    End Sub

    ''' <summary>
    ''' Tracks the hovered button cell and repaints only the old and new cells when it changes, so
    ''' moving within one cell causes no redraw.
    ''' </summary>
    Private Sub ListView1_MouseMove(sender As Object, e As MouseEventArgs) Handles ListView1.MouseMove
        Dim info As ListViewHitTestInfo = ListView1.HitTest(e.Location)
        Dim newItem As ListViewItem = info.Item
        Dim newColumnIndex As Integer = -1

        If newItem IsNot Nothing AndAlso info.SubItem IsNot Nothing Then
            newColumnIndex = newItem.SubItems.IndexOf(info.SubItem)
            If Not IsDownloadButtonColumn(newColumnIndex) Then newColumnIndex = -1
        End If

        If newItem Is HoveredDownloadItem AndAlso newColumnIndex = HoveredDownloadColumnIndex Then Return

        Dim oldItem As ListViewItem = HoveredDownloadItem
        Dim oldColumnIndex As Integer = HoveredDownloadColumnIndex
        HoveredDownloadItem = newItem
        HoveredDownloadColumnIndex = newColumnIndex

        If oldItem IsNot Nothing AndAlso IsDownloadButtonColumn(oldColumnIndex) Then InvalidateDownloadCell(oldItem, oldColumnIndex)
        If newItem IsNot Nothing AndAlso IsDownloadButtonColumn(newColumnIndex) Then InvalidateDownloadCell(newItem, newColumnIndex)
    End Sub

    ''' <summary>
    ''' Clears the hover and repaints the last hovered cell, so it does not stay in the flat style.
    ''' </summary>
    Private Sub ListView1_MouseLeave(sender As Object, e As EventArgs) Handles ListView1.MouseLeave
        If HoveredDownloadItem Is Nothing Then Return

        Dim oldItem As ListViewItem = HoveredDownloadItem
        Dim oldColumnIndex As Integer = HoveredDownloadColumnIndex
        HoveredDownloadItem = Nothing
        HoveredDownloadColumnIndex = -1
        InvalidateDownloadCell(oldItem, oldColumnIndex)
    End Sub

    Private Function IsDownloadButtonColumn(columnIndex As Integer) As Boolean
        Return columnIndex = CloudAirPhotoColumnIndex OrElse columnIndex = CloudLandColumnIndex
    End Function

    ''' <summary>
    ''' Draws the cell as a button showing the subitem's text and color, using the flat style for
    ''' the hovered cell. An empty ForeColor falls back to black.
    ''' </summary>
    Private Sub DrawDownloadButtonSubItem(e As DrawListViewSubItemEventArgs)
        Dim buttonBounds As Rectangle = GetDownloadButtonBounds(e.Bounds)
        If buttonBounds.Width <= 0 OrElse buttonBounds.Height <= 0 Then Return

        Dim textColor As Color = e.SubItem.ForeColor
        If textColor.IsEmpty Then textColor = Color.Black

        Dim state As ButtonState = ButtonState.Normal
        If e.Item Is HoveredDownloadItem AndAlso HoveredDownloadColumnIndex = e.ColumnIndex Then
            state = ButtonState.Flat
        End If

        ControlPaint.DrawButton(e.Graphics, buttonBounds, state)
        TextRenderer.DrawText(e.Graphics, e.SubItem.Text, ListView1.Font, buttonBounds, textColor, TextFormatFlags.EndEllipsis Or TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
    End Sub

    ''' <summary>
    ''' Insets the button 6 pixels on the left and right and centers it vertically with 2 pixels
    ''' above and below. Example: a 100 by 36 cell gives a button at Left + 6, 88 wide and 32 tall,
    ''' starting 2 pixels down.
    ''' </summary>
    Private Function GetDownloadButtonBounds(cellBounds As Rectangle) As Rectangle
        Dim buttonHeight As Integer = Math.Max(0, cellBounds.Height - (DownloadButtonVerticalPadding * 2))
        Dim buttonY As Integer = cellBounds.Top + (cellBounds.Height - buttonHeight) \ 2
        Return New Rectangle(cellBounds.Left + 6, buttonY, Math.Max(0, cellBounds.Width - 12), buttonHeight)
    End Function

    ''' <summary>
    ''' Builds the cell rectangle from the summed widths of the earlier columns, starting at x = 0,
    ''' and the row's vertical bounds. Example: widths of 208, 120 and 112 put column 3 at x = 440.
    ''' </summary>
    Private Function GetSubItemBounds(item As ListViewItem, columnIndex As Integer) As Rectangle
        If item Is Nothing OrElse columnIndex < 0 OrElse columnIndex >= ListView1.Columns.Count Then Return Rectangle.Empty

        Dim rowBounds As Rectangle = item.GetBounds(ItemBoundsPortion.Entire)
        Dim cellLeft As Integer = 0
        For i As Integer = 0 To columnIndex - 1
            cellLeft += ListView1.Columns(i).Width
        Next
        Return New Rectangle(cellLeft, rowBounds.Top, ListView1.Columns(columnIndex).Width, rowBounds.Height)
    End Function

    ''' <summary>
    ''' Only button columns are repainted here, and an empty rectangle means the row or column is
    ''' unknown.
    ''' </summary>
    Private Sub InvalidateDownloadCell(item As ListViewItem, columnIndex As Integer)
        If item Is Nothing OrElse Not IsDownloadButtonColumn(columnIndex) Then Return

        Dim cellBounds As Rectangle = GetSubItemBounds(item, columnIndex)
        If cellBounds.IsEmpty Then Return
        ListView1.Invalidate(cellBounds)
    End Sub

    ''' <summary>
    ''' DoubleBuffered is a protected Control property, so it is set through reflection.
    ''' </summary>
    Private Sub EnableListViewDoubleBuffer(listView As ListView)
        Dim prop As Reflection.PropertyInfo = GetType(Control).GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        If prop IsNot Nothing Then
            prop.SetValue(listView, True, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Produces the running button text, for example the type name followed by "(42%)", or an
    ''' unpacking label while the item's status says it is unpacking.
    ''' </summary>
    Private Function GetDownloadButtonText(task As CloudDownloadTask) As String
        If task.Item.Status = "解壓縮" Then Return task.TypeName & "(解壓縮中)"
        Return task.TypeName & "(" & task.Progress & "%)"
    End Function

    ''' <summary>
    ''' Writes the status and button text only when they differ from what is shown, colors a running
    ''' button red, and repaints that cell. Column 2 is the status column.
    ''' </summary>
    Private Sub UpdateCloudItemView(task As CloudDownloadTask)
        If task Is Nothing OrElse task.Item.ListViewItem Is Nothing Then Return

        Dim item As CloudMapItem = task.Item
        Dim statusChanged As Boolean = item.ListViewItem.SubItems(2).Text <> item.Status
        Dim buttonText As String = GetDownloadButtonText(task)
        Dim progressChanged As Boolean = item.ListViewItem.SubItems(task.ColumnIndex).Text <> buttonText
        If Not statusChanged AndAlso Not progressChanged Then Return

        ListView1.BeginUpdate()
        Try
            If statusChanged Then item.ListViewItem.SubItems(2).Text = item.Status

            If progressChanged Then
                item.ListViewItem.SubItems(task.ColumnIndex).Text = buttonText
                item.ListViewItem.SubItems(task.ColumnIndex).ForeColor = Color.Red
            End If
        Finally
            ListView1.EndUpdate()
        End Try

        If progressChanged Then InvalidateDownloadCell(item.ListViewItem, task.ColumnIndex)
    End Sub

    ''' <summary>
    ''' Skips the write when the status cell already shows the same text, which avoids a BeginUpdate
    ''' cycle on every progress step.
    ''' </summary>
    Private Sub UpdateCloudItemStatus(item As CloudMapItem)
        If item Is Nothing OrElse item.ListViewItem Is Nothing Then Return
        If item.ListViewItem.SubItems(2).Text = item.Status Then Return

        ListView1.BeginUpdate()
        Try
            item.ListViewItem.SubItems(2).Text = item.Status
        Finally
            ListView1.EndUpdate()
        End Try
    End Sub

    ''' <summary>
    ''' Restores the stored idle text and color of a button column. Indexes below the first button
    ''' column are ignored, so the name, version and status cells are never overwritten.
    ''' </summary>
    Private Sub ResetDownloadSubItem(item As CloudMapItem, columnIndex As Integer, typeName As String)
        If item Is Nothing OrElse item.ListViewItem Is Nothing Then Return
        If columnIndex < CloudAirPhotoColumnIndex OrElse columnIndex >= item.ListViewItem.SubItems.Count Then Return

        item.ListViewItem.SubItems(columnIndex).Text = GetDefaultDownloadButtonText(item, columnIndex, typeName)
        item.ListViewItem.SubItems(columnIndex).ForeColor = GetDefaultDownloadButtonForeColor(item, columnIndex)
        InvalidateDownloadCell(item.ListViewItem, columnIndex)
    End Sub

    ''' <summary>
    ''' Uses the same column guard as ResetDownloadSubItem.
    ''' </summary>
    Private Sub SetDownloadSubItemComplete(item As CloudMapItem, columnIndex As Integer, typeName As String)
        If item Is Nothing OrElse item.ListViewItem Is Nothing Then Return
        If columnIndex < CloudAirPhotoColumnIndex OrElse columnIndex >= item.ListViewItem.SubItems.Count Then Return

        item.ListViewItem.SubItems(columnIndex).Text = typeName & "(ok)"
        item.ListViewItem.SubItems(columnIndex).ForeColor = Color.Blue
        InvalidateDownloadCell(item.ListViewItem, columnIndex)
    End Sub

    ''' <summary>
    ''' Reads AuthApiUrl from the application settings, trimmed, and falls back to the built-in
    ''' default when the setting is blank.
    ''' </summary>
    Private Function GetAuthApiUrl() As String
        Dim configuredUrl As String = System.Configuration.ConfigurationManager.AppSettings("AuthApiUrl")
        If String.IsNullOrWhiteSpace(configuredUrl) Then Return DefaultAuthApiUrl
        Return configuredUrl.Trim()
    End Function

    ''' <summary>
    ''' Any server message containing "到期" is treated as an expired service.
    ''' </summary>
    Private Function IsServiceExpiredMessage(message As String) As Boolean
        If String.IsNullOrWhiteSpace(message) Then Return False
        Return message.Contains("到期")
    End Function

    ''' <summary>
    ''' Builds the expiry dialog text, including the year, month and day when the server message
    ''' contains a date.
    ''' </summary>
    Private Function GetServiceExpiredMessage(apiMessage As String) As String
        Dim expiryDate As DateTime
        If TryParseExpiredDateFromMessage(apiMessage, expiryDate) Then
            Return "「圖資更新服務已於 " & expiryDate.Year & " 年 " & expiryDate.Month & " 月 " & expiryDate.Day & " 日到期。後續系統維護與支援事宜，請與原服務廠商聯繫，以確保相關作業能持續順利進行。」"
        End If
        Return "「圖資更新服務已到期。後續系統維護與支援事宜，請與原服務廠商聯繫，以確保相關作業能持續順利進行。」"
    End Function

    ''' <summary>
    ''' Custom Yes/No dialog with larger text. The label's height is measured for word wrap at a
    ''' width of 272, and the buttons are centered below the taller of the icon and the label in a
    ''' client area 379 wide. Enter answers Yes and Esc answers No.
    ''' </summary>
    Private Function ShowLandMapLatestDownloadConfirm(mapDisplayName As String) As DialogResult
        Const messageText As String = "您電腦中的「{0}」地籍圖資已經是最新版(與雲端圖資版本相同),是否要繼續下載?"
        Dim content As String = String.Format(messageText, mapDisplayName)

        Using messageFont As New Font("微軟正黑體", 10.8!, FontStyle.Regular, GraphicsUnit.Point), dialog As New Form()
            dialog.Text = "提醒"
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.MaximizeBox = False
            dialog.MinimizeBox = False
            dialog.ShowInTaskbar = False

            Dim messageHeight As Integer = TextRenderer.MeasureText(content, messageFont, New Size(272, Integer.MaxValue), TextFormatFlags.WordBreak).Height

            Dim iconBox As New PictureBox()
            iconBox.Image = SystemIcons.Question.ToBitmap()
            iconBox.SizeMode = PictureBoxSizeMode.CenterImage
            iconBox.Location = New Point(27, 29)
            iconBox.Size = New Size(38, 38)

            Dim messageLabel As New Label()
            messageLabel.Text = content
            messageLabel.Font = messageFont
            messageLabel.Location = New Point(78, 29)
            messageLabel.Size = New Size(272, Math.Max(38, messageHeight))

            Dim noButton As New Button()
            noButton.Text = "否(N)"
            noButton.Font = messageFont
            noButton.DialogResult = DialogResult.No
            noButton.Size = New Size(102, 34)

            Dim yesButton As New Button()
            yesButton.Text = "是(Y)"
            yesButton.Font = messageFont
            yesButton.DialogResult = DialogResult.Yes
            yesButton.Size = New Size(102, 34)

            Dim buttonGap As Integer = 16
            Dim buttonTop As Integer = Math.Max(iconBox.Bottom, messageLabel.Bottom) + 26
            Dim buttonsWidth As Integer = yesButton.Width + buttonGap + noButton.Width
            ' Example: 102 + 16 + 102 = 220, so the Yes button starts at (379 - 220) \ 2 = 79.
            Dim buttonLeft As Integer = (379 - buttonsWidth) \ 2
            yesButton.Location = New Point(buttonLeft, buttonTop)
            noButton.Location = New Point(yesButton.Right + buttonGap, buttonTop)
            dialog.ClientSize = New Size(379, noButton.Bottom + 19)

            dialog.Controls.Add(iconBox)
            dialog.Controls.Add(messageLabel)
            dialog.Controls.Add(yesButton)
            dialog.Controls.Add(noButton)
            dialog.AcceptButton = yesButton
            dialog.CancelButton = noButton

            Return dialog.ShowDialog(Me)
        End Using
    End Function

    ''' <summary>
    ''' Uses the first "yyyy-m-d" pattern in the message. A match that is not a real calendar day
    ''' makes the DateTime constructor throw ArgumentOutOfRangeException.
    ''' </summary>
    Private Function TryParseExpiredDateFromMessage(message As String, ByRef expiryDate As DateTime) As Boolean
        If String.IsNullOrWhiteSpace(message) Then Return False
        Dim match As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(message, "(\d{4})-(\d{1,2})-(\d{1,2})")
        If Not match.Success Then Return False
        Dim yearValue As Integer = Integer.Parse(match.Groups(1).Value)
        Dim monthValue As Integer = Integer.Parse(match.Groups(2).Value)
        Dim dayValue As Integer = Integer.Parse(match.Groups(3).Value)
        expiryDate = New DateTime(yearValue, monthValue, dayValue)
        Return True
    End Function

    ''' <summary>
    ''' One-button message dialog 488 pixels wide, with the label height measured for word wrap.
    ''' Both Enter and Esc close it.
    ''' </summary>
    Private Sub ShowVerifyResultMessage(message As String)
        Using messageFont As New Font("微軟正黑體", 12.0!, FontStyle.Regular, GraphicsUnit.Point), dialog As New Form()
            dialog.Text = "驗證結果"
            dialog.FormBorderStyle = FormBorderStyle.FixedDialog
            dialog.StartPosition = FormStartPosition.CenterParent
            dialog.MaximizeBox = False
            dialog.MinimizeBox = False
            dialog.ShowInTaskbar = False

            Dim messageHeight As Integer = TextRenderer.MeasureText(message, messageFont, New Size(440, Integer.MaxValue), TextFormatFlags.WordBreak).Height
            Dim messageLabel As New Label()
            messageLabel.Text = message
            messageLabel.Font = messageFont
            messageLabel.Location = New Point(24, 24)
            messageLabel.Size = New Size(440, messageHeight)

            Dim okButton As New Button()
            okButton.Text = "確定"
            okButton.Font = messageFont
            okButton.DialogResult = DialogResult.OK
            okButton.Size = New Size(96, 34)
            okButton.Location = New Point(464 - okButton.Width, messageLabel.Bottom + 20)

            dialog.ClientSize = New Size(488, okButton.Bottom + 24)
            dialog.Controls.Add(messageLabel)
            dialog.Controls.Add(okButton)
            dialog.AcceptButton = okButton
            dialog.CancelButton = okButton
            dialog.ShowDialog(Me)
        End Using
    End Sub
End Class
