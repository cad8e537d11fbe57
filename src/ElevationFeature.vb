' A serializable Feature that adds one integer elevation, kept in a private field and exposed
' read-write.
Option Strict On

<Serializable()> Public Class ElevationFeature
    Inherits Feature

    Private m_Elevation As Integer

    Public Property Elevation() As Integer
        Get
            Return m_Elevation
        End Get
        Set(ByVal Value As Integer)
            m_Elevation = Value
        End Set
    End Property

End Class
