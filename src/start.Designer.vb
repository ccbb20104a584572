<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class start
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(start))
        Me.datei = New System.Windows.Forms.TextBox()
        Me.Status = New System.Windows.Forms.Label()
        Me.status_fehler = New System.Windows.Forms.Label()
        Me.Timer_start = New System.Windows.Forms.Timer(Me.components)
        Me.Timer_ende = New System.Windows.Forms.Timer(Me.components)
        Me.Timer_import_start = New System.Windows.Forms.Timer(Me.components)
        Me.Label_version = New System.Windows.Forms.Label()
        Me.Timer_status_ausblenden = New System.Windows.Forms.Timer(Me.components)
        Me.Timer_abbruch = New System.Windows.Forms.Timer(Me.components)
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Computer = New System.Windows.Forms.TextBox()
        Me.Verzeichnis_btn = New System.Windows.Forms.Button()
        Me.Verzeichnis = New System.Windows.Forms.TextBox()
        Me.rb_datei = New System.Windows.Forms.RadioButton()
        Me.datei_btn = New System.Windows.Forms.Button()
        Me.rb_verzeichnis = New System.Windows.Forms.RadioButton()
        Me.rb_computer = New System.Windows.Forms.RadioButton()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.cbo_machinename = New System.Windows.Forms.ComboBox()
        Me.cbo_Logname = New System.Windows.Forms.ComboBox()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Import_btn = New System.Windows.Forms.Button()
        Me.btn_cancel = New System.Windows.Forms.Button()
        Me.anz_lbl = New System.Windows.Forms.Label()
        Me.GroupBox1.SuspendLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'datei
        '
        Me.datei.Location = New System.Drawing.Point(114, 67)
        Me.datei.Name = "datei"
        Me.datei.Size = New System.Drawing.Size(914, 21)
        Me.datei.TabIndex = 1
        Me.datei.Visible = False
        '
        'Status
        '
        Me.Status.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Status.Location = New System.Drawing.Point(12, 120)
        Me.Status.Name = "Status"
        Me.Status.Size = New System.Drawing.Size(1342, 21)
        Me.Status.TabIndex = 5
        '
        'status_fehler
        '
        Me.status_fehler.Location = New System.Drawing.Point(12, 147)
        Me.status_fehler.Name = "status_fehler"
        Me.status_fehler.Size = New System.Drawing.Size(1277, 32)
        Me.status_fehler.TabIndex = 6
        '
        'Timer_start
        '
        Me.Timer_start.Enabled = True
        Me.Timer_start.Interval = 25
        '
        'Timer_import_start
        '
        Me.Timer_import_start.Interval = 1000
        '
        'Label_version
        '
        Me.Label_version.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Label_version.Font = New System.Drawing.Font("Verdana", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label_version.ForeColor = System.Drawing.Color.Gray
        Me.Label_version.Location = New System.Drawing.Point(1292, 807)
        Me.Label_version.Name = "Label_version"
        Me.Label_version.Size = New System.Drawing.Size(66, 18)
        Me.Label_version.TabIndex = 7
        Me.Label_version.Text = "Label1"
        Me.Label_version.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Timer_abbruch
        '
        Me.Timer_abbruch.Interval = 6000
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Computer)
        Me.GroupBox1.Controls.Add(Me.Verzeichnis_btn)
        Me.GroupBox1.Controls.Add(Me.Verzeichnis)
        Me.GroupBox1.Controls.Add(Me.rb_datei)
        Me.GroupBox1.Controls.Add(Me.datei_btn)
        Me.GroupBox1.Controls.Add(Me.rb_verzeichnis)
        Me.GroupBox1.Controls.Add(Me.rb_computer)
        Me.GroupBox1.Controls.Add(Me.datei)
        Me.GroupBox1.Location = New System.Drawing.Point(261, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(1093, 97)
        Me.GroupBox1.TabIndex = 16
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Visible = False
        '
        'Computer
        '
        Me.Computer.Location = New System.Drawing.Point(114, 13)
        Me.Computer.Name = "Computer"
        Me.Computer.Size = New System.Drawing.Size(914, 21)
        Me.Computer.TabIndex = 16
        Me.Computer.Visible = False
        '
        'Verzeichnis_btn
        '
        Me.Verzeichnis_btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Verzeichnis_btn.Image = My.Resources.Resources.folder
        Me.Verzeichnis_btn.Location = New System.Drawing.Point(1035, 39)
        Me.Verzeichnis_btn.Name = "Verzeichnis_btn"
        Me.Verzeichnis_btn.Size = New System.Drawing.Size(35, 26)
        Me.Verzeichnis_btn.TabIndex = 15
        Me.Verzeichnis_btn.UseVisualStyleBackColor = True
        Me.Verzeichnis_btn.Visible = False
        '
        'Verzeichnis
        '
        Me.Verzeichnis.Location = New System.Drawing.Point(114, 40)
        Me.Verzeichnis.Name = "Verzeichnis"
        Me.Verzeichnis.Size = New System.Drawing.Size(914, 21)
        Me.Verzeichnis.TabIndex = 14
        Me.Verzeichnis.Visible = False
        '
        'rb_datei
        '
        Me.rb_datei.AutoSize = True
        Me.rb_datei.Location = New System.Drawing.Point(8, 71)
        Me.rb_datei.Name = "rb_datei"
        Me.rb_datei.Size = New System.Drawing.Size(55, 17)
        Me.rb_datei.TabIndex = 2
        Me.rb_datei.Text = "Datei"
        Me.rb_datei.UseVisualStyleBackColor = True
        Me.rb_datei.Visible = False
        '
        'datei_btn
        '
        Me.datei_btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.datei_btn.Image = My.Resources.Resources.folder1
        Me.datei_btn.Location = New System.Drawing.Point(1035, 66)
        Me.datei_btn.Name = "datei_btn"
        Me.datei_btn.Size = New System.Drawing.Size(35, 26)
        Me.datei_btn.TabIndex = 13
        Me.datei_btn.UseVisualStyleBackColor = True
        Me.datei_btn.Visible = False
        '
        'rb_verzeichnis
        '
        Me.rb_verzeichnis.AutoSize = True
        Me.rb_verzeichnis.Location = New System.Drawing.Point(8, 44)
        Me.rb_verzeichnis.Name = "rb_verzeichnis"
        Me.rb_verzeichnis.Size = New System.Drawing.Size(89, 17)
        Me.rb_verzeichnis.TabIndex = 1
        Me.rb_verzeichnis.Text = "Verzeichnis"
        Me.rb_verzeichnis.UseVisualStyleBackColor = True
        Me.rb_verzeichnis.Visible = False
        '
        'rb_computer
        '
        Me.rb_computer.AutoSize = True
        Me.rb_computer.Checked = True
        Me.rb_computer.Location = New System.Drawing.Point(8, 17)
        Me.rb_computer.Name = "rb_computer"
        Me.rb_computer.Size = New System.Drawing.Size(82, 17)
        Me.rb_computer.TabIndex = 0
        Me.rb_computer.TabStop = True
        Me.rb_computer.Text = "Computer"
        Me.rb_computer.UseVisualStyleBackColor = True
        Me.rb_computer.Visible = False
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.Location = New System.Drawing.Point(12, 200)
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.DataGridView1.Size = New System.Drawing.Size(1342, 590)
        Me.DataGridView1.TabIndex = 17
        '
        'cbo_machinename
        '
        Me.cbo_machinename.FormattingEnabled = True
        Me.cbo_machinename.Location = New System.Drawing.Point(12, 802)
        Me.cbo_machinename.Name = "cbo_machinename"
        Me.cbo_machinename.Size = New System.Drawing.Size(162, 21)
        Me.cbo_machinename.TabIndex = 18
        '
        'cbo_Logname
        '
        Me.cbo_Logname.FormattingEnabled = True
        Me.cbo_Logname.Location = New System.Drawing.Point(228, 801)
        Me.cbo_Logname.Name = "cbo_Logname"
        Me.cbo_Logname.Size = New System.Drawing.Size(333, 21)
        Me.cbo_Logname.TabIndex = 20
        '
        'Button4
        '
        Me.Button4.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Button4.Image = My.Resources.Resources.Excel_16x16
        Me.Button4.Location = New System.Drawing.Point(922, 796)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(43, 26)
        Me.Button4.TabIndex = 23
        Me.Button4.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Button3.Image = My.Resources.Resources.table_selection_all
        Me.Button3.Location = New System.Drawing.Point(1143, 797)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(43, 26)
        Me.Button3.TabIndex = 22
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Button2.Image = My.Resources.Resources.table_selection_row
        Me.Button2.Location = New System.Drawing.Point(1203, 796)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(43, 26)
        Me.Button2.TabIndex = 21
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Button1.Image = My.Resources.Resources.funnel_delete
        Me.Button1.Location = New System.Drawing.Point(578, 796)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(41, 28)
        Me.Button1.TabIndex = 19
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Import_btn
        '
        Me.Import_btn.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Import_btn.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Import_btn.Image = My.Resources.Resources.table_add
        Me.Import_btn.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Import_btn.Location = New System.Drawing.Point(12, 19)
        Me.Import_btn.Name = "Import_btn"
        Me.Import_btn.Padding = New System.Windows.Forms.Padding(45, 0, 25, 0)
        Me.Import_btn.Size = New System.Drawing.Size(238, 91)
        Me.Import_btn.TabIndex = 3
        Me.Import_btn.Text = "Import starten"
        Me.Import_btn.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.Import_btn.UseVisualStyleBackColor = True
        Me.Import_btn.Visible = False
        '
        'btn_cancel
        '
        Me.btn_cancel.Cursor = System.Windows.Forms.Cursors.Hand
        Me.btn_cancel.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_cancel.Image = My.Resources.Resources.forbidden
        Me.btn_cancel.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.btn_cancel.Location = New System.Drawing.Point(12, 19)
        Me.btn_cancel.Name = "btn_cancel"
        Me.btn_cancel.Padding = New System.Windows.Forms.Padding(45, 0, 35, 0)
        Me.btn_cancel.Size = New System.Drawing.Size(238, 91)
        Me.btn_cancel.TabIndex = 12
        Me.btn_cancel.Text = "Abbrechen"
        Me.btn_cancel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btn_cancel.UseVisualStyleBackColor = True
        '
        'anz_lbl
        '
        Me.anz_lbl.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.anz_lbl.ForeColor = System.Drawing.Color.Navy
        Me.anz_lbl.Location = New System.Drawing.Point(12, 179)
        Me.anz_lbl.Name = "anz_lbl"
        Me.anz_lbl.Size = New System.Drawing.Size(42, 18)
        Me.anz_lbl.TabIndex = 24
        Me.anz_lbl.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        '
        'start
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1372, 835)
        Me.Controls.Add(Me.anz_lbl)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.cbo_Logname)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.cbo_machinename)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.Label_version)
        Me.Controls.Add(Me.Import_btn)
        Me.Controls.Add(Me.Status)
        Me.Controls.Add(Me.status_fehler)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btn_cancel)
        Me.Font = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "start"
        Me.Opacity = 0R
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "start"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents datei As TextBox
    Friend WithEvents Import_btn As Button
    Friend WithEvents Status As Label
    Friend WithEvents status_fehler As Label
    Friend WithEvents Timer_start As Timer
    Friend WithEvents Timer_ende As Timer
    Friend WithEvents Timer_import_start As Timer
    Friend WithEvents Label_version As Label
    Friend WithEvents btn_cancel As Button
    Friend WithEvents Timer_status_ausblenden As Timer
    Friend WithEvents Timer_abbruch As Timer
    Friend WithEvents datei_btn As Button
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents rb_datei As RadioButton
    Friend WithEvents rb_verzeichnis As RadioButton
    Friend WithEvents rb_computer As RadioButton
    Friend WithEvents Computer As TextBox
    Friend WithEvents Verzeichnis_btn As Button
    Friend WithEvents Verzeichnis As TextBox
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents cbo_machinename As ComboBox
    Friend WithEvents Button1 As Button
    Friend WithEvents cbo_Logname As ComboBox
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents anz_lbl As Label
End Class
