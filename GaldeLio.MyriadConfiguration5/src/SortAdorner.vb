' Draws a small black triangle near the right edge of an adorned element to show sort direction.
' Each shared geometry is a 7 by 4 triangle, pointing up for ascending and down for descending.
' OnRender offsets it 15 units from the right, centres it vertically, and skips drawing for
' elements narrower than 20.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media
Public Class SortAdorner
    Inherits Adorner
    Private m_Direction As System.ComponentModel.ListSortDirection
    Private Shared ReadOnly ascGeometry As Geometry = Geometry.Parse("M 0 4 L 3.5 0 L 7 4 Z")
    Private Shared ReadOnly descGeometry As Geometry = Geometry.Parse("M 0 0 L 3.5 4 L 7 0 Z")
    Public Property Direction() As System.ComponentModel.ListSortDirection
        Get
            Return m_Direction
        End Get
        Private Set(value As System.ComponentModel.ListSortDirection)
            m_Direction = value
        End Set
    End Property
    ''' <summary>
    ''' The direction is fixed here because its setter is private; showing a different direction
    ''' needs a new adorner.
    ''' </summary>
    Public Sub New(ByVal element As UIElement, ByVal dir As ListSortDirection)
        MyBase.New(element)
        Direction = dir
    End Sub
    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)
        If AdornedElement.RenderSize.Width >= 20 Then
            ' For a 100 by 25 element, the triangle is moved to (85, 10).
            Dim transform As New TranslateTransform(AdornedElement.RenderSize.Width - 15, (AdornedElement.RenderSize.Height - 5) / 2)
            drawingContext.PushTransform(transform)
            Dim geometry As Geometry = ascGeometry
            If Direction = ListSortDirection.Descending Then geometry = descGeometry
            drawingContext.DrawGeometry(Brushes.Black, Nothing, geometry)
            drawingContext.Pop()
        End If
    End Sub
End Class
