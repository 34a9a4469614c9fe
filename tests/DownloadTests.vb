''' <summary>
''' Exercises the download columns of Form1's town list. SignedIn starts the map service with one
''' account granted the given towns and signs in. Each test then clicks a town's cell or a column
''' header through Harness and checks the files under the town folder, the version files, the row
''' texts and the captured dialogs. Served zips carry a fixed date, and local version files written
''' beforehand make a town newer, current or missing on the server. Answers queued on the harness
''' settle the yes/no prompts, and a click without pumping lets a second click land while a download
''' still runs.
''' </summary>
Public Class DownloadTests
    ''' <summary>
    ''' Column indexes in each row: 0 name, 1 version, 2 status, 3 orthophotos, 4 cadastral maps.
    ''' </summary>
    Private Const AirPhotoColumn As Integer = 3
    Private Const LandColumn As Integer = 4

    Private Shared Function SignedIn(h As Harness, ParamArray towns As String()) As Harness
        ' E.g. towns 甲鎮, 乙鄉 give the access field "測試縣-甲鎮,測試縣-乙鄉"; the end date 2099-12-31 keeps
        ' the account from expiring.
        h.StartStandIn("demo" & vbTab & "pw" & vbTab & "2099-12-31" & vbTab & String.Join(",", towns.Select(Function(t) Harness.City & "-" & t)))
        h.ShowForm()
        h.SignIn("demo", "pw")
        Return h
    End Function

    <Fact>
    Public Sub AirPhoto_DownloadsOneTownThenSaysLatestAndMarksMissingTowns()
        Using h As New Harness()
            h.ServeZip("Airphoto", "甲鎮", "2026-03-01", "ortho.tif", "ortho.tfw")
            Dim airPhotoDir As String = Harness.TownDir("甲鎮") & "AirPhoto/"
            Harness.WriteLocal(airPhotoDir & "old.shp", "old")
            SignedIn(h, "甲鎮", "乙鄉")

            h.ClickCell("甲鎮", AirPhotoColumn)
            ' The stale old.shp is gone: the folder holds just the two zip entries plus the
            ' version.txt written from the zip's date.
            Assert.Equal({"ortho.tfw", "ortho.tif", "version.txt"}, Directory.GetFiles(airPhotoDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToArray())
            Assert.Equal("2026-03-01", File.ReadAllText(airPhotoDir & "version.txt").Trim())
            Assert.Equal("完成", h.Row("甲鎮")(2))
            Assert.Equal("航照(ok)", h.Row("甲鎮")(AirPhotoColumn))
            Assert.Empty(h.Dialogs)

            ' With version.txt now equal to the served date, the click must not download again, so
            ' the deleted file stays missing.
            File.Delete(airPhotoDir & "ortho.tif")
            h.ClickCell("甲鎮", AirPhotoColumn)
            Assert.Contains("已經是最新版", h.Dialogs.Single())
            Assert.Equal("已是最新版", h.Row("甲鎮")(2))
            Assert.False(File.Exists(airPhotoDir & "ortho.tif"))

            ' 乙鄉 has no served orthophoto zip, so its click only reports that and marks the cell.
            h.ClickCell("乙鄉", AirPhotoColumn)
            Assert.Contains("資料不存在", h.Dialogs.Last())
            Assert.Equal("航照(無)", h.Row("乙鄉")(AirPhotoColumn))
        End Using
    End Sub

    <Fact>
    Public Sub Land_DownloadsIntoTheTownFolderAndAsksBeforeDownloadingTheLatestAgain()
        Using h As New Harness()
            h.ServeZip("landmaps", "乙鄉", "2026-03-01", "parcel.shp", "parcel.dbf")
            Dim townDir As String = Harness.TownDir("乙鄉")
            Harness.WriteLocal(townDir & "old.dbf", "old")
            ' old.dbf is expected to be replaced away by the download while notes.txt survives, so
            ' the town folder is not simply emptied.
            Harness.WriteLocal(townDir & "notes.txt", "kept")
            SignedIn(h, "乙鄉")

            h.ClickCell("乙鄉", LandColumn)
            Assert.False(File.Exists(townDir & "old.dbf"))
            Assert.True(File.Exists(townDir & "notes.txt"))
            Assert.True(File.Exists(townDir & "parcel.shp"))
            Assert.Equal("2026-03-01", File.ReadAllText(townDir & "land_version.txt").Trim())
            Assert.Equal("地籍(ok)", h.Row("乙鄉")(LandColumn))

            File.Delete(townDir & "parcel.shp")
            ' The town is current now, so the click asks first; this answer declines, and the next
            ' one accepts and downloads again.
            h.Answers.Enqueue("否(N)")
            h.ClickCell("乙鄉", LandColumn)
            Assert.Contains("已經是最新版", h.Dialogs.Last())
            Assert.Equal("已是最新版", h.Row("乙鄉")(2))
            Assert.False(File.Exists(townDir & "parcel.shp"))

            h.Answers.Enqueue("是(Y)")
            h.ClickCell("乙鄉", LandColumn)
            ' Both prompts, the declined one and the accepted one, are the only dialogs so far.
            Assert.Equal(2, h.Dialogs.Count)
            Assert.Equal("完成", h.Row("乙鄉")(2))
            Assert.True(File.Exists(townDir & "parcel.shp"))
        End Using
    End Sub

    <Fact>
    Public Sub AllAirPhotos_DownloadsEveryTownNotMarkedMissingThenSummarisesOnce()
        Using h As New Harness()
            h.ServeZip("Airphoto", "甲鎮", "2026-03-01", "a.tif")
            h.ServeZip("Airphoto", "丙市", "2026-03-01", "c.tif")
            SignedIn(h, "甲鎮", "乙鄉", "丙市")

            h.ClickHeader(AirPhotoColumn)
            ' 乙鄉 has no served zip, so it counts as not downloaded and its town folder is never
            ' made; the other two are downloaded before one summary dialog.
            Assert.Contains("已完成2鄉鎮(市)航照圖下載" & vbCrLf & "1筆航照影像未下載", h.Dialogs.Single())
            Assert.True(File.Exists(Harness.TownDir("甲鎮") & "AirPhoto/a.tif"))
            Assert.True(File.Exists(Harness.TownDir("丙市") & "AirPhoto/c.tif"))
            Assert.False(Directory.Exists(Harness.TownDir("乙鄉")))
        End Using
    End Sub

    <Fact>
    Public Sub AllLandMaps_DownloadsTheNewTownsAndCountsTheDeclinedOnes()
        Using h As New Harness()
            h.ServeZip("landmaps", "甲鎮", "2026-03-01", "a.shp")
            h.ServeZip("landmaps", "乙鄉", "2026-03-01", "b.shp")
            Harness.WriteLocal(Harness.TownDir("甲鎮") & "land_version.txt", "2026-03-01")
            SignedIn(h, "甲鎮", "乙鄉")

            ' 甲鎮's land_version.txt already matches the served date, so it is asked about and
            ' declined, while 乙鄉 downloads unasked.
            h.Answers.Enqueue("否(N)")
            h.ClickHeader(LandColumn)
            Assert.Equal(2, h.Dialogs.Count)
            Assert.Contains("已完成1鄉鎮(市)地籍圖下載" & vbCrLf & "1鄉鎮(市)地籍圖未下載", h.Dialogs.Last())
            Assert.False(File.Exists(Harness.TownDir("甲鎮") & "a.shp"))
            Assert.True(File.Exists(Harness.TownDir("乙鄉") & "b.shp"))
        End Using
    End Sub

    <Fact>
    Public Sub Cancel_SecondClickStopsTheTownOrTheRunAndTheServiceGoesOnServing()
        Using h As New Harness()
            Dim zipPath As String = h.ServedZipPath("Airphoto", "甲鎮")
            ' A 32 MiB random, uncompressed entry makes the download last long enough for the
            ' second click to arrive while it runs.
            Dim image(32 * 1024 * 1024 - 1) As Byte
            Call New Random(1).NextBytes(image)
            Using archive As ZipArchive = ZipFile.Open(zipPath, ZipArchiveMode.Create), entry As Stream = archive.CreateEntry("ortho.tif", CompressionLevel.NoCompression).Open()
                entry.Write(image, 0, image.Length)
            End Using
            h.ServeZip("Airphoto", "乙鄉", "2026-03-01", "b.tif")
            Dim airPhotoDir As String = Harness.TownDir("甲鎮") & "AirPhoto/"
            Harness.WriteLocal(airPhotoDir & "version.txt", "2020-01-01")
            SignedIn(h, "甲鎮", "乙鄉")

            ' No pumping after the first click, so the next click on the same cell lands
            ' mid-download and cancels that town.
            h.ClickCell("甲鎮", AirPhotoColumn, False)
            h.ClickCell("甲鎮", AirPhotoColumn)
            Assert.Equal("已取消", h.Row("甲鎮")(2))
            Assert.Equal("航照(新)", h.Row("甲鎮")(AirPhotoColumn))
            Assert.False(File.Exists(airPhotoDir & "ortho.tif"))
            ' The cancelled town keeps its old version.txt and gets no image.
            Assert.Equal("2020-01-01", File.ReadAllText(airPhotoDir & "version.txt"))

            ' Two header clicks in a row: the second stops the whole run, so neither town gets
            ' files and no summary is shown.
            h.ClickHeader(AirPhotoColumn, False)
            h.ClickHeader(AirPhotoColumn, False)
            h.PumpUntilIdle()
            Assert.False(Directory.Exists(Harness.TownDir("乙鄉")))
            Assert.False(File.Exists(airPhotoDir & "ortho.tif"))
            Assert.Empty(h.Dialogs)

            ' The service still answers after the cancelled transfers, and the same town now
            ' downloads in full.
            h.ClickCell("甲鎮", AirPhotoColumn)
            Assert.Equal("航照(ok)", h.Row("甲鎮")(AirPhotoColumn))
            Assert.Equal("完成", h.Row("甲鎮")(2))
            Assert.True(File.Exists(airPhotoDir & "ortho.tif"))
        End Using
    End Sub

    <Fact>
    Public Sub Download_RefusesUnsafeZipPathsAndFilesThatAreNoZipAndKeepsTheOldMaps()
        Using h As New Harness()
            ' This entry name points one level above the town folder, into 測試縣 itself.
            h.ServeZip("landmaps", "甲鎮", "2026-03-01", "../escape.shp")
            ' A body that is not a zip at all, to make extraction fail.
            File.WriteAllText(h.ServedZipPath("landmaps", "乙鄉"), "this is no zip")
            For Each town As String In {"甲鎮", "乙鄉"}
                Harness.WriteLocal(Harness.TownDir(town) & "old.dbf", "old")
            Next
            SignedIn(h, "甲鎮", "乙鄉")

            h.ClickCell("甲鎮", LandColumn)
            Assert.Contains("解壓路徑不安全", h.Dialogs.Last())
            Assert.Equal("解壓失敗", h.Row("甲鎮")(2))
            Assert.False(File.Exists(Harness.LandMapRoot & Harness.City & "/escape.shp"))
            Assert.False(File.Exists(Harness.TownDir("甲鎮") & "land_version.txt"))

            h.ClickCell("乙鄉", LandColumn)
            Assert.Contains("解壓縮或寫入失敗", h.Dialogs.Last())
            Assert.Equal("解壓失敗", h.Row("乙鄉")(2))
            Assert.Equal("地籍(新)", h.Row("乙鄉")(LandColumn))
            ' Neither failure touched the maps already in the town folders.
            For Each town As String In {"甲鎮", "乙鄉"}
                Assert.Equal("old", File.ReadAllText(Harness.TownDir(town) & "old.dbf"))
            Next
        End Using
    End Sub
End Class
