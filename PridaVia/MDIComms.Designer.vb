<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MDIComms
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
    Friend WithEvents UiStatusBar1 As Janus.Windows.UI.StatusBar.UIStatusBar

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim Style1 As Janus.Windows.Common.JanusColorScheme = New Janus.Windows.Common.JanusColorScheme()
        Dim grpControl As Janus.Windows.ButtonBar.ButtonBarGroup = New Janus.Windows.ButtonBar.ButtonBarGroup()
        Dim btnSelectAll As Janus.Windows.ButtonBar.ButtonBarItem = New Janus.Windows.ButtonBar.ButtonBarItem()
        Dim btnDeSelectAll As Janus.Windows.ButtonBar.ButtonBarItem
        Dim btnTemplates As Janus.Windows.ButtonBar.ButtonBarItem
        Dim btnPrint As Janus.Windows.ButtonBar.ButtonBarItem
        Dim btnWord As Janus.Windows.ButtonBar.ButtonBarItem
        Dim SEP1 As Janus.Windows.ButtonBar.ButtonBarItem
        Dim btnSetting As Janus.Windows.ButtonBar.ButtonBarItem
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MDIComms))
        btnDeSelectAll = New Janus.Windows.ButtonBar.ButtonBarItem()
        btnTemplates = New Janus.Windows.ButtonBar.ButtonBarItem()
        btnPrint = New Janus.Windows.ButtonBar.ButtonBarItem()
        btnWord = New Janus.Windows.ButtonBar.ButtonBarItem()
        SEP1 = New Janus.Windows.ButtonBar.ButtonBarItem()
        btnSetting = New Janus.Windows.ButtonBar.ButtonBarItem()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.VisualStyleManager1 = New Janus.Windows.Common.VisualStyleManager(Me.components)
        Me.UiStatusBar1 = New Janus.Windows.UI.StatusBar.UIStatusBar()
        Me.mdiButtonBar = New Janus.Windows.ButtonBar.ButtonBar()
        CType(Me.mdiButtonBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Style1
        '
        Style1.ActiveCaptionColor = System.Drawing.SystemColors.ButtonShadow
        Style1.HighlightTextColor = System.Drawing.SystemColors.HighlightText
        Style1.Name = "Style1"
        Style1.OfficeCustomColor = System.Drawing.Color.Empty
        Style1.VisualStyle = Janus.Windows.Common.VisualStyle.Office2010
        Me.VisualStyleManager1.ColorSchemes.Add(Style1)
        Me.VisualStyleManager1.DefaultColorScheme = "Style1"
        '
        'UiStatusBar1
        '
        Me.UiStatusBar1.Location = New System.Drawing.Point(0, 548)
        Me.UiStatusBar1.Name = "UiStatusBar1"
        Me.UiStatusBar1.Size = New System.Drawing.Size(765, 23)
        Me.UiStatusBar1.TabIndex = 14
        '
        'mdiButtonBar
        '
        Me.mdiButtonBar.AllowDragGroups = False
        Me.mdiButtonBar.Dock = System.Windows.Forms.DockStyle.Top
        Me.mdiButtonBar.GroupAppearance = Janus.Windows.ButtonBar.GroupAppearance.Flat
        grpControl.BackGroundImageDrawMode = Janus.Windows.ButtonBar.ImageDrawMode.StretchHorizontal
        btnSelectAll.Image = CType(resources.GetObject("mdiButtonBar_Item_0_0.Image"), System.Drawing.Image)
        btnSelectAll.Key = "btnSelectAll"
        btnSelectAll.Text = "&Select All"
        btnDeSelectAll.Image = CType(resources.GetObject("mdiButtonBar_Item_0_1.Image"), System.Drawing.Image)
        btnDeSelectAll.Key = "btnDeselectAll"
        btnDeSelectAll.Text = "&Deselect All"
        btnTemplates.Image = CType(resources.GetObject("mdiButtonBar_Item_0_2.Image"), System.Drawing.Image)
        btnTemplates.Key = "btnTemplateManager"
        btnTemplates.Text = "&Templates"
        btnPrint.Image = CType(resources.GetObject("mdiButtonBar_Item_0_3.Image"), System.Drawing.Image)
        btnPrint.Key = "btnPrint"
        btnPrint.Text = "&Generate"
        btnWord.Image = CType(resources.GetObject("mdiButtonBar_Item_0_4.Image"), System.Drawing.Image)
        btnWord.Key = "btnWord"
        btnWord.Text = "Install Addin"
        SEP1.Enabled = False
        SEP1.Image = CType(resources.GetObject("mdiButtonBar_Item_0_5.Image"), System.Drawing.Image)
        SEP1.Key = "SEP1"
        btnSetting.Image = CType(resources.GetObject("mdiButtonBar_Item_0_6.Image"), System.Drawing.Image)
        btnSetting.Key = "btnSetting"
        btnSetting.Text = "S&ettings"
        grpControl.Items.AddRange(New Janus.Windows.ButtonBar.ButtonBarItem() {btnSelectAll, btnDeSelectAll, btnTemplates, btnPrint, btnWord, SEP1, btnSetting})
        grpControl.Key = "grpControl"
        grpControl.Text = "Control"
        grpControl.TextAlignment = Janus.Windows.ButtonBar.Alignment.Near
        Me.mdiButtonBar.Groups.AddRange(New Janus.Windows.ButtonBar.ButtonBarGroup() {grpControl})
        Me.mdiButtonBar.HeaderGroupVisible = False
        Me.mdiButtonBar.ItemAppearance = Janus.Windows.ButtonBar.ItemAppearance.Flat
        Me.mdiButtonBar.KeepSelection = False
        Me.mdiButtonBar.LargeImageSize = New System.Drawing.Size(48, 48)
        Me.mdiButtonBar.Location = New System.Drawing.Point(0, 0)
        Me.mdiButtonBar.Margin = New System.Windows.Forms.Padding(0)
        Me.mdiButtonBar.Name = "mdiButtonBar"
        Me.mdiButtonBar.Orientation = Janus.Windows.ButtonBar.ButtonBarOrientation.Horizontal
        Me.mdiButtonBar.SelectionArea = Janus.Windows.ButtonBar.SelectionArea.FullItem
        Me.mdiButtonBar.Size = New System.Drawing.Size(765, 90)
        Me.mdiButtonBar.TabIndex = 18
        Me.mdiButtonBar.UnfoldEffect = Janus.Windows.ButtonBar.UnfoldEffect.None
        Me.mdiButtonBar.VisualStyle = Janus.Windows.ButtonBar.VisualStyle.Office2010
        Me.mdiButtonBar.VisualStyleAreas.ControlBorderStyle = Janus.Windows.ButtonBar.VisualStyle.VS2010
        Me.mdiButtonBar.VisualStyleAreas.GroupsStyle = Janus.Windows.ButtonBar.VisualStyle.VS2010
        Me.mdiButtonBar.VisualStyleAreas.ItemsStyle = Janus.Windows.ButtonBar.VisualStyle.VS2010
        Me.mdiButtonBar.VisualStyleManager = Me.VisualStyleManager1
        '
        'MDIComms
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(765, 571)
        Me.Controls.Add(Me.mdiButtonBar)
        Me.Controls.Add(Me.UiStatusBar1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.Name = "MDIComms"
        Me.Text = "Lanviria Communications"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        CType(Me.mdiButtonBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents VisualStyleManager1 As Janus.Windows.Common.VisualStyleManager
    Friend WithEvents mdiButtonBar As Janus.Windows.ButtonBar.ButtonBar

End Class
