''' <summary>
''' Checks what Form1 sets up when shown: the target root holding Renvaria, the cloud list's column
''' captions and the reminder when no root holds Renvaria. It also tests Module1.SetFontSize on a
''' small panel tree.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub Start_TargetsTheRootHoldingRenvariaAndSetsUpTheCloudList()
        Using h As New Harness()
            Dim form As Form1 = h.ShowForm()
            Assert.Equal("/", form.cbAllRoot.SelectedItem)
            Assert.Equal("目標 : /", form.Label7.Text)
            ' Captions of the five columns, in the order the other tests index rows.
            Assert.Equal({"圖資名稱", "地圖版本", "狀態", "航照下載(全)", "地籍下載(全)"}, form.ListView1.Columns.Cast(Of ColumnHeader).Select(Function(c) c.Text).ToArray())
            Assert.Empty(h.Dialogs)
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithoutRenvariaShowsTheReminder()
        Dim moved As String = "/Renvaria.moved-by-tests"
        ' Moves any existing /Renvaria aside so no root holds it; the Finally block moves it back
        ' even when an assertion fails.
        If Directory.Exists("/Renvaria") Then Directory.Move("/Renvaria", moved)
        Try
            ' Without withRenvaria the harness creates no folders of its own.
            Using h As New Harness(withRenvaria:=False)
                Dim form As Form1 = h.ShowForm()
                Assert.Contains(h.Dialogs, Function(d) d.Contains("找不到包含 Renvaria 資料夾的磁碟"))
                Assert.Equal(0, form.cbAllRoot.Items.Count)
            End Using
        Finally
            If Directory.Exists(moved) Then Directory.Move(moved, "/Renvaria")
        End Try
    End Sub

    <Fact>
    Public Sub SetFontSize_ShrinksLargeFontsOnceKeepingTheirStyleAndDescendsOnlyIntoShrunkControls()
        Dim root As New Panel()
        Dim large As New Panel With {.Font = New Font(FontFamily.GenericSansSerif, 12)}
        Dim largeChild As New Label With {.Font = New Font(FontFamily.GenericSansSerif, 12)}
        Dim small As New Panel With {.Font = New Font(FontFamily.GenericSansSerif, 9)}
        Dim smallChild As New Label With {.Font = New Font(FontFamily.GenericSansSerif, 12)}
        Dim bold As New Panel With {.Font = New Font(FontFamily.GenericSansSerif, 14, FontStyle.Bold)}
        Dim boldChild As New Label()
        large.Controls.Add(largeChild)
        small.Controls.Add(smallChild)
        bold.Controls.Add(boldChild)
        root.Controls.AddRange({large, small, bold})

        Module1.SetFontSize(root)

        ' 12pt becomes 9.6 (times 0.8), 9pt stays, and smallChild keeps 12pt because its unshrunk
        ' parent is not descended into.
        Assert.Equal(9.6F, large.Font.Size, 3)
        Assert.Equal(9.6F, largeChild.Font.Size, 3)
        Assert.Equal(9.0F, small.Font.Size, 3)
        Assert.Equal(12.0F, smallChild.Font.Size, 3)
        ' Bold stays; a child that inherits its parent's 14pt is shrunk once, not again through the parent.
        Assert.True(bold.Font.Bold)
        ' 14 times 0.8 gives 11.2 for bold and its inheriting child; shrinking the child again
        ' would give 8.96.
        Assert.Equal(11.2F, bold.Font.Size, 3)
        Assert.Equal(11.2F, boldChild.Font.Size, 3)
    End Sub
End Class
