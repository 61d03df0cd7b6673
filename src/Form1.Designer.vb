Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents OpenFD As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu

    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents SaveFD As System.Windows.Forms.SaveFileDialog
    Friend WithEvents btnPatch As System.Windows.Forms.Button
    Friend WithEvents openFD2 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents chkTNG As System.Windows.Forms.CheckBox
    Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents chkLevU As System.Windows.Forms.CheckBox
    Friend WithEvents chkLevP As System.Windows.Forms.CheckBox

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.OpenFD = New System.Windows.Forms.OpenFileDialog
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.MenuItem3 = New System.Windows.Forms.MenuItem
        Me.btnPatch = New System.Windows.Forms.Button
        Me.SaveFD = New System.Windows.Forms.SaveFileDialog
        Me.openFD2 = New System.Windows.Forms.OpenFileDialog
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.chkLevP = New System.Windows.Forms.CheckBox
        Me.chkLevU = New System.Windows.Forms.CheckBox
        Me.chkTNG = New System.Windows.Forms.CheckBox
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem1})
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 0
        Me.MenuItem1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.MenuItem2, Me.MenuItem3})
        Me.MenuItem1.Text = "File"
        '
        'MenuItem2
        '
        Me.MenuItem2.Index = 0
        Me.MenuItem2.Text = "Open"
        '
        'MenuItem3
        '
        Me.MenuItem3.Index = 1
        Me.MenuItem3.Text = "Close"
        '
        'btnPatch
        '
        Me.btnPatch.Location = New System.Drawing.Point(168, 104)
        Me.btnPatch.Name = "btnPatch"
        Me.btnPatch.Size = New System.Drawing.Size(80, 48)
        Me.btnPatch.TabIndex = 0
        Me.btnPatch.Text = "RIP!"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.chkLevP)
        Me.GroupBox1.Controls.Add(Me.chkLevU)
        Me.GroupBox1.Controls.Add(Me.chkTNG)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 16)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(136, 136)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Extract"
        '
        'chkLevP
        '
        Me.chkLevP.Checked = True
        Me.chkLevP.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLevP.Location = New System.Drawing.Point(16, 64)
        Me.chkLevP.Name = "chkLevP"
        Me.chkLevP.Size = New System.Drawing.Size(96, 24)
        Me.chkLevP.TabIndex = 2
        Me.chkLevP.Text = "Lev (Patched)"
        '
        'chkLevU
        '
        Me.chkLevU.Location = New System.Drawing.Point(16, 96)
        Me.chkLevU.Name = "chkLevU"
        Me.chkLevU.Size = New System.Drawing.Size(112, 24)
        Me.chkLevU.TabIndex = 1
        Me.chkLevU.Text = "LEV (Unpatched)"
        '
        'chkTNG
        '
        Me.chkTNG.Checked = True
        Me.chkTNG.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkTNG.Location = New System.Drawing.Point(16, 32)
        Me.chkTNG.Name = "chkTNG"
        Me.chkTNG.Size = New System.Drawing.Size(96, 24)
        Me.chkTNG.TabIndex = 0
        Me.chkTNG.Text = "TNG"
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(264, 169)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.btnPatch)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.Name = "Form1"
        Me.Text = "FreeRoam    0.1"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
