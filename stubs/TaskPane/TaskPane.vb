' Stand-in for the TaskPane sample controls (TaskPane, TaskFrame, BlendFill, BlendStyle) that
' 001's frmPrincipal uses. The original library can't be had here; this holds only the members
' the form calls: a pane that is a plain Panel (the form places its frames), and frames that paint their caption.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Enum BlendStyle
    Normal
End Enum

Public Class BlendFill
    Public ReadOnly Style As BlendStyle
    Public ReadOnly StartColor As Color
    Public ReadOnly FinishColor As Color

    Public Sub New(aStyle As BlendStyle, aStartColor As Color, aFinishColor As Color)
        Style = aStyle
        StartColor = aStartColor
        FinishColor = aFinishColor
    End Sub
End Class

Public Class TaskPane
    Inherits Panel
End Class

Public Class TaskFrame
    Inherits Panel

    Private Const CaptionHeight As Integer = 22

    Public Property CaptionBlend As BlendFill
    Public Property CollapseButtonVisible As Boolean = True

    Public Sub New()
        SetStyle(ControlStyles.ResizeRedraw, True)
        Padding = New Padding(0, CaptionHeight, 0, 0)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        Dim caption As New Rectangle(0, 0, Width, CaptionHeight)
        If CaptionBlend IsNot Nothing AndAlso caption.Width > 0 Then
            Using brush As New LinearGradientBrush(caption, CaptionBlend.StartColor, CaptionBlend.FinishColor, LinearGradientMode.Horizontal)
                e.Graphics.FillRectangle(brush, caption)
            End Using
        End If
        TextRenderer.DrawText(e.Graphics, Text, Font, caption, ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.Left)
    End Sub
End Class
