<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WinFormsGUI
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
        Dim UltraStatusPanel1 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim UltraStatusPanel2 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim UltraStatusPanel3 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim UltraStatusPanel4 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim UltraStatusPanel5 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim UltraStatusPanel6 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim UltraStatusPanel7 As Infragistics.Win.UltraWinStatusBar.UltraStatusPanel = New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel()
        Dim ButtonTool1 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("AutomaticMode")
        Dim LabelTool1 As Infragistics.Win.UltraWinToolbars.LabelTool = New Infragistics.Win.UltraWinToolbars.LabelTool("RunModeLabel")
        Dim UltraToolbar1 As Infragistics.Win.UltraWinToolbars.UltraToolbar = New Infragistics.Win.UltraWinToolbars.UltraToolbar("UltraToolbar1")
        Dim ButtonTool2 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("Exit")
        Dim LabelTool2 As Infragistics.Win.UltraWinToolbars.LabelTool = New Infragistics.Win.UltraWinToolbars.LabelTool("RunModeLabel")
        Dim ButtonTool3 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("AutomaticMode")
        Dim ButtonTool4 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("TestMode")
        Dim ButtonTool5 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("StopMode")
        Dim ButtonTool6 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("Debugging")
        Dim ButtonTool7 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("AutomaticMode")
        Dim ButtonTool8 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("Debugging")
        Dim ButtonTool9 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("Exit")
        Dim LabelTool3 As Infragistics.Win.UltraWinToolbars.LabelTool = New Infragistics.Win.UltraWinToolbars.LabelTool("RunModeLabel")
        Dim ButtonTool10 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("TestMode")
        Dim ButtonTool11 As Infragistics.Win.UltraWinToolbars.ButtonTool = New Infragistics.Win.UltraWinToolbars.ButtonTool("StopMode")
        Me.WinFormsGUI_Fill_Panel = New System.Windows.Forms.Panel()
        Me.JobClientMessages_TextBox = New System.Windows.Forms.TextBox()
        Me.Header_Label = New System.Windows.Forms.Label()
        Me.StatusBar = New Infragistics.Win.UltraWinStatusBar.UltraStatusBar()
        Me._WinFormsGUI_Toolbars_Dock_Area_Left = New Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea()
        Me.UltraToolbarsManager1 = New Infragistics.Win.UltraWinToolbars.UltraToolbarsManager(Me.components)
        Me._WinFormsGUI_Toolbars_Dock_Area_Right = New Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea()
        Me._WinFormsGUI_Toolbars_Dock_Area_Top = New Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea()
        Me._WinFormsGUI_Toolbars_Dock_Area_Bottom = New Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea()
        Me.UltraTabbedMdiManager1 = New Infragistics.Win.UltraWinTabbedMdi.UltraTabbedMdiManager(Me.components)
        Me.JobInfoAndJobExecuteAreaSplitter = New System.Windows.Forms.Splitter()
        Me.WinFormsGUI_Fill_Panel.SuspendLayout()
        CType(Me.UltraToolbarsManager1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.UltraTabbedMdiManager1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'WinFormsGUI_Fill_Panel
        '
        Me.WinFormsGUI_Fill_Panel.Controls.Add(Me.JobClientMessages_TextBox)
        Me.WinFormsGUI_Fill_Panel.Controls.Add(Me.Header_Label)
        Me.WinFormsGUI_Fill_Panel.Cursor = System.Windows.Forms.Cursors.Default
        Me.WinFormsGUI_Fill_Panel.Dock = System.Windows.Forms.DockStyle.Top
        Me.WinFormsGUI_Fill_Panel.Location = New System.Drawing.Point(0, 28)
        Me.WinFormsGUI_Fill_Panel.Name = "WinFormsGUI_Fill_Panel"
        Me.WinFormsGUI_Fill_Panel.Size = New System.Drawing.Size(1019, 231)
        Me.WinFormsGUI_Fill_Panel.TabIndex = 0
        '
        'JobClientMessages_TextBox
        '
        Me.JobClientMessages_TextBox.BackColor = System.Drawing.SystemColors.Info
        Me.JobClientMessages_TextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.JobClientMessages_TextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.JobClientMessages_TextBox.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.JobClientMessages_TextBox.Location = New System.Drawing.Point(0, 16)
        Me.JobClientMessages_TextBox.Multiline = True
        Me.JobClientMessages_TextBox.Name = "JobClientMessages_TextBox"
        Me.JobClientMessages_TextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.JobClientMessages_TextBox.Size = New System.Drawing.Size(1019, 215)
        Me.JobClientMessages_TextBox.TabIndex = 28
        Me.JobClientMessages_TextBox.Tag = "91-JobScriptHeader"
        Me.JobClientMessages_TextBox.WordWrap = False
        '
        'Header_Label
        '
        Me.Header_Label.AutoSize = True
        Me.Header_Label.Dock = System.Windows.Forms.DockStyle.Top
        Me.Header_Label.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Header_Label.Location = New System.Drawing.Point(0, 0)
        Me.Header_Label.Name = "Header_Label"
        Me.Header_Label.Size = New System.Drawing.Size(132, 16)
        Me.Header_Label.TabIndex = 27
        Me.Header_Label.Text = "JobClient information:"
        '
        'StatusBar
        '
        Me.StatusBar.Location = New System.Drawing.Point(0, 519)
        Me.StatusBar.Name = "StatusBar"
        UltraStatusPanel1.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.Automatic
        UltraStatusPanel1.Text = "next JobServer Connection:"
        UltraStatusPanel1.WrapText = Infragistics.Win.DefaultableBoolean.[False]
        UltraStatusPanel2.Key = "NextJobServerConnection"
        UltraStatusPanel2.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.Automatic
        UltraStatusPanel2.Text = "unknown"
        UltraStatusPanel3.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.Automatic
        UltraStatusPanel3.Text = "current Action:"
        UltraStatusPanel3.Width = 20
        UltraStatusPanel4.Key = "CurrentAction"
        UltraStatusPanel4.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.Automatic
        UltraStatusPanel4.Text = "none"
        UltraStatusPanel5.Key = "Progress"
        UltraStatusPanel5.ProgressBarInfo.ShowLabel = False
        UltraStatusPanel5.ProgressBarInfo.Style = Infragistics.Win.UltraWinProgressBar.ProgressBarStyle.Continuous
        UltraStatusPanel5.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.Fixed
        UltraStatusPanel5.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.Progress
        UltraStatusPanel5.Width = 150
        UltraStatusPanel6.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.Automatic
        UltraStatusPanel6.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.[Date]
        UltraStatusPanel7.SizingMode = Infragistics.Win.UltraWinStatusBar.PanelSizingMode.Automatic
        UltraStatusPanel7.Style = Infragistics.Win.UltraWinStatusBar.PanelStyle.MarqueeProgressBar
        Me.StatusBar.Panels.AddRange(New Infragistics.Win.UltraWinStatusBar.UltraStatusPanel() {UltraStatusPanel1, UltraStatusPanel2, UltraStatusPanel3, UltraStatusPanel4, UltraStatusPanel5, UltraStatusPanel6, UltraStatusPanel7})
        Me.StatusBar.Size = New System.Drawing.Size(1019, 23)
        Me.StatusBar.TabIndex = 0
        Me.StatusBar.Text = "UltraStatusBar1"
        Me.StatusBar.ViewStyle = Infragistics.Win.UltraWinStatusBar.ViewStyle.XP
        '
        '_WinFormsGUI_Toolbars_Dock_Area_Left
        '
        Me._WinFormsGUI_Toolbars_Dock_Area_Left.AccessibleRole = System.Windows.Forms.AccessibleRole.Grouping
        Me._WinFormsGUI_Toolbars_Dock_Area_Left.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(229, Byte), Integer), CType(CType(215, Byte), Integer))
        Me._WinFormsGUI_Toolbars_Dock_Area_Left.DockedPosition = Infragistics.Win.UltraWinToolbars.DockedPosition.Left
        Me._WinFormsGUI_Toolbars_Dock_Area_Left.ForeColor = System.Drawing.SystemColors.ControlText
        Me._WinFormsGUI_Toolbars_Dock_Area_Left.Location = New System.Drawing.Point(0, 28)
        Me._WinFormsGUI_Toolbars_Dock_Area_Left.Name = "_WinFormsGUI_Toolbars_Dock_Area_Left"
        Me._WinFormsGUI_Toolbars_Dock_Area_Left.Size = New System.Drawing.Size(0, 491)
        Me._WinFormsGUI_Toolbars_Dock_Area_Left.ToolbarsManager = Me.UltraToolbarsManager1
        '
        'UltraToolbarsManager1
        '
        Me.UltraToolbarsManager1.DesignerFlags = 1
        Me.UltraToolbarsManager1.DockWithinContainer = Me
        Me.UltraToolbarsManager1.DockWithinContainerBaseType = GetType(System.Windows.Forms.Form)
        Me.UltraToolbarsManager1.MiniToolbar.NonInheritedTools.AddRange(New Infragistics.Win.UltraWinToolbars.ToolBase() {ButtonTool1, LabelTool1})
        Me.UltraToolbarsManager1.Style = Infragistics.Win.UltraWinToolbars.ToolbarStyle.Office2003
        UltraToolbar1.DockedColumn = 0
        UltraToolbar1.DockedRow = 0
        LabelTool2.InstanceProps.IsFirstInGroup = True
        ButtonTool6.InstanceProps.IsFirstInGroup = True
        UltraToolbar1.NonInheritedTools.AddRange(New Infragistics.Win.UltraWinToolbars.ToolBase() {ButtonTool2, LabelTool2, ButtonTool3, ButtonTool4, ButtonTool5, ButtonTool6})
        UltraToolbar1.Text = "UltraToolbar1"
        Me.UltraToolbarsManager1.Toolbars.AddRange(New Infragistics.Win.UltraWinToolbars.UltraToolbar() {UltraToolbar1})
        ButtonTool7.SharedPropsInternal.Caption = "Automatic"
        ButtonTool7.SharedPropsInternal.DisplayStyle = Infragistics.Win.UltraWinToolbars.ToolDisplayStyle.TextOnlyInMenus
        ButtonTool8.SharedPropsInternal.Caption = "Debugging"
        ButtonTool8.SharedPropsInternal.DisplayStyle = Infragistics.Win.UltraWinToolbars.ToolDisplayStyle.TextOnlyInMenus
        ButtonTool9.SharedPropsInternal.Caption = "Exit"
        ButtonTool9.SharedPropsInternal.DisplayStyle = Infragistics.Win.UltraWinToolbars.ToolDisplayStyle.TextOnlyInMenus
        LabelTool3.SharedPropsInternal.Caption = "Run Mode:"
        LabelTool3.SharedPropsInternal.DisplayStyle = Infragistics.Win.UltraWinToolbars.ToolDisplayStyle.TextOnlyInMenus
        ButtonTool10.SharedPropsInternal.Caption = "Test"
        ButtonTool10.SharedPropsInternal.DisplayStyle = Infragistics.Win.UltraWinToolbars.ToolDisplayStyle.TextOnlyInMenus
        ButtonTool11.SharedPropsInternal.Caption = "Stop"
        ButtonTool11.SharedPropsInternal.DisplayStyle = Infragistics.Win.UltraWinToolbars.ToolDisplayStyle.TextOnlyInMenus
        Me.UltraToolbarsManager1.Tools.AddRange(New Infragistics.Win.UltraWinToolbars.ToolBase() {ButtonTool7, ButtonTool8, ButtonTool9, LabelTool3, ButtonTool10, ButtonTool11})
        '
        '_WinFormsGUI_Toolbars_Dock_Area_Right
        '
        Me._WinFormsGUI_Toolbars_Dock_Area_Right.AccessibleRole = System.Windows.Forms.AccessibleRole.Grouping
        Me._WinFormsGUI_Toolbars_Dock_Area_Right.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(229, Byte), Integer), CType(CType(215, Byte), Integer))
        Me._WinFormsGUI_Toolbars_Dock_Area_Right.DockedPosition = Infragistics.Win.UltraWinToolbars.DockedPosition.Right
        Me._WinFormsGUI_Toolbars_Dock_Area_Right.ForeColor = System.Drawing.SystemColors.ControlText
        Me._WinFormsGUI_Toolbars_Dock_Area_Right.Location = New System.Drawing.Point(1019, 28)
        Me._WinFormsGUI_Toolbars_Dock_Area_Right.Name = "_WinFormsGUI_Toolbars_Dock_Area_Right"
        Me._WinFormsGUI_Toolbars_Dock_Area_Right.Size = New System.Drawing.Size(0, 491)
        Me._WinFormsGUI_Toolbars_Dock_Area_Right.ToolbarsManager = Me.UltraToolbarsManager1
        '
        '_WinFormsGUI_Toolbars_Dock_Area_Top
        '
        Me._WinFormsGUI_Toolbars_Dock_Area_Top.AccessibleRole = System.Windows.Forms.AccessibleRole.Grouping
        Me._WinFormsGUI_Toolbars_Dock_Area_Top.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(229, Byte), Integer), CType(CType(215, Byte), Integer))
        Me._WinFormsGUI_Toolbars_Dock_Area_Top.DockedPosition = Infragistics.Win.UltraWinToolbars.DockedPosition.Top
        Me._WinFormsGUI_Toolbars_Dock_Area_Top.ForeColor = System.Drawing.SystemColors.ControlText
        Me._WinFormsGUI_Toolbars_Dock_Area_Top.Location = New System.Drawing.Point(0, 0)
        Me._WinFormsGUI_Toolbars_Dock_Area_Top.Name = "_WinFormsGUI_Toolbars_Dock_Area_Top"
        Me._WinFormsGUI_Toolbars_Dock_Area_Top.Size = New System.Drawing.Size(1019, 28)
        Me._WinFormsGUI_Toolbars_Dock_Area_Top.ToolbarsManager = Me.UltraToolbarsManager1
        '
        '_WinFormsGUI_Toolbars_Dock_Area_Bottom
        '
        Me._WinFormsGUI_Toolbars_Dock_Area_Bottom.AccessibleRole = System.Windows.Forms.AccessibleRole.Grouping
        Me._WinFormsGUI_Toolbars_Dock_Area_Bottom.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(229, Byte), Integer), CType(CType(215, Byte), Integer))
        Me._WinFormsGUI_Toolbars_Dock_Area_Bottom.DockedPosition = Infragistics.Win.UltraWinToolbars.DockedPosition.Bottom
        Me._WinFormsGUI_Toolbars_Dock_Area_Bottom.ForeColor = System.Drawing.SystemColors.ControlText
        Me._WinFormsGUI_Toolbars_Dock_Area_Bottom.Location = New System.Drawing.Point(0, 519)
        Me._WinFormsGUI_Toolbars_Dock_Area_Bottom.Name = "_WinFormsGUI_Toolbars_Dock_Area_Bottom"
        Me._WinFormsGUI_Toolbars_Dock_Area_Bottom.Size = New System.Drawing.Size(1019, 0)
        Me._WinFormsGUI_Toolbars_Dock_Area_Bottom.ToolbarsManager = Me.UltraToolbarsManager1
        '
        'UltraTabbedMdiManager1
        '
        Me.UltraTabbedMdiManager1.MdiParent = Me
        Me.UltraTabbedMdiManager1.TabSettings.AllowClose = Infragistics.Win.DefaultableBoolean.[False]
        Me.UltraTabbedMdiManager1.TabSettings.CloseButtonVisibility = Infragistics.Win.UltraWinTabs.TabCloseButtonVisibility.Never
        Me.UltraTabbedMdiManager1.TabSettings.DisplayFormIcon = Infragistics.Win.DefaultableBoolean.[False]
        Me.UltraTabbedMdiManager1.ViewStyle = Infragistics.Win.UltraWinTabbedMdi.ViewStyle.Standard
        '
        'JobInfoAndJobExecuteAreaSplitter
        '
        Me.JobInfoAndJobExecuteAreaSplitter.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.JobInfoAndJobExecuteAreaSplitter.Dock = System.Windows.Forms.DockStyle.Top
        Me.JobInfoAndJobExecuteAreaSplitter.Location = New System.Drawing.Point(0, 259)
        Me.JobInfoAndJobExecuteAreaSplitter.Name = "JobInfoAndJobExecuteAreaSplitter"
        Me.JobInfoAndJobExecuteAreaSplitter.Size = New System.Drawing.Size(1019, 8)
        Me.JobInfoAndJobExecuteAreaSplitter.TabIndex = 6
        Me.JobInfoAndJobExecuteAreaSplitter.TabStop = False
        '
        'WinFormsGUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1019, 542)
        Me.Controls.Add(Me.JobInfoAndJobExecuteAreaSplitter)
        Me.Controls.Add(Me.WinFormsGUI_Fill_Panel)
        Me.Controls.Add(Me._WinFormsGUI_Toolbars_Dock_Area_Left)
        Me.Controls.Add(Me._WinFormsGUI_Toolbars_Dock_Area_Right)
        Me.Controls.Add(Me._WinFormsGUI_Toolbars_Dock_Area_Top)
        Me.Controls.Add(Me._WinFormsGUI_Toolbars_Dock_Area_Bottom)
        Me.Controls.Add(Me.StatusBar)
        Me.IsMdiContainer = True
        Me.Name = "WinFormsGUI"
        Me.Text = "WinFormsGUI"
        Me.WinFormsGUI_Fill_Panel.ResumeLayout(False)
        Me.WinFormsGUI_Fill_Panel.PerformLayout()
        CType(Me.UltraToolbarsManager1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.UltraTabbedMdiManager1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents UltraToolbarsManager1 As Infragistics.Win.UltraWinToolbars.UltraToolbarsManager
    Friend WithEvents WinFormsGUI_Fill_Panel As System.Windows.Forms.Panel
    Friend WithEvents _WinFormsGUI_Toolbars_Dock_Area_Left As Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea
    Friend WithEvents _WinFormsGUI_Toolbars_Dock_Area_Right As Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea
    Friend WithEvents _WinFormsGUI_Toolbars_Dock_Area_Top As Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea
    Friend WithEvents _WinFormsGUI_Toolbars_Dock_Area_Bottom As Infragistics.Win.UltraWinToolbars.UltraToolbarsDockArea
    Friend WithEvents JobClientMessages_TextBox As System.Windows.Forms.TextBox
    Friend WithEvents Header_Label As System.Windows.Forms.Label
    Friend WithEvents StatusBar As Infragistics.Win.UltraWinStatusBar.UltraStatusBar
    Friend WithEvents UltraTabbedMdiManager1 As Infragistics.Win.UltraWinTabbedMdi.UltraTabbedMdiManager
    Friend WithEvents JobInfoAndJobExecuteAreaSplitter As System.Windows.Forms.Splitter
End Class
