''' <summary>
''' A serializable typed list of Type2Structure items, each pairing a Type2Structures_t2s kind with
''' Long X and Y locations; Type2FlexMapData holds one such list. Add keeps duplicates, and remove
''' drops only the first equal entry and ignores an absent one.
''' </summary>
<Serializable()> Public Class Type2Structures
    Inherits System.Collections.CollectionBase

    Public Sub New()
    End Sub

    Default Public Property Item(ByVal index As Integer) As Type2Structure
        Get
            Return CType(InnerList.Item(index), Type2Structure)
        End Get
        Set(ByVal Value As Type2Structure)
            InnerList.Item(index) = Value
        End Set
    End Property

    Public Sub Add(ByRef item As Type2Structure)
        InnerList.Add(item)
    End Sub

    Public Sub remove(ByRef item As Type2Structure)
        InnerList.Remove(item)
    End Sub
End Class

<Serializable()> Public Class Type2Structure

    ''' <summary>
    ''' Starts at zero, which matches no named enum member until StructureType is set.
    ''' </summary>
    Private m_structureType As Type2FlexMapData.Type2Structures_t2s
    Private m_xlocation As Long
    Private m_ylocation As Long

    Public Property StructureType() As Type2FlexMapData.Type2Structures_t2s
        Get
            Return m_structureType
        End Get
        Set(ByVal Value As Type2FlexMapData.Type2Structures_t2s)
            m_structureType = Value
        End Set
    End Property

    Public Property XLocation() As Long
        Get
            ' Assigning to the property name sets the Get's return value, the same as Return
            ' m_xlocation.
            XLocation = m_xlocation
        End Get
        Set(ByVal Value As Long)
            m_xlocation = Value
        End Set
    End Property

    Public Property YLocation() As Long
        Get
            YLocation = m_ylocation
        End Get
        Set(ByVal Value As Long)
            m_ylocation = Value
        End Set
    End Property

End Class
