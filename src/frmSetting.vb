''' <summary>
''' Edits two boolean settings: the caller sets autorun and autoupdate before the form loads, Load
''' copies them into the checkboxes, and OK writes the checkbox states back and reports OK; Cancel
''' leaves both fields unchanged.
''' </summary>
Public Class frmSetting

    Public autorun As Boolean
    Public autoupdate As Boolean


    Private Sub OK_Button_Click(sender As System.Object, e As System.EventArgs) Handles OK_Button.Click
        autorun = CBautostart.Checked
        autoupdate = CBautoupdate.Checked
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub Cancel_Button_Click(sender As System.Object, e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    ''' <summary>
    ''' Values assigned after Load has run are not shown in the checkboxes.
    ''' </summary>
    Private Sub frmSetting_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        CBautostart.Checked = autorun
        CBautoupdate.Checked = autoupdate
    End Sub
End Class
