Public Class CapturePinConfig
    ' The media type of each entry of ComboBox1, by its index.
    Public dictM As New Dictionary(Of Integer, AMMediaType)

    Private Sub ButtonOK_Click(sender As Object, e As EventArgs) Handles ButtonOK.Click
        If ComboBox1.SelectedIndex >= 0 Then Me.Tag = dictM(ComboBox1.SelectedIndex)
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub
End Class
