Module Module1
    Public Sub SetFontSize(c As Control)
        For Each t As Control In c.Controls
            If t.Font.Size > 10 Then
                ' Only shrunk controls are descended into; children of small-font controls stay
                ' unchanged. The children go first, while those that inherit t's font still show its old size.
                SetFontSize(t)
                ' Example: 12pt becomes 9.6pt.
                t.Font = New Font(t.Font.FontFamily, CSng(t.Font.Size * 0.8), t.Font.Style)
            End If
        Next
    End Sub
End Module
