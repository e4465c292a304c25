' Stand-in for the Infragistics Windows Forms controls: only the types and members that
' WinFormsGUI and its designer use, on plain Windows Forms controls. The toolbar manager shows its
' toolbars as ToolStrips in the top dock area, the status bar is a StatusStrip with keyed panels,
' and the tabbed MDI manager leaves the job windows as plain MDI children.

Namespace Infragistics.Win
    Public Enum DefaultableBoolean
        [Default]
        [True]
        [False]
    End Enum
End Namespace

Namespace Infragistics.Win.UltraWinProgressBar
    Public Enum ProgressBarStyle
        [Default]
        Continuous
        Segmented
    End Enum
End Namespace

Namespace Infragistics.Win.UltraWinTabs
    Public Enum TabCloseButtonVisibility
        [Default]
        Always
        Never
    End Enum
End Namespace

Namespace Infragistics.Win.UltraWinStatusBar

    Public Enum PanelSizingMode
        [Default]
        Automatic
        Fixed
    End Enum

    Public Enum PanelStyle
        Text
        Progress
        [Date]
        MarqueeProgressBar
    End Enum

    Public Enum ViewStyle
        [Default]
        XP
    End Enum

    Public Class ProgressBarInfo
        Friend Bar As New ToolStripProgressBar
        ''' <summary>
        ''' ShowLabel and Style are only stored in this stub and never reach the
        ''' ToolStripProgressBar, whereas the library's progress panel draws its label and uses the
        ''' chosen style.
        ''' </summary>
        Public Property ShowLabel As Boolean
        Public Property Style As UltraWinProgressBar.ProgressBarStyle

        Public Property Value As Integer
            Get
                Return Bar.Value
            End Get
            Set(value As Integer)
                Bar.Value = value
            End Set
        End Property

        Public ReadOnly Property Minimum As Integer
            Get
                Return Bar.Minimum
            End Get
        End Property

        Public ReadOnly Property Maximum As Integer
            Get
                Return Bar.Maximum
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A panel of the status bar: a label, or a progress bar for the progress styles.
    ''' </summary>
    Public Class UltraStatusPanel
        Public Property Key As String = ""
        Public Property SizingMode As PanelSizingMode
        Public Property Style As PanelStyle
        Public Property Width As Integer
        Public Property WrapText As DefaultableBoolean
        Public ReadOnly Property ProgressBarInfo As New ProgressBarInfo
        Private ReadOnly Label As New ToolStripStatusLabel

        Public Property Text As String
            Get
                Return Label.Text
            End Get
            Set(value As String)
                Label.Text = value
            End Set
        End Property

        ''' <summary>
        ''' This stub uses Width only for the progress styles; for text and date panels, Width,
        ''' SizingMode and WrapText change nothing, unlike the library, where a panel's sizing mode
        ''' and width set its size.
        ''' </summary>
        Friend Function CreateItem() As ToolStripItem
            Select Case Style
                Case PanelStyle.Progress, PanelStyle.MarqueeProgressBar
                    If Style = PanelStyle.MarqueeProgressBar Then ProgressBarInfo.Bar.Style = Windows.Forms.ProgressBarStyle.Marquee
                    If Width > 0 Then ProgressBarInfo.Bar.Width = Width
                    Return ProgressBarInfo.Bar
                Case PanelStyle.Date
                    Label.Text = Date.Today.ToShortDateString
            End Select
            Return Label
        End Function
    End Class

    Public Class UltraStatusPanelsCollection
        Private ReadOnly Owner As UltraStatusBar
        Private ReadOnly Panels As New List(Of UltraStatusPanel)

        Friend Sub New(owner As UltraStatusBar)
            Me.Owner = owner
        End Sub

        Public Sub AddRange(panels As UltraStatusPanel())
            For Each panel In panels
                Me.Panels.Add(panel)
                Owner.Items.Add(panel.CreateItem)
            Next
        End Sub

        Default Public ReadOnly Property Item(key As String) As UltraStatusPanel
            Get
                Return Panels.First(Function(p) p.Key = key)
            End Get
        End Property
    End Class

    Public Class UltraStatusBar
        Inherits StatusStrip

        Public ReadOnly Property Panels As UltraStatusPanelsCollection
        Public Property ViewStyle As ViewStyle

        Public Sub New()
            Panels = New UltraStatusPanelsCollection(Me)
        End Sub
    End Class

End Namespace

Namespace Infragistics.Win.UltraWinToolbars

    Public Enum DockedPosition
        Left
        Right
        Top
        Bottom
    End Enum

    Public Enum ToolbarStyle
        [Default]
        Office2003
    End Enum

    Public Enum ToolDisplayStyle
        [Default]
        TextOnlyInMenus
    End Enum

    Public Class SharedProps
        Public Property Caption As String = ""
        Public Property DisplayStyle As ToolDisplayStyle
    End Class

    Public Class InstanceProps
        Public Property IsFirstInGroup As Boolean
    End Class

    Public MustInherit Class ToolBase
        Public ReadOnly Property Key As String
        Public ReadOnly Property SharedPropsInternal As New SharedProps
        Public ReadOnly Property InstanceProps As New InstanceProps

        Protected Sub New(key As String)
            Me.Key = key
        End Sub
    End Class

    Public Class ButtonTool
        Inherits ToolBase
        Public Sub New(key As String)
            MyBase.New(key)
        End Sub
    End Class

    Public Class LabelTool
        Inherits ToolBase
        Public Sub New(key As String)
            MyBase.New(key)
        End Sub
    End Class

    Public Class ToolsCollection
        Inherits List(Of ToolBase)
    End Class

    Public Class UltraToolbar
        Public Property DockedColumn As Integer
        Public Property DockedRow As Integer
        Public Property Text As String
        Public ReadOnly Property NonInheritedTools As New ToolsCollection
        Public ReadOnly Property Key As String

        Public Sub New(key As String)
            Me.Key = key
        End Sub
    End Class

    Public Class MiniToolbar
        Public ReadOnly Property NonInheritedTools As New ToolsCollection
    End Class

    Public Class ToolClickEventArgs
        Inherits EventArgs
        Public ReadOnly Property Tool As ToolBase

        Public Sub New(tool As ToolBase)
            Me.Tool = tool
        End Sub
    End Class

    ''' <summary>
    ''' Docks at its position and holds the toolbars of its manager that are shown there.
    ''' </summary>
    Public Class UltraToolbarsDockArea
        Inherits Panel

        Private dockedPosition_lp As DockedPosition
        Private toolbarsManager_lp As UltraToolbarsManager

        Public Property DockedPosition As DockedPosition
            Get
                Return dockedPosition_lp
            End Get
            Set(value As DockedPosition)
                dockedPosition_lp = value
                Dock = DirectCast([Enum].Parse(GetType(DockStyle), value.ToString), DockStyle)
            End Set
        End Property

        Public Property ToolbarsManager As UltraToolbarsManager
            Get
                Return toolbarsManager_lp
            End Get
            Set(value As UltraToolbarsManager)
                toolbarsManager_lp = value
                value.DockAreas.Add(Me)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Shows each toolbar as a ToolStrip in the top dock area; a button raises ToolClick with its tool.
    ''' </summary>
    Public Class UltraToolbarsManager
        Inherits System.ComponentModel.Component
        Implements System.ComponentModel.ISupportInitialize

        Public Event ToolClick(sender As Object, e As ToolClickEventArgs)
        Public Property DesignerFlags As Integer
        Public Property DockWithinContainer As Control
        Public Property DockWithinContainerBaseType As Type
        Public Property Style As ToolbarStyle
        Public ReadOnly Property MiniToolbar As New MiniToolbar
        Public ReadOnly Property Toolbars As New List(Of UltraToolbar)
        Public ReadOnly Property Tools As New ToolsCollection
        Friend ReadOnly DockAreas As New List(Of UltraToolbarsDockArea)

        Public Sub New(container As System.ComponentModel.IContainer)
            container.Add(Me)
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        ''' <summary>
        ''' This stub builds the toolbars only here, each as one ToolStrip in the top dock area, so
        ''' DockedRow, DockedColumn, Style, DisplayStyle and MiniToolbar change nothing, and
        ''' toolbars or tools added after EndInit never appear; the library lays toolbars out by row
        ''' and column. First throws if no top dock area has registered through its ToolbarsManager
        ''' setter, or if a toolbar tool's key is missing from Tools.
        ''' </summary>
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
            Dim topArea = DockAreas.First(Function(a) a.DockedPosition = DockedPosition.Top)
            For Each toolbar In Toolbars
                Dim strip As New ToolStrip With {.Dock = DockStyle.Fill, .GripStyle = ToolStripGripStyle.Hidden, .Text = toolbar.Text}
                For Each tool In toolbar.NonInheritedTools
                    If tool.InstanceProps.IsFirstInGroup Then strip.Items.Add(New ToolStripSeparator)
                    Dim caption = Tools.First(Function(t) t.Key = tool.Key).SharedPropsInternal.Caption
                    If TypeOf tool Is ButtonTool Then
                        Dim clickedTool = tool
                        strip.Items.Add(caption, Nothing, Sub() RaiseEvent ToolClick(Me, New ToolClickEventArgs(clickedTool)))
                    Else
                        strip.Items.Add(New ToolStripLabel(caption))
                    End If
                Next
                topArea.Controls.Add(strip)
            Next
        End Sub
    End Class

End Namespace

Namespace Infragistics.Win.UltraWinTabbedMdi

    Public Enum ViewStyle
        [Default]
        Standard
    End Enum

    Public Class TabSettings
        Public Property AllowClose As DefaultableBoolean
        Public Property CloseButtonVisibility As UltraWinTabs.TabCloseButtonVisibility
        Public Property DisplayFormIcon As DefaultableBoolean
    End Class

    ''' <summary>
    ''' The job windows stay plain MDI children of MdiParent.
    ''' </summary>
    Public Class UltraTabbedMdiManager
        Inherits System.ComponentModel.Component
        Implements System.ComponentModel.ISupportInitialize

        Public Property MdiParent As Form
        Public Property ViewStyle As ViewStyle
        Public ReadOnly Property TabSettings As New TabSettings

        Public Sub New(container As System.ComponentModel.IContainer)
            container.Add(Me)
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        ''' <summary>
        ''' This stub leaves EndInit empty, so ViewStyle and TabSettings are never applied and no
        ''' tabs are drawn, whereas the library shows the MDI children of MdiParent as tabs.
        ''' </summary>
        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub
    End Class

End Namespace
