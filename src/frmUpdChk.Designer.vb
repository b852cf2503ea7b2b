<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUpdChk
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.DGV = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.appname = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.BTcheck = New System.Windows.Forms.Button()
        Me.BTupd = New System.Windows.Forms.Button()
        Me.BTremove = New System.Windows.Forms.Button()
        Me.Lstat = New System.Windows.Forms.Label()
        Me.BTOK = New System.Windows.Forms.Button()
        Me.BgDownload = New System.ComponentModel.BackgroundWorker()
        Me.BToffline = New System.Windows.Forms.Button()
        Me.OpenZip = New System.Windows.Forms.OpenFileDialog()
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'DGV
        '
        Me.DGV.AllowUserToAddRows = False
        Me.DGV.AllowUserToDeleteRows = False
        Me.DGV.AllowUserToResizeRows = False
        Me.DGV.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGV.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.appname, Me.Column2, Me.Column3, Me.Column4, Me.Column5, Me.Column6})
        Me.TableLayoutPanel1.SetColumnSpan(Me.DGV, 4)
        Me.DGV.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGV.Location = New System.Drawing.Point(3, 33)
        Me.DGV.Name = "DGV"
        Me.DGV.RowHeadersVisible = False
        Me.DGV.Size = New System.Drawing.Size(526, 199)
        Me.DGV.TabIndex = 0
        '
        'Column1
        '
        Me.Column1.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Column1.FalseValue = "0"
        Me.Column1.HeaderText = "Upd."
        Me.Column1.IndeterminateValue = "X"
        Me.Column1.MinimumWidth = 10
        Me.Column1.Name = "Column1"
        Me.Column1.TrueValue = "1"
        Me.Column1.Width = 36
        '
        'appname
        '
        Me.appname.HeaderText = "appname"
        Me.appname.Name = "appname"
        Me.appname.Visible = False
        '
        'Column2
        '
        Me.Column2.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Column2.HeaderText = "Application Title"
        Me.Column2.Name = "Column2"
        Me.Column2.ReadOnly = True
        '
        'Column3
        '
        Me.Column3.HeaderText = "Installed"
        Me.Column3.Name = "Column3"
        Me.Column3.ReadOnly = True
        '
        'Column4
        '
        Me.Column4.HeaderText = "Available"
        Me.Column4.Name = "Column4"
        Me.Column4.ReadOnly = True
        '
        'Column5
        '
        Me.Column5.HeaderText = "Updated"
        Me.Column5.Name = "Column5"
        Me.Column5.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.Column5.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column5.Visible = False
        '
        'Column6
        '
        Me.Column6.HeaderText = "ID"
        Me.Column6.Name = "Column6"
        Me.Column6.Visible = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 4
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.DGV, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Lstat, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.BTcheck, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.BTremove, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.BTupd, 2, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.BToffline, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.BTOK, 3, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(532, 265)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'BTcheck
        '
        Me.BTcheck.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BTcheck.Location = New System.Drawing.Point(1, 1)
        Me.BTcheck.Margin = New System.Windows.Forms.Padding(1)
        Me.BTcheck.Name = "BTcheck"
        Me.BTcheck.Size = New System.Drawing.Size(131, 28)
        Me.BTcheck.TabIndex = 1
        Me.BTcheck.Text = "Check Online"
        Me.BTcheck.UseVisualStyleBackColor = True
        '
        'BTupd
        '
        Me.BTupd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BTupd.Location = New System.Drawing.Point(267, 1)
        Me.BTupd.Margin = New System.Windows.Forms.Padding(1)
        Me.BTupd.Name = "BTupd"
        Me.BTupd.Size = New System.Drawing.Size(131, 28)
        Me.BTupd.TabIndex = 2
        Me.BTupd.Text = "Update Selected"
        Me.BTupd.UseVisualStyleBackColor = True
        '
        'BTremove
        '
        Me.BTremove.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BTremove.Location = New System.Drawing.Point(400, 1)
        Me.BTremove.Margin = New System.Windows.Forms.Padding(1)
        Me.BTremove.Name = "BTremove"
        Me.BTremove.Size = New System.Drawing.Size(131, 28)
        Me.BTremove.TabIndex = 3
        Me.BTremove.Text = "Remove Selected"
        Me.BTremove.UseVisualStyleBackColor = True
        '
        'Lstat
        '
        Me.Lstat.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Lstat.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.Lstat, 3)
        Me.Lstat.Location = New System.Drawing.Point(3, 243)
        Me.Lstat.Name = "Lstat"
        Me.Lstat.Size = New System.Drawing.Size(16, 13)
        Me.Lstat.TabIndex = 4
        Me.Lstat.Text = "..."
        '
        'BTOK
        '
        Me.BTOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.BTOK.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BTOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BTOK.Location = New System.Drawing.Point(400, 236)
        Me.BTOK.Margin = New System.Windows.Forms.Padding(1)
        Me.BTOK.Name = "BTOK"
        Me.BTOK.Size = New System.Drawing.Size(131, 28)
        Me.BTOK.TabIndex = 5
        Me.BTOK.Text = "OK"
        Me.BTOK.UseVisualStyleBackColor = True
        '
        'BgDownload
        '
        '
        'BToffline
        '
        Me.BToffline.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BToffline.Location = New System.Drawing.Point(134, 1)
        Me.BToffline.Margin = New System.Windows.Forms.Padding(1)
        Me.BToffline.Name = "BToffline"
        Me.BToffline.Size = New System.Drawing.Size(131, 28)
        Me.BToffline.TabIndex = 6
        Me.BToffline.Text = "Update from file"
        Me.BToffline.UseVisualStyleBackColor = True
        '
        'OpenZip
        '
        Me.OpenZip.Filter = "Zip files (*.zip)|*.zip"
        Me.OpenZip.SupportMultiDottedExtensions = True
        Me.OpenZip.Title = "Select the ZIP file to install"
        '
        'frmUpdChk
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(532, 265)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.MinimumSize = New System.Drawing.Size(500, 150)
        Me.Name = "frmUpdChk"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Update Checker"
        CType(Me.DGV, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents DGV As System.Windows.Forms.DataGridView
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents BTcheck As System.Windows.Forms.Button
    Friend WithEvents BTupd As System.Windows.Forms.Button
    Friend WithEvents BTremove As System.Windows.Forms.Button
    Friend WithEvents Lstat As System.Windows.Forms.Label
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents appname As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents BTOK As System.Windows.Forms.Button
    Friend WithEvents BgDownload As System.ComponentModel.BackgroundWorker
    Friend WithEvents BToffline As System.Windows.Forms.Button
    Friend WithEvents OpenZip As System.Windows.Forms.OpenFileDialog
End Class
