' Stand-in for the Janus Windows Forms controls (a commercial suite that no registry serves), built
' on plain Windows Forms. It holds only the types and members that PridaVia uses. Style settings are
' kept but do not change the look.
Imports System.ComponentModel

Namespace Janus.Windows.Common

    Public Enum VisualStyle
        Office2010
    End Enum

    ''' <summary>
    ''' A list of keyed entries found by key without regard to case, or by position.
    ''' </summary>
    Public Class KeyedList(Of T As {Class, IKeyed})
        Inherits List(Of T)

        Default Public Overloads ReadOnly Property Item(ByVal key As String) As T
            Get
                Return Me.Find(Function(entry) String.Equals(entry.Key, key, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property
    End Class

    Public Interface IKeyed
        ReadOnly Property Key As String
    End Interface

    Public Class JanusColorScheme
        Public Property Name As String
        Public Property ActiveCaptionColor As Color
        Public Property HighlightTextColor As Color
        Public Property OfficeCustomColor As Color
        Public Property VisualStyle As VisualStyle
    End Class

    ''' <summary>
    ''' Holds the colour schemes that the forms hand on to their controls.
    ''' </summary>
    Public Class VisualStyleManager
        Inherits Component

        Public ReadOnly Property ColorSchemes As New List(Of JanusColorScheme)
        Public Property DefaultColorScheme As String

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub
    End Class

End Namespace

Namespace Janus.Windows.UI

    Public Enum BorderStyle
        FixedSingle
    End Enum

End Namespace

Namespace Janus.Windows.UI.StatusBar

    Public Class UIStatusBar
        Inherits StatusStrip
    End Class

End Namespace

Namespace Janus.Windows.EditControls

    ''' <summary>
    ''' A button whose ToolTipText shows as a tool tip.
    ''' </summary>
    Public Class UIButton
        Inherits Button

        Private m_ToolTip As New ToolTip
        Private m_ToolTipText As String = String.Empty

        Public Property ToolTipText As String
            Get
                Return m_ToolTipText
            End Get
            Set(ByVal value As String)
                m_ToolTipText = value
                m_ToolTip.SetToolTip(Me, value)
            End Set
        End Property
    End Class

    Public Class UIProgressBar
        Inherits ProgressBar

        Public Property BorderStyle As Janus.Windows.UI.BorderStyle
        Public Property ShowPercentage As Boolean
    End Class

End Namespace
