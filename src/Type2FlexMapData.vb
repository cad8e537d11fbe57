''' <summary>
''' A serializable FlexMapData that carries its own Type2Structures list, created empty with each
''' instance and replaceable through Structures, plus an enum whose members evaluate to 1, 2, 24 and
''' 48.
''' </summary>
<Serializable()> Public Class Type2FlexMapData
    Inherits FlexMapData

    Dim m_Structures As Type2Structures = New Type2Structures

    Public Enum Type2Structures_t2s
        ImperialBlockHouse = 1
        ImperialAdministorum = 2
        OrkFlatHouse = 2 * 2 * 2 * 3
        Ruin = OrkFlatHouse * 2
    End Enum

    Public Property Structures() As Type2Structures
        Get
            Return m_Structures
        End Get
        Set(ByVal Value As Type2Structures)
            m_Structures = Value
        End Set
    End Property

End Class
