''' <summary>
''' A collection whose Add and Remove take only FlexMapData.MapLabel, while its indexer reads and
''' writes plain Object, so callers must cast items they read back.
''' </summary>
Public Class MapLabels_fmp
    Inherits System.Collections.CollectionBase

    Public Sub New()
    End Sub

    Default Public Property Item(ByVal index As Integer) As Object
        Get
            Return InnerList.Item(index)
        End Get
        Set(ByVal Value As Object)
            InnerList.Item(index) = Value
        End Set
    End Property

    Public Sub Remove(ByVal ml As FlexMapData.MapLabel)
        InnerList.Remove(ml)
    End Sub

    Public Sub Add(ByVal ml As FlexMapData.MapLabel)
        InnerList.Add(ml)
    End Sub

End Class
