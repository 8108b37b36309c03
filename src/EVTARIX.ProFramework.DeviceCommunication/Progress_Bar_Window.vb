''' <summary>
''' Shows the progress of an EEPROM write or validation, one step a packet.
''' </summary>
Public Class Progress_Bar_Window
    Inherits Form

    Private lblText As New Label()
    Private progressBar As New ProgressBar()

    Public Sub New(ByVal caption As String, ByVal maximum As Integer)
        Text = caption
        ClientSize = New System.Drawing.Size(360, 70)
        lblText.SetBounds(12, 8, 336, 20)
        progressBar.SetBounds(12, 34, 336, 24)
        progressBar.Maximum = maximum
        Controls.AddRange(New Control() {lblText, progressBar})
    End Sub

    Public Sub setText(ByVal text As String)
        lblText.Text = text
    End Sub

    Public Sub incrementValue()
        If progressBar.Value < progressBar.Maximum Then progressBar.Value += 1
        Refresh()
    End Sub
End Class
