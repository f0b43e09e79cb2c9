Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.ComponentModel

''' <summary>
''' Draws a small black sort arrow near the right edge of the adorned element, pointing up for
''' Ascending and down for Descending.
''' </summary>
Public Class SortAdorner
    Inherits Adorner
    Public Sub New(ByVal element As UIElement, ByVal dir As ListSortDirection)
        MyBase.New(element)
        Me.Direction = dir
    End Sub

    Private m_Direction As ListSortDirection
    Public Property Direction() As ListSortDirection
        Get
            Return m_Direction
        End Get
        Private Set(value As ListSortDirection)
            m_Direction = value
        End Set
    End Property

    ''' <summary>
    ''' Both shapes are 7 wide and 4 high, built once and shared by every adorner.
    ''' </summary>
    Private Shared ReadOnly ascGeometry As Geometry _
     = Geometry.Parse("M 0 4 L 3.5 0 L 7 4 Z")

    Private Shared ReadOnly descGeometry As Geometry _
     = Geometry.Parse("M 0 0 L 3.5 4 L 7 0 Z")

    Protected Overrides Sub OnRender(ByVal drawingContext As _
     DrawingContext)
        MyBase.OnRender(drawingContext)

        ' Elements under 20 units wide get no arrow; for a 100 by 25 element the arrow starts at x
        ' 85, y 10, ending 8 units from the right edge.
        If AdornedElement.RenderSize.Width < 20 Then Return
        Dim transform As New TranslateTransform _
        (AdornedElement.RenderSize.Width - 15, _
         (AdornedElement.RenderSize.Height - 5) / 2)
        drawingContext.PushTransform(transform)

        Dim geom As Geometry = ascGeometry
        If Me.Direction = ListSortDirection.Descending Then _
         geom = descGeometry
        drawingContext.DrawGeometry(Brushes.Black, Nothing, geom)

        drawingContext.Pop()
    End Sub
End Class
