''' <summary>
''' Drives Form1's sign-in against the map service process that Harness starts. Each test writes the
''' account lines the service reads, shows the form, fills TextBox1 and TextBox2 and clicks Button1.
''' It then checks the town rows, the captured dialog texts, Button1's caption and whether the boxes
''' are enabled. The remember-account test also reads and rewrites Harness.RememberFile to see what
''' Form1 keeps and loads at start.
''' </summary>
Public Class CloudAccountTests
    ''' <summary>
    ''' Split on tabs by the service: account, password, an end date far ahead, then the granted
    ''' City-Town names, here 測試縣-甲鎮 and 測試縣-乙鄉.
    ''' </summary>
    Private Const Demo As String = "demo" & vbTab & "pw" & vbTab & "2099-12-31" & vbTab & Harness.City & "-甲鎮," & Harness.City & "-乙鄉"

    ' 甲鎮: orthophotos newer on the server than version.txt, cadastral maps as new as land_version.txt.
    ' 乙鄉: no orthophotos on the server, cadastral maps never downloaded.
    Private Shared Sub ServeTwoTowns(h As Harness)
        h.ServeZip("Airphoto", "甲鎮", "2026-03-01", "ortho.tif")
        h.ServeZip("landmaps", "甲鎮", "2026-03-01", "parcel.shp")
        h.ServeZip("landmaps", "乙鄉", "2026-03-01", "parcel.shp")
        Harness.WriteLocal(Harness.TownDir("甲鎮") & "AirPhoto/version.txt", "2026-01-01")
        Harness.WriteLocal(Harness.TownDir("甲鎮") & "land_version.txt", "2026-03-01")
        h.StartStandIn(Demo)
    End Sub

    <Fact>
    Public Sub SignIn_ListsTheTownsWithTheirVersionStates()
        Using h As New Harness()
            ServeTwoTowns(h)
            h.ShowForm()
            h.SignIn("demo", "pw")

            Assert.Empty(h.Dialogs)
            ' Columns are name, version (the service's newest folder, Harness.Version), status,
            ' orthophoto state and cadastral state; 甲鎮's served 2026-03-01 is later than its
            ' version.txt 2026-01-01 but equal to its land_version.txt.
            Assert.Equal({Harness.City & "-甲鎮", Harness.Version, "待下載", "航照(新)", "地籍"}, h.Row("甲鎮"))
            Assert.Equal({Harness.City & "-乙鄉", Harness.Version, "待下載", "航照(無)", "地籍(新)"}, h.Row("乙鄉"))
            Assert.Equal("登出/離開", h.Form.Button1.Text)
            Assert.False(h.Form.TextBox1.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SignIn_ErrorsAreShownAndLeaveTheListEmpty()
        Using h As New Harness()
            ' The second account's end date is already past, so the service refuses it with its
            ' expiry date.
            h.StartStandIn(Demo, "old" & vbTab & "pw" & vbTab & "2020-05-06" & vbTab & Harness.City & "-甲鎮")
            h.ShowForm()

            h.SignIn("demo", "")
            Assert.Contains("請輸入帳號及密碼", h.Dialogs.Last())
            h.SignIn("demo", "wrong")
            Assert.Contains("驗證失敗", h.Dialogs.Last())
            h.SignIn("old", "pw")
            Assert.Contains("圖資更新服務已於 2020 年 5 月 6 日到期", h.Dialogs.Last())
            ' With the service process killed, even the valid account cannot connect.
            h.StopStandIn()
            h.SignIn("demo", "pw")
            Assert.Contains("連線或驗證失敗", h.Dialogs.Last())

            ' One dialog per failed attempt, and none of them filled the list or switched Button1
            ' to its signed-in caption.
            Assert.Equal(4, h.Dialogs.Count)
            Assert.Empty(h.Form.ListView1.Items)
            Assert.Equal("登入", h.Form.Button1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub SignOut_ClearsTheListAndFreesTheFields()
        Using h As New Harness()
            ServeTwoTowns(h)
            h.ShowForm()
            h.SignIn("demo", "pw")
            ' Button1 carries the sign-out caption after a sign-in, so this click signs out.
            h.Form.Button1.PerformClick()

            Assert.Empty(h.Form.ListView1.Items)
            Assert.True(h.Form.TextBox1.Enabled)
            Assert.True(h.Form.TextBox2.Enabled)
            Assert.Equal("登入", h.Form.Button1.Text)
        End Using
    End Sub

    <Fact>
    Public Sub RememberAccount_IsKeptOnSignInReadBackAtStartAndDeletedWhenUnticked()
        Using h As New Harness()
            ServeTwoTowns(h)
            h.ShowForm()
            h.Form.chkRememberAccount.Checked = True
            h.SignIn("demo", "pw")
            ' The account name must not be kept as plain text.
            Assert.DoesNotContain("demo", File.ReadAllText(Harness.RememberFile))
            h.Form.Close()

            Dim again As Form1 = h.ShowForm()
            Assert.True(again.chkRememberAccount.Checked)
            Assert.Equal("demo", again.TextBox1.Text)
            Assert.Equal("pw", again.TextBox2.Text)

            ' Unticking is expected to delete the file at once and clear both boxes.
            again.chkRememberAccount.Checked = False
            Assert.False(File.Exists(Harness.RememberFile))
            Assert.Equal("", again.TextBox1.Text)
            Assert.Equal("", again.TextBox2.Text)
            again.Close()

            ' A file kept in plain lines by an earlier version is still read back.
            File.WriteAllLines(Harness.RememberFile, {"demo", "pw"}, Text.Encoding.UTF8)
            Dim earlier As Form1 = h.ShowForm()
            Assert.Equal({"demo", "pw"}, {earlier.TextBox1.Text, earlier.TextBox2.Text})
        End Using
    End Sub
End Class
