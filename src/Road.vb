''' <summary>
''' Stores one road segment as two endpoints in Single coordinates, plus a road type and a
''' one-character code derived from that type. Roads keeps these segments in an ordered list with
''' typed access. StartPoint and EndPoint are Point views over the same four coordinate fields, so
''' setting X1 changes StartPoint and the reverse.
''' </summary>
<Serializable()> Public Class Road

    Private m_code As Char = "u"c
    Private m_x1 As Single
    Private m_y1 As Single
    Private m_x2 As Single
    Private m_y2 As Single
    Private m_RoadType As FlexMapData.RoadType

    Public ReadOnly Property Code() As Char
        Get
            Return m_code
        End Get
    End Property

    Public Property RoadType() As FlexMapData.RoadType
        Get
            Return m_RoadType
        End Get
        Set(ByVal value As FlexMapData.RoadType)
            m_RoadType = value

            ' Code changes only here. Other RoadType values keep the previous code, and before any
            ' assignment Code is "u", the code of the default Unimproved type.
            Select Case m_RoadType
                Case FlexMapData.RoadType.Unimproved
                    m_code = "u"c
                Case FlexMapData.RoadType.ImprovedRoad
                    m_code = "i"c
                Case FlexMapData.RoadType.MajorRoad
                    m_code = "m"c
            End Select
        End Set
    End Property

    Public Property StartPoint() As Point
        Get
            ' The Single fields are narrowed to Integer by Visual Basic's round-half-to-even rule,
            ' so X1 of 2.5 gives 2 and 3.5 gives 4. Reading StartPoint and then writing it back
            ' can therefore change the stored values.
            Dim pt As New Point(X1, Y1)
            Return pt
        End Get
        Set(ByVal Value As Point)
            X1 = value.X
            Y1 = value.Y
        End Set
    End Property

    Public Property EndPoint() As Point
        Get
            Dim pt As New Point(X2, Y2)
            Return pt
        End Get
        Set(ByVal Value As Point)
            X2 = value.X
            Y2 = value.Y
        End Set
    End Property


    Public Property X1() As Single
        Get
            Return m_x1
        End Get
        Set(ByVal Value As Single)
            m_x1 = Value
        End Set
    End Property

    Public Property Y1() As Single
        Get
            Return m_y1
        End Get
        Set(ByVal Value As Single)
            m_y1 = Value
        End Set
    End Property

    Public Property X2() As Single
        Get
            Return m_x2
        End Get
        Set(ByVal Value As Single)
            m_x2 = Value
        End Set
    End Property

    Public Property Y2() As Single
        Get
            Return m_y2
        End Get
        Set(ByVal Value As Single)
            m_y2 = Value
        End Set
    End Property

End Class

Public Class Roads
    Inherits CollectionBase

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' An index outside the list throws from the inner ArrayList.
    ''' </summary>
    Default Public Property Item(ByVal index As Integer) As Road
        Get
            Return CType(InnerList.Item(index), Road)
        End Get
        Set(ByVal Value As Road)
            InnerList.Item(index) = Value
        End Set
    End Property

    Public Sub Add(ByRef item As Road)
        InnerList.Add(item)
    End Sub

    ''' <summary>
    ''' ArrayList.Remove drops only the first entry equal to item, which for Road is the same
    ''' instance, and does nothing if none is found.
    ''' </summary>
    Public Sub Remove(ByRef item As Road)
        InnerList.Remove(item)
    End Sub
End Class
