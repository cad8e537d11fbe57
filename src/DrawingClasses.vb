''' <summary>
''' Holds 2D points and draws them with GDI+. PointsClass is a typed list of Point values that also
''' remembers the last point added, and DXFPoints owns one such list and renders it as an open
''' polyline. GraphPath is a serializable point list that can be closed by repeating its first
''' point. Both drawing methods dispose the Graphics they receive, so each call needs a fresh
''' Graphics from the caller.
''' </summary>
Public Class DXFPoints

    Private m_points As New PointsClass
    Private m_p As Drawing2D.PathData

    Public Sub New()

    End Sub

    Public Property points() As PointsClass
        Get
            Return m_points
        End Get
        Set(ByVal value As PointsClass)
            m_points = value
        End Set
    End Property

    Public Sub DrawSegment(ByRef g As Graphics, ByVal pt1 As Point, ByVal pt2 As Point)
        Dim pth As New Drawing2D.GraphicsPath

        pth.AddLine(pt1, pt2)

        Dim p As New Pen(Color.Salmon, 4)

        g.DrawPath(p, pth)
        p.Dispose()
        pth.Dispose()
        g.Dispose()
    End Sub

    Public Sub Draw(ByRef g As Graphics)

        g.Clear(Color.Black)

        Dim ar As Array
        Dim pth As New Drawing2D.GraphicsPath

        ar = m_points.AsArray

        ' Each segment joins a point to the one before it in list order, and the first index only
        ' supplies a start. An empty or single-point list therefore yields an empty path, and only
        ' the black clear is visible.
        For i = 0 To ar.GetUpperBound(0)

            If Not (i < 1) Then
                pth.AddLine(ar(i - 1), ar(i))
            End If

        Next

        Dim p As New Pen(Color.Blue, 1)
        g.DrawPath(p, pth)
        p.Dispose()
        pth.Dispose()

        g.Dispose()
    End Sub

End Class

Public Class PointsClass
    Inherits CollectionBase

    Private m_LastPt As Point

    Public Sub New()
        MyBase.new()
    End Sub

    Public Function AsArray() As Array

        Return Me.InnerList.ToArray

    End Function

    Public Property LastPt() As Point
        Get
            Return m_LastPt
        End Get
        Set(ByVal value As Point)
            m_LastPt = value
        End Set
    End Property

    Default Public Overloads Property Item(ByVal index As Integer) As Point
        Get
            Return CType(InnerList.Item(index), Point)
        End Get
        Set(ByVal Value As Point)
            InnerList.Item(index) = Value
        End Set
    End Property

    Public Sub Add(ByRef p As Point)
        ' LastPt changes only here, so removing or clearing points leaves it at the last added
        ' value.
        LastPt = p

        InnerList.Add(p)
    End Sub

    Public Sub remove(ByVal p As Point)
        InnerList.Remove(p)
    End Sub

    Public Sub clear()
        InnerList.Clear()
    End Sub

    Public Sub RemoveAt(ByVal index As Integer)
        InnerList.RemoveAt(index)
    End Sub

End Class

<Serializable()> _
Public Class GraphPath
    Public Points As ArrayList
    Public pathClosed As Boolean

    Public Sub New()
        pathClosed = False
    End Sub

    Public Sub ClosePath()
        Dim ptt As New Point

        ' Points starts as Nothing and must be assigned first, and an empty list throws here.
        ' pathClosed is left unchanged.
        ptt = CType(Points.Item(0), Point)
        Points.Add(ptt)

    End Sub

End Class
