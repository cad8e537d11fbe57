''' <summary>
''' Two-dimensional vector helper holding a DX, DY pair and an optional start point. Its methods
''' compute a length and a direction angle, and place a point at a given distance along the
''' direction from one point to another. GeneratePtOnVector relies on VectorAngle. The arithmetic
''' methods build new vectors from their arguments without using the instance's own fields.
''' </summary>
Public Class SMVector

    Private m_dx As Single
    Private m_dy As Single
    Private m_StPt As PointF

    Public Property StartPoint() As PointF
        Get
            Return m_StPt
        End Get
        Set(ByVal value As PointF)
            m_StPt = value
        End Set

    End Property

    Public Function Distance(ByVal dx As Double, ByVal dy As Double) As Double

        Dim VectorDistance As Double

        VectorDistance = (dx ^ 2 + dy ^ 2) ^ 0.5

        Return VectorDistance

    End Function

    Public Function VectorAngle(ByVal dx As Double, ByVal dy As Double) As Double

        ' Off-axis directions return Atan2, in the range -π to π, while the axis cases return 0,
        ' π/2, π or 1.5π, so straight down is 1.5π rather than -π/2. A zero vector matches no
        ' branch and returns 0.
        If dx > 0 And dy > 0 Then       'First Quadrant
            Return Math.Atan2(dy, dx)
        ElseIf dx < 0 And dy > 0 Then   'Second Quadrant
            Return Math.Atan2(dy, dx)
        ElseIf dx < 0 And dy < 0 Then   'Third Quadrant
            Return Math.Atan2(dy, dx)
        ElseIf dx > 0 And dy < 0 Then   'Fourth Quadrant
            Return Math.Atan2(dy, dx)
        ElseIf dx = 0 And dy < 0 Then
            Return 1.5 * Math.PI
        ElseIf dx = 0 And dy > 0 Then
            Return 0.5 * Math.PI
        ElseIf dy = 0 And dx > 0 Then
            Return 0.0 * Math.PI
        ElseIf dy = 0 And dx < 0 Then
            Return 1.0 * Math.PI
        End If

    End Function

    Public Function GeneratePtOnVector(ByVal StPt As PointF, ByVal EndPt As PointF, ByVal distFromStPt As Single) As PointF

        Dim deltaX, deltaY, Alpha As Double
        Dim OffSet_x, OffSet_y As Double
        Dim NewPoint As PointF

        '   Generate new point on polyline

        deltaX = EndPt.X - StPt.X
        deltaY = EndPt.Y - StPt.Y

        Alpha = VectorAngle(deltaX, deltaY)

        ' Example: StPt (0,0), EndPt (3,4) and distance 10 give angle atan2(4,3), offsets 6 and 8,
        ' and the point (6,8). Coinciding points give angle 0, so the point moves along +X.
        OffSet_x = distFromStPt * Math.Cos(Alpha)
        OffSet_y = distFromStPt * Math.Sin(Alpha)

        NewPoint = New PointF(CSng(StPt.X + OffSet_x), CSng(StPt.Y + OffSet_y))

        Return NewPoint


    End Function



    Public Property DX() As Single
        Get
            Return m_dx
        End Get
        Set(ByVal Value As Single)
            m_dx = Value
        End Set
    End Property

    Public Property DY() As Single
        Get
            Return m_dy
        End Get
        Set(ByVal Value As Single)
            m_dy = Value
        End Set
    End Property

    Public Sub New(ByVal dx As Single, ByVal dy As Single)
        m_dx = dx
        m_dy = dy
    End Sub

    Public Sub New(ByVal dx As Single, ByVal dy As Single, ByVal stPt As PointF)
        m_dx = dx
        m_dy = dy
        Me.StartPoint = stPt
    End Sub

    Public Sub New()

    End Sub

    Public Function Subtract(ByVal vec1 As SMVector, ByVal vec2 As SMVector) As SMVector
        Dim vec As New SMVector
        ' The result is vec2 minus vec1 and keeps a default StartPoint.
        vec.DX = vec2.DX - vec1.DX
        vec.DY = vec2.DY - vec1.DY

        Return vec

    End Function

    Public Function Add(ByVal vec1 As SMVector, ByVal vec2 As SMVector) As SMVector
        Dim vec As New SMVector
        vec.DX = vec1.DX + vec2.DX
        vec.DY = vec1.DY + vec2.DY

        Return vec
    End Function

End Class
