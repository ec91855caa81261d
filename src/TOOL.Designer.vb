<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class TOOL
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata mediante Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TOOL))
        Me.Esci = New System.Windows.Forms.Button()
        Me.Invia = New System.Windows.Forms.Button()
        Me.Ricevi = New System.Windows.Forms.Button()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel20 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblporta = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel21 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.StatusComando = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel3 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripStatusLabel4 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Load_image = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Download_Image = New System.Windows.Forms.Button()
        Me.Erase_Image = New System.Windows.Forms.Button()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button_ScegliFile = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ButtonUpgradeFirmware = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.ButtonDisconnetti = New System.Windows.Forms.Button()
        Me.ButtonConnetti = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.StatusStrip1.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Esci
        '
        Me.Esci.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Esci.Location = New System.Drawing.Point(605, 4)
        Me.Esci.Name = "Esci"
        Me.Esci.Size = New System.Drawing.Size(100, 25)
        Me.Esci.TabIndex = 0
        Me.Esci.Text = "Esci"
        Me.Esci.UseVisualStyleBackColor = True
        '
        'Invia
        '
        Me.Invia.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Invia.Location = New System.Drawing.Point(602, 77)
        Me.Invia.Name = "Invia"
        Me.Invia.Size = New System.Drawing.Size(98, 32)
        Me.Invia.TabIndex = 11
        Me.Invia.Text = "Erase 4K"
        Me.Invia.UseVisualStyleBackColor = True
        Me.Invia.Visible = False
        '
        'Ricevi
        '
        Me.Ricevi.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Ricevi.Location = New System.Drawing.Point(394, 77)
        Me.Ricevi.Name = "Ricevi"
        Me.Ricevi.Size = New System.Drawing.Size(98, 32)
        Me.Ricevi.TabIndex = 12
        Me.Ricevi.Text = "Write"
        Me.Ricevi.UseVisualStyleBackColor = True
        Me.Ricevi.Visible = False
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel20, Me.lblporta, Me.ToolStripStatusLabel21, Me.StatusComando, Me.ToolStripProgressBar1, Me.ToolStripStatusLabel1, Me.ToolStripStatusLabel2, Me.ToolStripStatusLabel3, Me.ToolStripStatusLabel4})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 164)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(715, 30)
        Me.StatusStrip1.TabIndex = 22
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel20
        '
        Me.ToolStripStatusLabel20.Name = "ToolStripStatusLabel20"
        Me.ToolStripStatusLabel20.Size = New System.Drawing.Size(55, 25)
        Me.ToolStripStatusLabel20.Text = "Connect:"
        '
        'lblporta
        '
        Me.lblporta.AutoSize = False
        Me.lblporta.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.lblporta.BorderStyle = System.Windows.Forms.Border3DStyle.Adjust
        Me.lblporta.Name = "lblporta"
        Me.lblporta.Size = New System.Drawing.Size(70, 25)
        '
        'ToolStripStatusLabel21
        '
        Me.ToolStripStatusLabel21.Name = "ToolStripStatusLabel21"
        Me.ToolStripStatusLabel21.Size = New System.Drawing.Size(67, 25)
        Me.ToolStripStatusLabel21.Text = "Command:"
        '
        'StatusComando
        '
        Me.StatusComando.AutoSize = False
        Me.StatusComando.BorderSides = CType((((System.Windows.Forms.ToolStripStatusLabelBorderSides.Left Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Top) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Right) _
            Or System.Windows.Forms.ToolStripStatusLabelBorderSides.Bottom), System.Windows.Forms.ToolStripStatusLabelBorderSides)
        Me.StatusComando.BorderStyle = System.Windows.Forms.Border3DStyle.SunkenInner
        Me.StatusComando.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.StatusComando.Name = "StatusComando"
        Me.StatusComando.Size = New System.Drawing.Size(100, 25)
        Me.StatusComando.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(80, 24)
        Me.ToolStripProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(89, 25)
        Me.ToolStripStatusLabel1.Text = "Bytes Trasfered:"
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(42, 25)
        Me.ToolStripStatusLabel2.Text = "0/(0%)"
        '
        'ToolStripStatusLabel3
        '
        Me.ToolStripStatusLabel3.Name = "ToolStripStatusLabel3"
        Me.ToolStripStatusLabel3.Size = New System.Drawing.Size(80, 25)
        Me.ToolStripStatusLabel3.Text = "Elapsed Time:"
        '
        'ToolStripStatusLabel4
        '
        Me.ToolStripStatusLabel4.Name = "ToolStripStatusLabel4"
        Me.ToolStripStatusLabel4.Size = New System.Drawing.Size(49, 25)
        Me.ToolStripStatusLabel4.Text = "00:00:00"
        '
        'SerialPort1
        '
        Me.SerialPort1.BaudRate = 1843200
        Me.SerialPort1.PortName = "COM3"
        Me.SerialPort1.WriteBufferSize = 4096
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.Location = New System.Drawing.Point(290, 77)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(98, 32)
        Me.Button1.TabIndex = 27
        Me.Button1.Text = "Erase 64K"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'Button2
        '
        Me.Button2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button2.Location = New System.Drawing.Point(189, 77)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(98, 32)
        Me.Button2.TabIndex = 28
        Me.Button2.Text = "Reboot"
        Me.Button2.UseVisualStyleBackColor = True
        Me.Button2.Visible = False
        '
        'Button3
        '
        Me.Button3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button3.Location = New System.Drawing.Point(498, 77)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(98, 32)
        Me.Button3.TabIndex = 29
        Me.Button3.Text = "Read Info"
        Me.Button3.UseVisualStyleBackColor = True
        Me.Button3.Visible = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.Panel1, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Panel2, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 41.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(715, 164)
        Me.TableLayoutPanel1.TabIndex = 34
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.Load_image)
        Me.Panel1.Controls.Add(Me.Label2)
        Me.Panel1.Controls.Add(Me.Download_Image)
        Me.Panel1.Controls.Add(Me.Erase_Image)
        Me.Panel1.Controls.Add(Me.Button5)
        Me.Panel1.Controls.Add(Me.Button4)
        Me.Panel1.Controls.Add(Me.Button_ScegliFile)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.ButtonUpgradeFirmware)
        Me.Panel1.Controls.Add(Me.Button3)
        Me.Panel1.Controls.Add(Me.Ricevi)
        Me.Panel1.Controls.Add(Me.Invia)
        Me.Panel1.Controls.Add(Me.Button2)
        Me.Panel1.Controls.Add(Me.Button1)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(3, 44)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(709, 117)
        Me.Panel1.TabIndex = 0
        '
        'Load_image
        '
        Me.Load_image.Location = New System.Drawing.Point(400, 49)
        Me.Load_image.Name = "Load_image"
        Me.Load_image.Size = New System.Drawing.Size(30, 23)
        Me.Load_image.TabIndex = 38
        Me.Load_image.Text = "..."
        Me.Load_image.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label2.Location = New System.Drawing.Point(9, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(385, 22)
        Me.Label2.TabIndex = 37
        Me.Label2.Text = "Label2"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Download_Image
        '
        Me.Download_Image.Location = New System.Drawing.Point(538, 44)
        Me.Download_Image.Name = "Download_Image"
        Me.Download_Image.Size = New System.Drawing.Size(87, 27)
        Me.Download_Image.TabIndex = 36
        Me.Download_Image.Text = "Write Image"
        Me.Download_Image.UseVisualStyleBackColor = True
        '
        'Erase_Image
        '
        Me.Erase_Image.Location = New System.Drawing.Point(631, 44)
        Me.Erase_Image.Name = "Erase_Image"
        Me.Erase_Image.Size = New System.Drawing.Size(75, 27)
        Me.Erase_Image.TabIndex = 35
        Me.Erase_Image.Text = "Erase Image"
        Me.Erase_Image.UseVisualStyleBackColor = True
        '
        'Button5
        '
        Me.Button5.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button5.Location = New System.Drawing.Point(9, 77)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(70, 32)
        Me.Button5.TabIndex = 34
        Me.Button5.Text = "TEST"
        Me.Button5.UseVisualStyleBackColor = True
        Me.Button5.Visible = False
        '
        'Button4
        '
        Me.Button4.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button4.Location = New System.Drawing.Point(85, 77)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(98, 32)
        Me.Button4.TabIndex = 33
        Me.Button4.Text = "Read"
        Me.Button4.UseVisualStyleBackColor = True
        Me.Button4.Visible = False
        '
        'Button_ScegliFile
        '
        Me.Button_ScegliFile.Location = New System.Drawing.Point(400, 13)
        Me.Button_ScegliFile.Name = "Button_ScegliFile"
        Me.Button_ScegliFile.Size = New System.Drawing.Size(30, 23)
        Me.Button_ScegliFile.TabIndex = 32
        Me.Button_ScegliFile.Text = "..."
        Me.Button_ScegliFile.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label1.Location = New System.Drawing.Point(9, 13)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(385, 22)
        Me.Label1.TabIndex = 31
        Me.Label1.Text = "Label1"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ButtonUpgradeFirmware
        '
        Me.ButtonUpgradeFirmware.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ButtonUpgradeFirmware.Location = New System.Drawing.Point(538, 11)
        Me.ButtonUpgradeFirmware.Name = "ButtonUpgradeFirmware"
        Me.ButtonUpgradeFirmware.Size = New System.Drawing.Size(168, 27)
        Me.ButtonUpgradeFirmware.TabIndex = 30
        Me.ButtonUpgradeFirmware.Text = "Upgrade Firmware"
        Me.ButtonUpgradeFirmware.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.ButtonDisconnetti)
        Me.Panel2.Controls.Add(Me.ButtonConnetti)
        Me.Panel2.Controls.Add(Me.Esci)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(3, 3)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(709, 35)
        Me.Panel2.TabIndex = 1
        '
        'ButtonDisconnetti
        '
        Me.ButtonDisconnetti.Location = New System.Drawing.Point(109, 4)
        Me.ButtonDisconnetti.Name = "ButtonDisconnetti"
        Me.ButtonDisconnetti.Size = New System.Drawing.Size(98, 25)
        Me.ButtonDisconnetti.TabIndex = 2
        Me.ButtonDisconnetti.Text = "Disconnetti"
        Me.ButtonDisconnetti.UseVisualStyleBackColor = True
        '
        'ButtonConnetti
        '
        Me.ButtonConnetti.Location = New System.Drawing.Point(3, 4)
        Me.ButtonConnetti.Name = "ButtonConnetti"
        Me.ButtonConnetti.Size = New System.Drawing.Size(100, 25)
        Me.ButtonConnetti.TabIndex = 1
        Me.ButtonConnetti.Text = "Connetti"
        Me.ButtonConnetti.UseVisualStyleBackColor = True
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'TOOL
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(715, 194)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "TOOL"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "OnBoard Upgrade"
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Esci As Button
    Friend WithEvents Invia As Button
    Friend WithEvents Ricevi As Button
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents StatusComando As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel20 As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel21 As ToolStripStatusLabel
    Friend WithEvents ToolStripProgressBar1 As ToolStripProgressBar
    Friend WithEvents ToolStripStatusLabel2 As ToolStripStatusLabel
    Friend WithEvents lblporta As ToolStripStatusLabel
    Friend WithEvents SerialPort1 As IO.Ports.SerialPort
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents Panel2 As Panel
    Friend WithEvents ButtonConnetti As Button
    Friend WithEvents Timer1 As Timer
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel3 As ToolStripStatusLabel
    Friend WithEvents ToolStripStatusLabel4 As ToolStripStatusLabel
    Friend WithEvents Button_ScegliFile As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents ButtonUpgradeFirmware As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents ButtonDisconnetti As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Button5 As Button
    Friend WithEvents Load_image As Button
    Friend WithEvents Label2 As Label
    Friend WithEvents Download_Image As Button
    Friend WithEvents Erase_Image As Button
End Class
