''' <summary>
''' Asks whether the adapter's firmware may be replaced. OK and Cancel close it with their
''' DialogResult; xUSBProtocol fills lblMessage before ShowDialog.
''' </summary>
Public Class frmFirmwareCheck
    Inherits Form

    Public lblMessage As New Label()
    Private btnOK As New Button()
    Private btnCancel As New Button()

    Public Sub New()
        Text = "USB Interface Adapter Firmware"
        ClientSize = New System.Drawing.Size(420, 130)
        FormBorderStyle = FormBorderStyle.FixedDialog
        lblMessage.SetBounds(12, 12, 396, 70)
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnOK.SetBounds(246, 92, 75, 26)
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.SetBounds(333, 92, 75, 26)
        Controls.AddRange(New Control() {lblMessage, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub
End Class
