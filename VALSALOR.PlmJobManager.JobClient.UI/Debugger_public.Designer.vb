<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Debugger
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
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

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim ListViewItem1 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"1342", "17:20:16.123", "Debug", "1723"}, -1, System.Drawing.Color.Red, System.Drawing.Color.Empty, Nothing)
        Dim ListViewItem2 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Debug", "sub 2.1"}, -1)
        Dim ListViewItem3 As System.Windows.Forms.ListViewItem = New System.Windows.Forms.ListViewItem(New String() {"Item 3", "s3.1"}, -1)
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Debugger))
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.SaveButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.PauseButton = New System.Windows.Forms.ToolStripButton
        Me.ClearButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel
        Me.DebugButton = New System.Windows.Forms.ToolStripButton
        Me.TraceButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripLabel2 = New System.Windows.Forms.ToolStripLabel
        Me.FilterTextbox = New System.Windows.Forms.ToolStripTextBox
        Me.FilterClearButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator
        Me.ToolStripLabel3 = New System.Windows.Forms.ToolStripLabel
        Me.HighlightTextBox = New System.Windows.Forms.ToolStripTextBox
        Me.HighlightClearButton = New System.Windows.Forms.ToolStripButton
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator
        Me.TestButton = New System.Windows.Forms.ToolStripButton
        Me.DebugList = New System.Windows.Forms.ListView
        Me.LogIdColumn = New System.Windows.Forms.ColumnHeader
        Me.TimestampColumn = New System.Windows.Forms.ColumnHeader
        Me.LevelColumn = New System.Windows.Forms.ColumnHeader
        Me.ThreadColumn = New System.Windows.Forms.ColumnHeader
        Me.MessageColumn = New System.Windows.Forms.ColumnHeader
        Me.CallsiteColumn = New System.Windows.Forms.ColumnHeader
        Me.SaveFileDialog = New System.Windows.Forms.SaveFileDialog
        Me.LoadButton = New System.Windows.Forms.ToolStripButton
        Me.OpenFileDialog = New System.Windows.Forms.OpenFileDialog
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStrip1
        '
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LoadButton, Me.SaveButton, Me.ToolStripSeparator2, Me.PauseButton, Me.ClearButton, Me.ToolStripSeparator1, Me.ToolStripLabel1, Me.DebugButton, Me.TraceButton, Me.ToolStripSeparator3, Me.ToolStripLabel2, Me.FilterTextbox, Me.FilterClearButton, Me.ToolStripSeparator4, Me.ToolStripLabel3, Me.HighlightTextBox, Me.HighlightClearButton, Me.ToolStripSeparator5, Me.TestButton})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(1078, 25)
        Me.ToolStrip1.TabIndex = 0
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'SaveButton
        '
        Me.SaveButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.SaveButton.Image = CType(resources.GetObject("SaveButton.Image"), System.Drawing.Image)
        Me.SaveButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(35, 22)
        Me.SaveButton.Text = "&Save"
        Me.SaveButton.ToolTipText = "Save the debugging output to a file"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(6, 25)
        '
        'PauseButton
        '
        Me.PauseButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.PauseButton.Image = CType(resources.GetObject("PauseButton.Image"), System.Drawing.Image)
        Me.PauseButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PauseButton.Name = "PauseButton"
        Me.PauseButton.Size = New System.Drawing.Size(42, 22)
        Me.PauseButton.Text = "&Pause"
        Me.PauseButton.ToolTipText = "Pause the debugging"
        '
        'ClearButton
        '
        Me.ClearButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ClearButton.Image = CType(resources.GetObject("ClearButton.Image"), System.Drawing.Image)
        Me.ClearButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ClearButton.Name = "ClearButton"
        Me.ClearButton.Size = New System.Drawing.Size(38, 22)
        Me.ClearButton.Text = "&Clear"
        Me.ClearButton.ToolTipText = "Clear the debugging area"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        Me.ToolStripLabel1.Size = New System.Drawing.Size(130, 22)
        Me.ToolStripLabel1.Text = "Message-level to show:"
        '
        'DebugButton
        '
        Me.DebugButton.Checked = True
        Me.DebugButton.CheckState = System.Windows.Forms.CheckState.Checked
        Me.DebugButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.DebugButton.Image = CType(resources.GetObject("DebugButton.Image"), System.Drawing.Image)
        Me.DebugButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.DebugButton.Name = "DebugButton"
        Me.DebugButton.Size = New System.Drawing.Size(46, 22)
        Me.DebugButton.Text = "&Debug"
        Me.DebugButton.ToolTipText = "show Debug-level messages only"
        '
        'TraceButton
        '
        Me.TraceButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.TraceButton.Image = CType(resources.GetObject("TraceButton.Image"), System.Drawing.Image)
        Me.TraceButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TraceButton.Name = "TraceButton"
        Me.TraceButton.Size = New System.Drawing.Size(40, 22)
        Me.TraceButton.Text = "&Trace"
        Me.TraceButton.ToolTipText = "Show detailed tracing information"
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripLabel2
        '
        Me.ToolStripLabel2.Name = "ToolStripLabel2"
        Me.ToolStripLabel2.Size = New System.Drawing.Size(36, 22)
        Me.ToolStripLabel2.Text = "&Filter:"
        '
        'FilterTextbox
        '
        Me.FilterTextbox.Name = "FilterTextbox"
        Me.FilterTextbox.Size = New System.Drawing.Size(150, 25)
        '
        'FilterClearButton
        '
        Me.FilterClearButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.FilterClearButton.Image = CType(resources.GetObject("FilterClearButton.Image"), System.Drawing.Image)
        Me.FilterClearButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.FilterClearButton.Name = "FilterClearButton"
        Me.FilterClearButton.Size = New System.Drawing.Size(23, 22)
        Me.FilterClearButton.Text = "X"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(6, 25)
        '
        'ToolStripLabel3
        '
        Me.ToolStripLabel3.Name = "ToolStripLabel3"
        Me.ToolStripLabel3.Size = New System.Drawing.Size(60, 22)
        Me.ToolStripLabel3.Text = "&Highlight:"
        '
        'HighlightTextBox
        '
        Me.HighlightTextBox.Name = "HighlightTextBox"
        Me.HighlightTextBox.Size = New System.Drawing.Size(150, 25)
        '
        'HighlightClearButton
        '
        Me.HighlightClearButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.HighlightClearButton.Image = CType(resources.GetObject("HighlightClearButton.Image"), System.Drawing.Image)
        Me.HighlightClearButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.HighlightClearButton.Name = "HighlightClearButton"
        Me.HighlightClearButton.Size = New System.Drawing.Size(23, 22)
        Me.HighlightClearButton.Text = "X"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(6, 25)
        '
        'TestButton
        '
        Me.TestButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.TestButton.Image = CType(resources.GetObject("TestButton.Image"), System.Drawing.Image)
        Me.TestButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.TestButton.Name = "TestButton"
        Me.TestButton.Size = New System.Drawing.Size(33, 22)
        Me.TestButton.Text = "Test"
        '
        'DebugList
        '
        Me.DebugList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.LogIdColumn, Me.TimestampColumn, Me.LevelColumn, Me.ThreadColumn, Me.MessageColumn, Me.CallsiteColumn})
        Me.DebugList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DebugList.FullRowSelect = True
        Me.DebugList.Items.AddRange(New System.Windows.Forms.ListViewItem() {ListViewItem1, ListViewItem2, ListViewItem3})
        Me.DebugList.Location = New System.Drawing.Point(0, 25)
        Me.DebugList.Name = "DebugList"
        Me.DebugList.ShowGroups = False
        Me.DebugList.ShowItemToolTips = True
        Me.DebugList.Size = New System.Drawing.Size(1078, 530)
        Me.DebugList.TabIndex = 2
        Me.DebugList.UseCompatibleStateImageBehavior = False
        Me.DebugList.View = System.Windows.Forms.View.Details
        '
        'LogIdColumn
        '
        Me.LogIdColumn.Text = "#"
        Me.LogIdColumn.Width = 45
        '
        'TimestampColumn
        '
        Me.TimestampColumn.Text = "Timestamp"
        Me.TimestampColumn.Width = 82
        '
        'LevelColumn
        '
        Me.LevelColumn.Text = "Level"
        '
        'ThreadColumn
        '
        Me.ThreadColumn.Text = "Thread"
        '
        'MessageColumn
        '
        Me.MessageColumn.Text = "Message"
        Me.MessageColumn.Width = 600
        '
        'CallsiteColumn
        '
        Me.CallsiteColumn.Text = "Callsite"
        Me.CallsiteColumn.Width = 200
        '
        'SaveFileDialog
        '
        Me.SaveFileDialog.DefaultExt = "xml"
        Me.SaveFileDialog.Filter = "XML-Serialisiert|*.xml|Text Logfile|*.log"
        '
        'LoadButton
        '
        Me.LoadButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.LoadButton.Image = CType(resources.GetObject("LoadButton.Image"), System.Drawing.Image)
        Me.LoadButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.LoadButton.Name = "LoadButton"
        Me.LoadButton.Size = New System.Drawing.Size(37, 22)
        Me.LoadButton.Text = "&Load"
        '
        'OpenFileDialog
        '
        Me.OpenFileDialog.DefaultExt = "xml"
        Me.OpenFileDialog.Filter = "XML-Serialisierte Logs|*.xml"
        '
        'Debugger
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1078, 555)
        Me.Controls.Add(Me.DebugList)
        Me.Controls.Add(Me.ToolStrip1)
        Me.Name = "Debugger"
        Me.Text = "Debugger"
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents DebugButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents TraceButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripLabel1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents DebugList As System.Windows.Forms.ListView
    Friend WithEvents TimestampColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents LevelColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PauseButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ClearButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SaveButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents LogIdColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ThreadColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents MessageColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripLabel2 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents FilterTextbox As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents ToolStripLabel3 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents HighlightTextBox As System.Windows.Forms.ToolStripTextBox
    Friend WithEvents FilterClearButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents HighlightClearButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents CallsiteColumn As System.Windows.Forms.ColumnHeader
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TestButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents SaveFileDialog As System.Windows.Forms.SaveFileDialog
    Friend WithEvents LoadButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents OpenFileDialog As System.Windows.Forms.OpenFileDialog
End Class
