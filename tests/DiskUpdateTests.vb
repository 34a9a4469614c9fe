Public Class DiskUpdateTests
    ' The disk-to-disk update (開始): a temp folder holding Renvaria\ stands in for the second drive, the source;
    ' the root "/" with /Renvaria/LandMap/測試縣/甲鎮 is the target.
    <Fact>
    Public Sub DiskUpdate_KeepsTheChosenSourceSkipsWhatTheSourceLacksAndReportsAMissingSourceAsAnError()
        Dim source As String = Path.Combine(Path.GetTempPath(), "disk-" & Guid.NewGuid().ToString("N")) & "/"
        Using h As New Harness()
            Try
                Directory.CreateDirectory(source & "Renvaria/LandMap/" & Harness.City)
                Directory.CreateDirectory(Harness.TownDir("甲鎮") & "AirPhoto")
                Dim form As Form1 = h.ShowForm()
                form.cbSourceRoot.Items.Add(source)
                form.cbSourceRoot.SelectedItem = source
                form.rbUpdateByDisk.Checked = True
                Assert.Equal("/", form.cbAllRoot.SelectedItem)

                form.btnOK.PerformClick()
                Assert.Contains("資料更新完成", h.Dialogs.Single())

                form.cbTown.SelectedItem = "甲鎮"
                form.btnOK.PerformClick()
                Assert.DoesNotContain("資料更新完成", h.Dialogs.Last())

                ' The source's 甲鎮 has no AirPhoto folder: orthophotos are skipped.
                Directory.CreateDirectory(source & "Renvaria/LandMap/" & Harness.City & "/甲鎮")
                form.chkAirPhoto.Checked = True
                form.btnOK.PerformClick()
                Assert.Contains("資料更新完成", h.Dialogs.Last())

                Directory.Delete(source & "Renvaria/LandMap", True)
                form.cbTown.SelectedItem = Nothing
                form.btnOK.PerformClick()
                Assert.DoesNotContain("資料更新完成", h.Dialogs.Last())
            Finally
                Directory.Delete(source, True)
            End Try
        End Using
    End Sub
End Class
