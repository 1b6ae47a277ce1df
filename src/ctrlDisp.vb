''' <summary>
''' The box drawn for one display in the panel: its number, highlighted when selected, hatched
''' when detached.
''' </summary>
Public Class ctrlDisp
    Inherits Control

    ''' <summary>
    ''' ScreenNumber is zero-based; the number painted is ScreenNumber + 1.
    ''' </summary>
    Public Sub New(ByVal ScreenNumber As Integer, ByVal Attached As Boolean)
        Me.ScreenNumber = ScreenNumber
        m_Attached = Attached
        ' Repaints the whole control on every resize, so the centred number and the border follow
        ' the new size.
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    Public ReadOnly Property ScreenNumber As Integer

    Private m_Selected As Boolean
    Public Property Selected As Boolean
        Get
            Return m_Selected
        End Get
        Set(value As Boolean)
            ' Invalidates even when the value is unchanged, which queues a repaint each time the
            ' property is set.
            m_Selected = value
            Invalidate()
        End Set
    End Property

    Private m_Attached As Boolean
    Public Property Attached As Boolean
        Get
            Return m_Attached
        End Get
        Set(value As Boolean)
            m_Attached = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim Back As Color = If(m_Selected, SystemColors.Highlight, SystemColors.ControlDark)
        Dim Fore As Color = If(m_Selected, SystemColors.HighlightText, SystemColors.ControlText)
        If m_Attached Then
            Using B As New SolidBrush(Back)
                e.Graphics.FillRectangle(B, ClientRectangle)
            End Using
        Else
            ' A detached display is painted with Back-coloured diagonal lines over the Control
            ' colour.
            Using B As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.BackwardDiagonal, Back, SystemColors.Control)
                e.Graphics.FillRectangle(B, ClientRectangle)
            End Using
        End If
        ' Width - 1 and Height - 1 keep the border inside the client area, since DrawRectangle
        ' covers one extra pixel in each direction.
        e.Graphics.DrawRectangle(SystemPens.ControlText, 0, 0, Width - 1, Height - 1)
        TextRenderer.DrawText(e.Graphics, (ScreenNumber + 1).ToString, Font, ClientRectangle, Fore, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        MyBase.OnPaint(e)
    End Sub
End Class
