Module Module1
    Public Sub SetFontSize(c As Control)
        For Each t As Control In c.Controls
            If t.Font.Size > 10 Then
                ' Example: 12pt becomes 9.6pt.
                t.Font = New Font(t.Font.FontFamily, CSng(t.Font.Size * 0.8))
                ' Only shrunk controls are descended into; children of small-font controls stay
                ' unchanged.
                SetFontSize(t)
            End If
        Next
    End Sub
End Module
