<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.startBtn = New System.Windows.Forms.Button()
        Me.stopbtn = New System.Windows.Forms.Button()
        Me.threadsNUD = New System.Windows.Forms.NumericUpDown()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.timeoutNUD = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.clearBtn = New System.Windows.Forms.Button()
        Me.loadBtn = New System.Windows.Forms.Button()
        Me.OFD = New System.Windows.Forms.OpenFileDialog()
        Me.SFD = New System.Windows.Forms.SaveFileDialog()
        Me.updateTimer = New System.Windows.Forms.Timer(Me.components)
        Me.settingsPanel = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.elitecountLbl = New System.Windows.Forms.Label()
        Me.anonymouscountLbl = New System.Windows.Forms.Label()
        Me.workingcountLbl = New System.Windows.Forms.Label()
        Me.remainingcountLbl = New System.Windows.Forms.Label()
        Me.triedcountLbl = New System.Windows.Forms.Label()
        Me.loadedcountLbl = New System.Windows.Forms.Label()
        Me.saveworkingBtn = New System.Windows.Forms.Button()
        Me.saveanonymousBtn = New System.Windows.Forms.Button()
        Me.saveeliteBtn = New System.Windows.Forms.Button()
        Me.Label9 = New System.Windows.Forms.Label()
        CType(Me.threadsNUD, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.timeoutNUD, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.settingsPanel.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'startBtn
        '
        Me.startBtn.BackColor = System.Drawing.Color.LightGreen
        Me.startBtn.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.startBtn.Location = New System.Drawing.Point(12, 12)
        Me.startBtn.Name = "startBtn"
        Me.startBtn.Size = New System.Drawing.Size(83, 30)
        Me.startBtn.TabIndex = 2
        Me.startBtn.Text = "Start"
        Me.startBtn.UseVisualStyleBackColor = False
        '
        'stopbtn
        '
        Me.stopbtn.BackColor = System.Drawing.Color.Pink
        Me.stopbtn.Enabled = False
        Me.stopbtn.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.stopbtn.Location = New System.Drawing.Point(101, 12)
        Me.stopbtn.Name = "stopbtn"
        Me.stopbtn.Size = New System.Drawing.Size(83, 30)
        Me.stopbtn.TabIndex = 3
        Me.stopbtn.Text = "Stop"
        Me.stopbtn.UseVisualStyleBackColor = False
        '
        'threadsNUD
        '
        Me.threadsNUD.Increment = New Decimal(New Integer() {10, 0, 0, 0})
        Me.threadsNUD.Location = New System.Drawing.Point(71, 19)
        Me.threadsNUD.Maximum = New Decimal(New Integer() {500, 0, 0, 0})
        Me.threadsNUD.Minimum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.threadsNUD.Name = "threadsNUD"
        Me.threadsNUD.Size = New System.Drawing.Size(95, 20)
        Me.threadsNUD.TabIndex = 6
        Me.threadsNUD.Value = New Decimal(New Integer() {300, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(8, 21)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(49, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Threads:"
        '
        'timeoutNUD
        '
        Me.timeoutNUD.Location = New System.Drawing.Point(71, 45)
        Me.timeoutNUD.Maximum = New Decimal(New Integer() {20, 0, 0, 0})
        Me.timeoutNUD.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.timeoutNUD.Name = "timeoutNUD"
        Me.timeoutNUD.Size = New System.Drawing.Size(95, 20)
        Me.timeoutNUD.TabIndex = 8
        Me.timeoutNUD.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Location = New System.Drawing.Point(8, 47)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(48, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Timeout:"
        '
        'clearBtn
        '
        Me.clearBtn.BackColor = System.Drawing.Color.Pink
        Me.clearBtn.Location = New System.Drawing.Point(290, 155)
        Me.clearBtn.Name = "clearBtn"
        Me.clearBtn.Size = New System.Drawing.Size(88, 22)
        Me.clearBtn.TabIndex = 14
        Me.clearBtn.Text = "Clear Proxy"
        Me.clearBtn.UseVisualStyleBackColor = False
        '
        'loadBtn
        '
        Me.loadBtn.BackColor = System.Drawing.Color.LightGreen
        Me.loadBtn.Location = New System.Drawing.Point(190, 155)
        Me.loadBtn.Name = "loadBtn"
        Me.loadBtn.Size = New System.Drawing.Size(94, 22)
        Me.loadBtn.TabIndex = 0
        Me.loadBtn.Text = "Load Proxy"
        Me.loadBtn.UseVisualStyleBackColor = False
        '
        'OFD
        '
        Me.OFD.FileName = "OpenFileDialog1"
        '
        'SFD
        '
        Me.SFD.DefaultExt = "txt"
        '
        'settingsPanel
        '
        Me.settingsPanel.Controls.Add(Me.Label3)
        Me.settingsPanel.Controls.Add(Me.Label2)
        Me.settingsPanel.Controls.Add(Me.threadsNUD)
        Me.settingsPanel.Controls.Add(Me.timeoutNUD)
        Me.settingsPanel.Location = New System.Drawing.Point(12, 48)
        Me.settingsPanel.Name = "settingsPanel"
        Me.settingsPanel.Size = New System.Drawing.Size(172, 73)
        Me.settingsPanel.TabIndex = 14
        Me.settingsPanel.TabStop = False
        Me.settingsPanel.Text = "Settings"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Blue
        Me.Label1.Location = New System.Drawing.Point(6, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(63, 19)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "Loaded :"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Red
        Me.Label4.Location = New System.Drawing.Point(6, 92)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(88, 19)
        Me.Label4.TabIndex = 18
        Me.Label4.Text = "Anonymous :"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.Color.Red
        Me.Label5.Location = New System.Drawing.Point(6, 73)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(68, 19)
        Me.Label5.TabIndex = 19
        Me.Label5.Text = "Working :"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.Color.Red
        Me.Label6.Location = New System.Drawing.Point(6, 111)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(42, 19)
        Me.Label6.TabIndex = 20
        Me.Label6.Text = "Elite :"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.Blue
        Me.Label7.Location = New System.Drawing.Point(6, 35)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(47, 19)
        Me.Label7.TabIndex = 21
        Me.Label7.Text = "Tried :"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Blue
        Me.Label8.Location = New System.Drawing.Point(6, 54)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(78, 19)
        Me.Label8.TabIndex = 22
        Me.Label8.Text = "Remaining :"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.elitecountLbl)
        Me.GroupBox1.Controls.Add(Me.anonymouscountLbl)
        Me.GroupBox1.Controls.Add(Me.workingcountLbl)
        Me.GroupBox1.Controls.Add(Me.remainingcountLbl)
        Me.GroupBox1.Controls.Add(Me.triedcountLbl)
        Me.GroupBox1.Controls.Add(Me.loadedcountLbl)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.Label8)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.Label7)
        Me.GroupBox1.Location = New System.Drawing.Point(190, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(188, 137)
        Me.GroupBox1.TabIndex = 23
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Statistics"
        '
        'elitecountLbl
        '
        Me.elitecountLbl.AutoSize = True
        Me.elitecountLbl.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.elitecountLbl.ForeColor = System.Drawing.Color.Red
        Me.elitecountLbl.Location = New System.Drawing.Point(97, 111)
        Me.elitecountLbl.Name = "elitecountLbl"
        Me.elitecountLbl.Size = New System.Drawing.Size(17, 19)
        Me.elitecountLbl.TabIndex = 28
        Me.elitecountLbl.Text = "0"
        '
        'anonymouscountLbl
        '
        Me.anonymouscountLbl.AutoSize = True
        Me.anonymouscountLbl.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.anonymouscountLbl.ForeColor = System.Drawing.Color.Red
        Me.anonymouscountLbl.Location = New System.Drawing.Point(97, 92)
        Me.anonymouscountLbl.Name = "anonymouscountLbl"
        Me.anonymouscountLbl.Size = New System.Drawing.Size(17, 19)
        Me.anonymouscountLbl.TabIndex = 27
        Me.anonymouscountLbl.Text = "0"
        '
        'workingcountLbl
        '
        Me.workingcountLbl.AutoSize = True
        Me.workingcountLbl.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.workingcountLbl.ForeColor = System.Drawing.Color.Red
        Me.workingcountLbl.Location = New System.Drawing.Point(97, 73)
        Me.workingcountLbl.Name = "workingcountLbl"
        Me.workingcountLbl.Size = New System.Drawing.Size(17, 19)
        Me.workingcountLbl.TabIndex = 26
        Me.workingcountLbl.Text = "0"
        '
        'remainingcountLbl
        '
        Me.remainingcountLbl.AutoSize = True
        Me.remainingcountLbl.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.remainingcountLbl.ForeColor = System.Drawing.Color.Blue
        Me.remainingcountLbl.Location = New System.Drawing.Point(97, 54)
        Me.remainingcountLbl.Name = "remainingcountLbl"
        Me.remainingcountLbl.Size = New System.Drawing.Size(17, 19)
        Me.remainingcountLbl.TabIndex = 25
        Me.remainingcountLbl.Text = "0"
        '
        'triedcountLbl
        '
        Me.triedcountLbl.AutoSize = True
        Me.triedcountLbl.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.triedcountLbl.ForeColor = System.Drawing.Color.Blue
        Me.triedcountLbl.Location = New System.Drawing.Point(97, 34)
        Me.triedcountLbl.Name = "triedcountLbl"
        Me.triedcountLbl.Size = New System.Drawing.Size(17, 19)
        Me.triedcountLbl.TabIndex = 24
        Me.triedcountLbl.Text = "0"
        '
        'loadedcountLbl
        '
        Me.loadedcountLbl.AutoSize = True
        Me.loadedcountLbl.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.loadedcountLbl.ForeColor = System.Drawing.Color.Blue
        Me.loadedcountLbl.Location = New System.Drawing.Point(97, 16)
        Me.loadedcountLbl.Name = "loadedcountLbl"
        Me.loadedcountLbl.Size = New System.Drawing.Size(17, 19)
        Me.loadedcountLbl.TabIndex = 23
        Me.loadedcountLbl.Text = "0"
        '
        'saveworkingBtn
        '
        Me.saveworkingBtn.BackColor = System.Drawing.Color.PaleTurquoise
        Me.saveworkingBtn.Location = New System.Drawing.Point(12, 155)
        Me.saveworkingBtn.Name = "saveworkingBtn"
        Me.saveworkingBtn.Size = New System.Drawing.Size(55, 22)
        Me.saveworkingBtn.TabIndex = 24
        Me.saveworkingBtn.Text = "Working"
        Me.saveworkingBtn.UseVisualStyleBackColor = False
        '
        'saveanonymousBtn
        '
        Me.saveanonymousBtn.BackColor = System.Drawing.Color.PaleTurquoise
        Me.saveanonymousBtn.Location = New System.Drawing.Point(73, 155)
        Me.saveanonymousBtn.Name = "saveanonymousBtn"
        Me.saveanonymousBtn.Size = New System.Drawing.Size(70, 22)
        Me.saveanonymousBtn.TabIndex = 25
        Me.saveanonymousBtn.Text = "Anonymous"
        Me.saveanonymousBtn.UseVisualStyleBackColor = False
        '
        'saveeliteBtn
        '
        Me.saveeliteBtn.BackColor = System.Drawing.Color.PaleTurquoise
        Me.saveeliteBtn.Location = New System.Drawing.Point(149, 155)
        Me.saveeliteBtn.Name = "saveeliteBtn"
        Me.saveeliteBtn.Size = New System.Drawing.Size(35, 22)
        Me.saveeliteBtn.TabIndex = 26
        Me.saveeliteBtn.Text = "Elite"
        Me.saveeliteBtn.UseVisualStyleBackColor = False
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.BackColor = System.Drawing.Color.PaleTurquoise
        Me.Label9.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Label9.Font = New System.Drawing.Font("Times New Roman", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(26, 124)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(149, 21)
        Me.Label9.TabIndex = 27
        Me.Label9.Text = "Save Checked Proxies"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(389, 185)
        Me.Controls.Add(Me.Label9)
        Me.Controls.Add(Me.saveworkingBtn)
        Me.Controls.Add(Me.saveeliteBtn)
        Me.Controls.Add(Me.saveanonymousBtn)
        Me.Controls.Add(Me.clearBtn)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.loadBtn)
        Me.Controls.Add(Me.settingsPanel)
        Me.Controls.Add(Me.stopbtn)
        Me.Controls.Add(Me.startBtn)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "-Glacier- Proxy Checker [v3.0]"
        CType(Me.threadsNUD, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.timeoutNUD, System.ComponentModel.ISupportInitialize).EndInit()
        Me.settingsPanel.ResumeLayout(False)
        Me.settingsPanel.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents startBtn As System.Windows.Forms.Button
    Friend WithEvents stopbtn As System.Windows.Forms.Button
    Friend WithEvents threadsNUD As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents timeoutNUD As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents loadBtn As System.Windows.Forms.Button
    Friend WithEvents clearBtn As System.Windows.Forms.Button
    Friend WithEvents OFD As System.Windows.Forms.OpenFileDialog
    Friend WithEvents SFD As System.Windows.Forms.SaveFileDialog
    Friend WithEvents updateTimer As System.Windows.Forms.Timer
    Friend WithEvents settingsPanel As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents elitecountLbl As System.Windows.Forms.Label
    Friend WithEvents anonymouscountLbl As System.Windows.Forms.Label
    Friend WithEvents workingcountLbl As System.Windows.Forms.Label
    Friend WithEvents remainingcountLbl As System.Windows.Forms.Label
    Friend WithEvents triedcountLbl As System.Windows.Forms.Label
    Friend WithEvents loadedcountLbl As System.Windows.Forms.Label
    Friend WithEvents saveworkingBtn As System.Windows.Forms.Button
    Friend WithEvents saveanonymousBtn As System.Windows.Forms.Button
    Friend WithEvents saveeliteBtn As System.Windows.Forms.Button
    Friend WithEvents Label9 As System.Windows.Forms.Label

End Class
