Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' One test's world: /Renvaria/LandMap/測試縣/, the map service stand-in with its own data folder,
' Form1 shown as the program shows it, and every modal dialog closed and its text kept.
Friend Class Harness
    Implements IDisposable

    ''' <summary>
    ''' City, Version and LandMapRoot build every served zip path and local town folder the tests
    ''' use.
    ''' </summary>
    Public Const City As String = "測試縣"
    Public Const Version As String = "2026B"
    Public Const LandMapRoot As String = "/Renvaria/LandMap/"
    Public Shared ReadOnly RememberFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Common Files\Macrovision\SafeCast\Product Licenses\dataupdateID.dat")

    ''' <summary>
    ''' Text of each modal dialog, once per dialog, in the order the timer first saw them.
    ''' </summary>
    Public ReadOnly Dialogs As New List(Of String)
    ''' <summary>
    ''' Button captions to click, consumed in order by CloseDialogs; an answer stays queued until a
    ''' dialog shows a button with exactly that caption.
    ''' </summary>
    Public ReadOnly Answers As New Queue(Of String)
    ''' <summary>
    ''' A fresh GUID folder per harness, so each test's accounts and zips are apart.
    ''' </summary>
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "mapservice-" & Guid.NewGuid().ToString("N"))
    Public Form As Form1
    ''' <summary>
    ''' The outermost of /Renvaria, LandMapRoot and its City folder that was missing at start;
    ''' Dispose deletes it recursively, so nothing that existed before the test is removed.
    ''' </summary>
    Private ReadOnly MadeDir As String
    ''' <summary>
    ''' The remembered-account file as it was before the test, restored by Dispose.
    ''' </summary>
    Private ReadOnly SavedRemember As Byte()
    ''' <summary>
    ''' Lets each dialog be recorded once although the timer ticks every 50 ms while it stays open.
    ''' </summary>
    Private ReadOnly SeenDialogs As New HashSet(Of Form)
    ''' <summary>
    ''' A Windows Forms timer ticks through the message loop, so it also fires inside a modal
    ''' dialog's own loop and during Pump's DoEvents.
    ''' </summary>
    Private ReadOnly DialogTimer As New System.Windows.Forms.Timer With {.Interval = 50}
    Private ReadOnly OldContext As SynchronizationContext = SynchronizationContext.Current
    Private StandIn As Process

    Public Sub New(Optional withRenvaria As Boolean = True)
        ' Work posted to the current synchronization context then runs on this thread when
        ' messages are pumped; the old context is put back in Dispose.
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        ' Only the first missing level is recorded and, with withRenvaria, created; deeper levels
        ' are made later by WriteLocal or the form.
        For Each dir As String In {"/Renvaria", LandMapRoot, LandMapRoot & City}
            If Directory.Exists(dir) Then Continue For
            If withRenvaria Then Directory.CreateDirectory(dir)
            MadeDir = dir
            Exit For
        Next
        ' Refuses to run when 測試縣 already exists, since Dispose would otherwise delete folders it
        ' did not make.
        If withRenvaria AndAlso MadeDir Is Nothing Then Throw New InvalidOperationException(LandMapRoot & City & " already exists")
        ' Each test starts without a remembered account.
        If File.Exists(RememberFile) Then
            SavedRemember = File.ReadAllBytes(RememberFile)
            File.Delete(RememberFile)
        End If
        Directory.CreateDirectory(DataFolder)
        AddHandler DialogTimer.Tick, AddressOf CloseDialogs
        DialogTimer.Start()
    End Sub

    Public Function ShowForm() As Form1
        Form = New Form1()
        Form.Show()
        ' Runs the messages queued by showing the form, so startup work and any startup dialog
        ' happen before the caller asserts.
        Application.DoEvents()
        Return Form
    End Function

    ' Starts the stand-in as the README does: mono MapService.exe <port> <data folder>.
    Public Sub StartStandIn(ParamArray accountLines As String())
        File.WriteAllLines(Path.Combine(DataFolder, "accounts.txt"), accountLines)
        ' Port 8766 here and in the poll below must agree; accounts.txt is written first because
        ' the service reads it on each sign-in.
        StandIn = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MapService.exe") & """ 8766 """ & DataFolder & """") With {.UseShellExecute = False})
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' Polls every 100 ms until a TCP connect succeeds, rethrowing the socket error after 20
        ' seconds.
        Do
            Try
                Using client As New Net.Sockets.TcpClient("127.0.0.1", 8766)
                End Using
                Return
            Catch ex As Net.Sockets.SocketException
                If sw.Elapsed.TotalSeconds > 20 Then Throw
                Thread.Sleep(100)
            End Try
        Loop
    End Sub

    Public Sub StopStandIn()
        ' No-op when never started or already exited; waiting for exit means the port no longer
        ' answers when the call returns.
        If StandIn Is Nothing OrElse StandIn.HasExited Then Return
        StandIn.Kill()
        StandIn.WaitForExit()
    End Sub

    ' Where the server keeps a town's map zip: <remoteFolder>/<version>/<City-Town>.zip, its folder made.
    Public Function ServedZipPath(remoteFolder As String, town As String) As String
        ' E.g. ("Airphoto", "甲鎮") gives DataFolder/Airphoto/2026B/測試縣-甲鎮.zip, the path the service
        ' serves as /Airphoto/2026B/測試縣-甲鎮.zip.
        Dim zipPath As String = Path.Combine(DataFolder, remoteFolder, Version, City & "-" & town & ".zip")
        Directory.CreateDirectory(Path.GetDirectoryName(zipPath))
        Return zipPath
    End Function

    ' A map zip on the server, last modified on lastModified.
    Public Sub ServeZip(remoteFolder As String, town As String, lastModified As String, ParamArray entryNames As String())
        Dim zipPath As String = ServedZipPath(remoteFolder, town)
        Using archive As ZipArchive = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            For Each name As String In entryNames
                ' Each entry's content is its own name, so extracted files are small and
                ' recognisable.
                Using writer As New StreamWriter(archive.CreateEntry(name).Open())
                    writer.Write(name)
                End Using
            Next
        End Using
        ' The service sends this time as Last-Modified; the download tests expect that date in
        ' version.txt or land_version.txt afterwards.
        File.SetLastWriteTimeUtc(zipPath, Date.Parse(lastModified))
    End Sub

    Public Shared Function TownDir(town As String) As String
        ' E.g. TownDir("甲鎮") is "/Renvaria/LandMap/測試縣/甲鎮/", ending in "/" so callers append file
        ' names directly.
        Return LandMapRoot & City & "/" & town & "/"
    End Function

    Public Shared Sub WriteLocal(filePath As String, text As String)
        Directory.CreateDirectory(Path.GetDirectoryName(filePath))
        File.WriteAllText(filePath, text)
    End Sub

    Public Sub SignIn(account As String, password As String)
        Form.TextBox1.Text = account
        Form.TextBox2.Text = password
        Form.Button1.PerformClick()
    End Sub

    Private Function TownItem(town As String) As ListViewItem
        ' Items are named City-Town; First throws when the town is not listed.
        Return Form.ListView1.Items.Cast(Of ListViewItem).First(Function(i) i.Text = City & "-" & town)
    End Function

    Public Function Row(town As String) As String()
        ' Element 0 is the item text, then one string per column subitem.
        Return TownItem(town).SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(s) s.Text).ToArray()
    End Function

    ' Raises ListView1's own mouse-down in the middle of a town's cell, then (unless told not to) pumps until no download runs.
    Public Sub ClickCell(town As String, column As Integer, Optional thenPump As Boolean = True)
        ' The middle of the subitem's bounds, so the form's hit test finds that column as for a
        ' real click.
        Dim bounds As Rectangle = TownItem(town).SubItems(column).Bounds
        Raise("OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, bounds.X + bounds.Width \ 2, bounds.Y + bounds.Height \ 2, 0))
        If thenPump Then PumpUntilIdle()
    End Sub

    ' Raises ListView1's own column click on a header, then (unless told not to) pumps until its summary dialog has been shown.
    Public Sub ClickHeader(column As Integer, Optional thenPump As Boolean = True)
        ' Only dialogs after this count are searched, so an earlier summary does not end the wait.
        Dim before As Integer = Dialogs.Count
        Raise("OnColumnClick", New ColumnClickEventArgs(column))
        If Not thenPump Then Return
        Pump(Function() Dialogs.Skip(before).Any(Function(d) d.Contains("已完成")))
        PumpUntilIdle()
    End Sub

    Private Sub Raise(methodName As String, args As EventArgs)
        ' The protected ListView method raises the event to Form1's handlers as the control itself
        ' would.
        GetType(ListView).GetMethod(methodName, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Form.ListView1, {args})
    End Sub

    Public Sub PumpUntilIdle()
        ' Waits up to 20 seconds for GroupBox5 to show its list-loaded caption again, then pumps
        ' 300 ms more so trailing dialogs and row updates land.
        Pump(Function() Form.GroupBox5.Text = "雲端圖資更新 - 清單載入完成")
        Pump(Function() False, 300)
    End Sub

    Public Sub Pump(done As Func(Of Boolean), Optional milliseconds As Integer = 20000)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While Not done()
            ' Timeouts of 20 seconds or more throw with every dialog seen so far; shorter ones
            ' just end the pumping.
            If sw.ElapsedMilliseconds > milliseconds Then
                If milliseconds >= 20000 Then Throw New TimeoutException(String.Join(" | ", Dialogs))
                Return
            End If
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    ' Keeps each modal dialog's text (a message box draws its text itself, from a field of its own class),
    ' then clicks the next queued answer button on it, or closes it.
    Private Sub CloseDialogs(sender As Object, e As EventArgs)
        ' A copy, since closing a dialog changes OpenForms; non-modal forms such as Form1 are
        ' skipped.
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToList()
            If Not dialog.Modal OrElse Not SeenDialogs.Add(dialog) Then Continue For
            Dim texts As New List(Of String) From {dialog.Text}
            texts.AddRange(dialog.Controls.Cast(Of Control).Select(Function(c) c.Text))
            ' Fields declared on the dialog's own class only, read with reflection.
            For Each field As FieldInfo In dialog.GetType().GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                If field.FieldType Is GetType(String) Then texts.Add(CStr(field.GetValue(dialog)))
            Next
            Dialogs.Add(String.Join(" ", texts))
            Dim answer As Button = dialog.Controls.OfType(Of Button).FirstOrDefault(Function(b) Answers.Count > 0 AndAlso b.Text = Answers.Peek())
            ' With no queued answer matching a button, the dialog is closed and the queue is left
            ' as it was.
            If answer Is Nothing Then
                dialog.Close()
            Else
                Answers.Dequeue()
                answer.PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer stops first so it no longer touches forms being disposed.
        DialogTimer.Stop()
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            f.Close()
            f.Dispose()
        Next
        StopStandIn()
        Directory.Delete(DataFolder, True)
        ' Form1 leaves a cancelled or failed download's zip in its temp folder.
        Dim downloadTemp As String = Path.Combine(Path.GetTempPath(), "PadGISMapUpdate")
        If Directory.Exists(downloadTemp) Then Directory.Delete(downloadTemp, True)
        If MadeDir IsNot Nothing AndAlso Directory.Exists(MadeDir) Then Directory.Delete(MadeDir, True)
        ' Any file the test wrote is removed, then the one found at start is written back.
        If File.Exists(RememberFile) Then File.Delete(RememberFile)
        If SavedRemember IsNot Nothing Then File.WriteAllBytes(RememberFile, SavedRemember)
        SynchronizationContext.SetSynchronizationContext(OldContext)
    End Sub
End Class
