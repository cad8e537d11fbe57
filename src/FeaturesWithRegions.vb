' Two typed wrappers over CollectionBase: FeaturesWithRegions holds FeatureRegions objects, and
' each FeatureRegions holds System.Drawing.Region objects plus one parent Feature reference. Both
' indexers cast entries out of the untyped inner list on read.
Option Strict On

Public Class FeaturesWithRegions
    Inherits System.Collections.CollectionBase

    Public Sub New()
    End Sub

    Default Public Property Item(ByVal index As Integer) As FeatureRegions
        Get
            Return CType(InnerList.Item(index), FeatureRegions)
        End Get
        Set(ByVal Value As FeatureRegions)
            InnerList.Item(index) = Value
        End Set
    End Property

    ''' <summary>
    ''' The item is not checked for duplicates, so the same FeatureRegions can be added more than
    ''' once.
    ''' </summary>
    Public Sub Add(ByRef item As FeatureRegions)
        InnerList.Add(item)
    End Sub

    ''' <summary>
    ''' InnerList.Remove drops only the first equal entry and does nothing when the item is absent.
    ''' </summary>
    Public Sub remove(ByRef item As FeatureRegions)
        InnerList.Remove(item)
    End Sub
End Class

Public Class FeatureRegions
    Inherits System.Collections.CollectionBase

    ''' <summary>
    ''' Stays Nothing until ParentFeature is assigned; nothing here links it to the regions held.
    ''' </summary>
    Private m_Feature As Feature

    Public Sub New()
    End Sub

    Default Public Property Item(ByVal index As Integer) As System.Drawing.Region
        Get
            Return CType(InnerList.Item(index), System.Drawing.Region)
        End Get
        Set(ByVal Value As System.Drawing.Region)
            InnerList.Item(index) = Value
        End Set
    End Property

    Public Property ParentFeature() As Feature
        Get
            Return m_Feature
        End Get
        Set(ByVal Value As Feature)
            m_Feature = Value
        End Set
    End Property

    Public Sub Add(ByVal item As System.Drawing.Region)
        InnerList.Add(item)
    End Sub

    Public Sub Remove(ByRef item As System.Drawing.Region)
        InnerList.Remove(item)
    End Sub
End Class
