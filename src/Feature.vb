''' <summary>
''' Describes a kind of map terrain feature, with movement, line-of-sight and defence values, text
''' and a texture, together with its outline shapes as GraphicsPath objects. Because graphPaths is
''' excluded from serialization, the shapes travel as point arrays in specialPaths. fillSpecialPaths
''' copies them out, and fillGraphPaths rebuilds closed paths from them. Clone runs that round trip
''' through binary serialization to make a deep copy, and the subclasses add an elevation rank or
''' preset road text with a solid brown texture.
''' </summary>
<Serializable()> Public Class Feature

    Public featureID As Int16
    Public featureName As String
    Public LOS As Int16
    Public moveValue As Int16
    Public defensive As Int16
    Public description As String
    Public sdescription As String
    Public texture As Bitmap
    Public moveClass As Int16
    <NonSerialized()> Public graphPaths As ArrayList
    ''' <summary>
    ''' Holds PathPoints arrays only while a copy is being made, and is emptied after serializing
    ''' and again after rebuilding.
    ''' </summary>
    Friend specialPaths As ArrayList
    Public isCoveringTerrain As Boolean
    Public currentPathComplete As Boolean
    Private ExtendedProperties As String
    <NonSerialized()> Public ExtendedPropertiesXML As System.Xml.XmlDocument

    Public Sub New()
        featureID = 0
        featureName = "not named"
        LOS = 0
        moveValue = 0
        defensive = 0
        description = "Enter a description."
        sdescription = "Short description"
        moveClass = 0
        graphPaths = New ArrayList(1)
        specialPaths = New ArrayList(25)

        isCoveringTerrain = False
        currentPathComplete = True

        Dim pth As New Drawing2D.GraphicsPath


        ' The parameterless constructor starts with one small closed path near (-400,-400). The
        ' Bitmap constructor adds none, so its graphPaths is empty.
        pth.AddLine(-399, -400, -400, -400)
        pth.AddLine(-400, -400, -399, -399)
        pth.CloseFigure()
        graphPaths.Add(pth)
    End Sub

    Public Sub fillSpecialPaths()
        Try
            For Each pth As Drawing2D.GraphicsPath In graphPaths
                specialPaths.Add(pth.PathPoints)
            Next
        Catch ex As Exception
            fmpUnexpectedExceptionHandler.HandleException("Feature.fillSpecialPaths", ex)
        End Try
    End Sub

    Public Sub fillGraphPaths()
        Try
            ' After deserialization the non-serialized graphPaths is Nothing, so it is created
            ' before paths are appended.
            If graphPaths Is Nothing Then graphPaths = New ArrayList(25)

            Dim p As Drawing2D.GraphicsPath
            Dim arr As Object
            For Each arr In specialPaths
                p = New Drawing2D.GraphicsPath

                ' Only points are restored, and each array becomes a closed figure of straight
                ' lines, so any curve types in the source path are lost.
                p.AddLines(arr)
                p.CloseFigure()
                graphPaths.Add(p)
            Next

            specialPaths.Clear()
        Catch ex As Exception
            ' Errors go to the handler and are not rethrown, so a failure can leave graphPaths
            ' partly filled.
            fmpUnexpectedExceptionHandler.HandleException("Feature.fillGraphPaths", ex)
        End Try
    End Sub

    Public Sub New(ByVal bmp As Bitmap)
        featureID = 0
        featureName = "not named"
        LOS = 0
        moveValue = 0
        defensive = 0
        description = "Enter a description."
        sdescription = "Short description"
        moveClass = 0
        graphPaths = New ArrayList(1)
        specialPaths = New ArrayList(25)

        isCoveringTerrain = False
        currentPathComplete = True

        texture = bmp
    End Sub

    Public Overrides Function ToString() As String
        Return featureName
    End Function


    Public Function Clone() As Feature
        Dim ms As New System.IO.MemoryStream

        Dim bft As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim f As Feature

        ' Clearing first keeps earlier arrays from being duplicated, and clearing after Serialize
        ' leaves this instance as it was. ExtendedPropertiesXML is not serialized, so the clone
        ' has it as Nothing.
        specialPaths.Clear()
        fillSpecialPaths()
        bft.Serialize(ms, Me)
        specialPaths.Clear()
        ms.Position = 0
        f = bft.Deserialize(ms)
        f.fillGraphPaths()
        Return f
    End Function
End Class

<Serializable()> Public Class Elevation
    Inherits Feature

    Private _elevationrank As Integer


    Public Property ElevationRank() As Integer
        Get
            Return _elevationrank
        End Get
        Set(ByVal Value As Integer)
            _elevationrank = Value
        End Set
    End Property

End Class

<Serializable()> Public Class MinorRoadFeature
    Inherits Feature

    ''' <summary>
    ''' The base parameterless constructor runs first, so this feature keeps the default name and
    ''' placeholder path.
    ''' </summary>
    Public Sub New()
        Me.sdescription = "Road"
        Me.description = "Small roadways that typically link larger roadways."
        BuildTexture()
    End Sub

    Private Sub BuildTexture()
        texture = New Bitmap(4, 4)

        Dim g As Graphics = Graphics.FromImage(texture)

        g.FillRectangle(Brushes.Brown, New RectangleF(0, 0, 4, 4))
        g.Dispose()


    End Sub

End Class

<Serializable()> Public Class MajorRoadFeature
    Inherits Feature

    Sub New()
        Me.sdescription = "Major Road"
        Me.description = "Major roadways that allow massive amounts of traffic."
        BuildTexture()
    End Sub

    Private Sub BuildTexture()
        texture = New Bitmap(4, 4)

        Dim g As Graphics = Graphics.FromImage(texture)

        g.FillRectangle(Brushes.Brown, New RectangleF(0, 0, 4, 4))
        g.Dispose()

    End Sub

End Class
