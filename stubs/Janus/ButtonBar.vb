' Stand-in for the Janus ButtonBar (see Common.vb): each group's items are shown as buttons in a row.
Imports System.ComponentModel
Imports Janus.Windows.Common

Namespace Janus.Windows.ButtonBar

    Public Enum Alignment
        Near
        Center
    End Enum

    Public Enum ImageDrawMode
        StretchHorizontal
    End Enum

    Public Enum GroupAppearance
        Flat
    End Enum

    Public Enum ItemAppearance
        Flat
    End Enum

    Public Enum ButtonBarOrientation
        Horizontal
    End Enum

    Public Enum SelectionArea
        FullItem
    End Enum

    Public Enum UnfoldEffect
        None
    End Enum

    Public Enum VisualStyle
        Office2003
        Office2010
        VS2010
    End Enum

    Public Enum BorderStyle
        Sunken
    End Enum

    Public Class VisualStyleAreas
        Public Property ControlBorderStyle As VisualStyle
        Public Property GroupsStyle As VisualStyle
        Public Property ItemsStyle As VisualStyle
    End Class

    Public Class ButtonBarItem
        Implements IKeyed

        Friend ReadOnly Button As New Button With {.Size = New Size(66, 80), .Margin = New Padding(2), .TextImageRelation = TextImageRelation.ImageAboveText, .FlatStyle = FlatStyle.Flat}
        Private m_Key As String = String.Empty
        Private m_Visible As Boolean = True

        Public Property Key As String Implements IKeyed.Key
            Get
                Return m_Key
            End Get
            Set(ByVal value As String)
                m_Key = value
                Button.Name = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return Button.Text
            End Get
            Set(ByVal value As String)
                Button.Text = value
            End Set
        End Property

        Public Property Image As Image
            Get
                Return Button.Image
            End Get
            Set(ByVal value As Image)
                Button.Image = value
            End Set
        End Property

        Public Property Enabled As Boolean
            Get
                Return Button.Enabled
            End Get
            Set(ByVal value As Boolean)
                Button.Enabled = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return m_Visible
            End Get
            Set(ByVal value As Boolean)
                m_Visible = value
                Button.Visible = value
            End Set
        End Property

        Public Property ImageAlignment As Alignment
    End Class

    Public Class ButtonBarGroup
        Implements IKeyed

        Public Property Key As String Implements IKeyed.Key
        ''' <summary>
        ''' A group's Text is drawn nowhere in this stub, so all groups run together in one row of
        ''' buttons; Janus draws each group under its own header.
        ''' </summary>
        Public Property Text As String
        Public Property TextAlignment As Alignment
        Public Property BackGroundImageDrawMode As ImageDrawMode
        Public ReadOnly Property Items As New KeyedList(Of ButtonBarItem)
    End Class

    Public Class ItemEventArgs
        Inherits EventArgs

        Public ReadOnly Property Item As ButtonBarItem

        Public Sub New(ByVal item As ButtonBarItem)
            Me.Item = item
        End Sub
    End Class

    ''' <summary>
    ''' Shows every item of every group as a button, and raises ItemClick with the clicked item.
    ''' </summary>
    Public Class ButtonBar
        Inherits Control
        Implements ISupportInitialize

        Private ReadOnly m_Panel As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .WrapContents = False}

        Public Event ItemClick(ByVal sender As Object, ByVal e As ItemEventArgs)

        Public ReadOnly Property Groups As New KeyedList(Of ButtonBarGroup)
        Public ReadOnly Property VisualStyleAreas As New VisualStyleAreas
        Public Property VisualStyleManager As Janus.Windows.Common.VisualStyleManager
        Public Property AllowDragGroups As Boolean
        Public Property GroupAppearance As GroupAppearance
        Public Property ItemAppearance As ItemAppearance
        Public Property HeaderGroupVisible As Boolean
        Public Property KeepSelection As Boolean
        Public Property LargeImageSize As Size
        Public Property Orientation As ButtonBarOrientation
        Public Property SelectionArea As SelectionArea
        Public Property UnfoldEffect As UnfoldEffect
        Public Property VisualStyle As VisualStyle
        Public Property BorderStyle As BorderStyle

        Public Sub New()
            Controls.Add(m_Panel)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        ''' <summary>
        ''' Lays out the buttons of the groups the designer added.
        ''' </summary>
        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ' Only groups and items present when EndInit runs get buttons, and an item added later
            ' shows nothing until EndInit runs again; Janus shows groups and items added in code
            ' at run time.
            m_Panel.Controls.Clear()
            For Each Group As ButtonBarGroup In Groups
                For Each Entry As ButtonBarItem In Group.Items
                    RemoveHandler Entry.Button.Click, AddressOf OnButtonClick
                    AddHandler Entry.Button.Click, AddressOf OnButtonClick
                    m_Panel.Controls.Add(Entry.Button)
                Next
            Next
        End Sub

        Private Sub OnButtonClick(ByVal sender As Object, ByVal e As EventArgs)
            For Each Group As ButtonBarGroup In Groups
                For Each Entry As ButtonBarItem In Group.Items
                    If Entry.Button Is sender Then
                        RaiseEvent ItemClick(Me, New ItemEventArgs(Entry))
                        Exit Sub
                    End If
                Next
            Next
        End Sub
    End Class

End Namespace
