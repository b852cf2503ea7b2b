Public Class frmSetting

    ''' <summary>
    ''' Set these before showing; Load copies them in, and only OK writes back, so Cancel keeps
    ''' them.
    ''' </summary>
    Public CB1 As Boolean
    Public CB2 As Boolean


    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        CB1 = CBautostart.Checked
        CB2 = CBautoupdate.Checked
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub frmSetting_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        CBautostart.Checked = CB1
        CBautoupdate.Checked = CB2
    End Sub
End Class
