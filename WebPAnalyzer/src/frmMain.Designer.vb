<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.BrowserWebP = New Electrichromium.PlumBrowser()
        Me.BrowserOriginalPage = New Electrichromium.PlumBrowser()
        Me.BrowserHomeUI = New Electrichromium.PlumBrowser()
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem()
        Me.Item1ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Item2ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.BrowserTopUI = New Electrichromium.PlumBrowser()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.BrowserDetails = New Electrichromium.PlumBrowser()
        Me.BrowserSettings = New Electrichromium.PlumBrowser()
        Me.BrowserAbout = New Electrichromium.PlumBrowser()
        Me.ContextMenuStrip1.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'BrowserWebP
        '
        Me.BrowserWebP._IElectriChromiumHost = Nothing
        Me.BrowserWebP.BackColor = System.Drawing.Color.White
        Me.BrowserWebP.Location = New System.Drawing.Point(384, 218)
        Me.BrowserWebP.Name = "BrowserWebP"
        Me.BrowserWebP.Size = New System.Drawing.Size(219, 129)
        Me.BrowserWebP.TabIndex = 2
        Me.BrowserWebP.TabStop = False
        '
        'BrowserOriginalPage
        '
        Me.BrowserOriginalPage._IElectriChromiumHost = Nothing
        Me.BrowserOriginalPage.BackColor = System.Drawing.Color.White
        Me.BrowserOriginalPage.Location = New System.Drawing.Point(682, 218)
        Me.BrowserOriginalPage.Name = "BrowserOriginalPage"
        Me.BrowserOriginalPage.Size = New System.Drawing.Size(245, 143)
        Me.BrowserOriginalPage.TabIndex = 2
        Me.BrowserOriginalPage.TabStop = False
        '
        'BrowserHomeUI
        '
        Me.BrowserHomeUI._IElectriChromiumHost = Nothing
        Me.BrowserHomeUI.BackColor = System.Drawing.Color.White
        Me.BrowserHomeUI.Location = New System.Drawing.Point(436, 406)
        Me.BrowserHomeUI.Name = "BrowserHomeUI"
        Me.BrowserHomeUI.Size = New System.Drawing.Size(201, 186)
        Me.BrowserHomeUI.TabIndex = 99
        Me.BrowserHomeUI.TabStop = False
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.Item1ToolStripMenuItem, Me.Item2ToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(192, 70)
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(191, 22)
        Me.ToolStripMenuItem1.Text = "Reload Page"
        '
        'Item1ToolStripMenuItem
        '
        Me.Item1ToolStripMenuItem.Name = "Item1ToolStripMenuItem"
        Me.Item1ToolStripMenuItem.Size = New System.Drawing.Size(191, 22)
        Me.Item1ToolStripMenuItem.Text = "About WebP..."
        '
        'Item2ToolStripMenuItem
        '
        Me.Item2ToolStripMenuItem.Name = "Item2ToolStripMenuItem"
        Me.Item2ToolStripMenuItem.Size = New System.Drawing.Size(191, 22)
        Me.Item2ToolStripMenuItem.Text = "About aldebex ..."
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Red
        Me.Panel1.Controls.Add(Me.BrowserTopUI)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(1003, 191)
        Me.Panel1.TabIndex = 0
        '
        'BrowserTopUI
        '
        Me.BrowserTopUI._IElectriChromiumHost = Nothing
        Me.BrowserTopUI.BackColor = System.Drawing.Color.White
        Me.BrowserTopUI.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BrowserTopUI.Location = New System.Drawing.Point(0, 0)
        Me.BrowserTopUI.Name = "BrowserTopUI"
        Me.BrowserTopUI.Size = New System.Drawing.Size(1003, 191)
        Me.BrowserTopUI.TabIndex = 1
        '
        'Timer1
        '
        Me.Timer1.Interval = 1000
        '
        'BrowserDetails
        '
        Me.BrowserDetails._IElectriChromiumHost = Nothing
        Me.BrowserDetails.BackColor = System.Drawing.Color.White
        Me.BrowserDetails.Location = New System.Drawing.Point(42, 218)
        Me.BrowserDetails.Name = "BrowserDetails"
        Me.BrowserDetails.Size = New System.Drawing.Size(261, 129)
        Me.BrowserDetails.TabIndex = 4
        Me.BrowserDetails.TabStop = False
        '
        'BrowserSettings
        '
        Me.BrowserSettings._IElectriChromiumHost = Nothing
        Me.BrowserSettings.BackColor = System.Drawing.Color.White
        Me.BrowserSettings.Location = New System.Drawing.Point(42, 475)
        Me.BrowserSettings.Name = "BrowserSettings"
        Me.BrowserSettings.Size = New System.Drawing.Size(273, 117)
        Me.BrowserSettings.TabIndex = 5
        Me.BrowserSettings.TabStop = False
        '
        'BrowserAbout
        '
        Me.BrowserAbout._IElectriChromiumHost = Nothing
        Me.BrowserAbout.BackColor = System.Drawing.Color.White
        Me.BrowserAbout.Location = New System.Drawing.Point(707, 415)
        Me.BrowserAbout.Name = "BrowserAbout"
        Me.BrowserAbout.Size = New System.Drawing.Size(201, 186)
        Me.BrowserAbout.TabIndex = 100
        Me.BrowserAbout.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1003, 682)
        Me.Controls.Add(Me.BrowserAbout)
        Me.Controls.Add(Me.BrowserSettings)
        Me.Controls.Add(Me.BrowserDetails)
        Me.Controls.Add(Me.BrowserHomeUI)
        Me.Controls.Add(Me.BrowserOriginalPage)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.BrowserWebP)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(1019, 721)
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "AldeBex WebP Analyzer"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BrowserWebP As Electrichromium.PlumBrowser
    Friend WithEvents BrowserOriginalPage As Electrichromium.PlumBrowser
    Friend WithEvents BrowserHomeUI As Electrichromium.PlumBrowser
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents Item1ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Item2ToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents BrowserTopUI As Electrichromium.PlumBrowser
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents BrowserDetails As Electrichromium.PlumBrowser
    Friend WithEvents BrowserSettings As Electrichromium.PlumBrowser
    Friend WithEvents BrowserAbout As Electrichromium.PlumBrowser
End Class
