Imports System.IO

' J1 new map, J2 save and open, J3 render, J8 scale, J14 error report.
Public Class MapTests

    ''' <summary>
    ''' Every save and open in this class shares one temp file. The assembly attribute in TestMaps
    ''' turns off parallel test runs, so no other test writes this file while one reads it.
    ''' </summary>
    Private ReadOnly path As String = IO.Path.Combine(IO.Path.GetTempPath(), "fmplib01-test.fmp")

    Private Shared Function Bounds(f As Object) As RectangleF
        ' Reads the bounds of a feature's first outline path. Passing anything but a Feature makes
        ' the cast throw.
        Return CType(CType(f, Feature).graphPaths(0), Drawing2D.GraphicsPath).GetBounds()
    End Function

    <Fact>
    Sub NewMapGetsBaseTerrainAndDefaults()
        Dim map As New FlexMapData
        ' One value is changed first, so the next assert shows that ResetDefaults overwrites the
        ' movement table rather than only filling a new one.
        map.MovementValues(0, 0) = 99
        map.ResetDefaults()
        Assert.Equal(0S, map.MovementValues(0, 0))
        Assert.Equal("Infantry", map.MoveTypeLookup(0))
        Assert.Equal("Deep Water", map.MoveClassLookup(9))
        Assert.Equal(1S, map.BridgeMoveAllowances(3, 10))

        map.BuildBaseTerrain()
        Assert.Equal(1, map.Features.Count)
        Assert.Equal(New RectangleF(0, 0, 600, 600), Bounds(map.Features(0)))
        map.Width = 800
        map.Height = 700
        ' Width and Height are both set before ResizeBaseFeature, which rebuilds the base outline
        ' to 800x700.
        map.ResizeBaseFeature()
        Assert.Equal(New RectangleF(0, 0, 800, 700), Bounds(map.Features(0)))
        ' The dimension limits are still 1600 and 100 after the map is resized to 800x700.
        Assert.Equal(1600S, map.MaxMapDimensions)
        Assert.Equal(100S, map.MinMapDimension)
    End Sub

    <Fact>
    Sub SavedMapOpensWithFeaturesLabelsBridgesRoadsAndScale()
        Dim map As FlexMapData = SampleMap()
        Dim label As New FlexMapData.MapLabel With {.text = "Blue Lake", .x = 110, .y = 210, .boundingBox = True}
        map.Labels.Add(label)
        map.Bridges.Add(New FlexMapData.Bridge With {.name = "Ford", .type = FlexMapData.BridgeType.heavyBridge, .x = 150, .y = 150})
        Dim road As New Road With {.RoadType = FlexMapData.RoadType.MajorRoad, .X1 = 0, .Y1 = 250, .X2 = 600, .Y2 = 260}
        map.Roads.Add(road)
        ' 100 pixels per 4 miles gives 100 / 4 = 25 pixels per mile, which is checked after the
        ' map is reopened.
        map.MapScale = New FMPScale With {.PixelCount = 100, .MilesPerPixelCount = 4}
        map.unitName = "Km"
        ' An editor listening for renders can still save.
        Dim rendered As New List(Of String)
        ' With this lambda attached to RenderComplete, SaveMap must still complete without
        ' throwing.
        AddHandler map.RenderComplete, Sub() rendered.Add(path)
        map.SaveMap(path)

        Dim opened As FlexMapData = map.OpenMap(path, False)
        Assert.Equal({"Open", "Lake", "Forest"}, opened.Features.Cast(Of Feature).Select(Function(f) f.featureName))
        Assert.Equal(New RectangleF(100, 100, 100, 100), Bounds(opened.Features(1)))
        ' Pixel (1,1) lies inside the 4x4 texture that SampleMap painted blue, so the texture
        ' survives the round trip.
        Assert.Equal(Color.Blue.ToArgb(), CType(opened.Features(1), Feature).texture.GetPixel(1, 1).ToArgb())
        Assert.True(CType(opened.Features(2), Feature).isCoveringTerrain)
        Assert.Equal("Blue Lake", CType(opened.Labels(0), FlexMapData.MapLabel).text)
        ' The bridge was stored at (150,150). A query at (152,150), two pixels away, is still
        ' expected to find its type.
        Assert.Equal(FlexMapData.BridgeType.heavyBridge, opened.LocationBridged(New Point(152, 150)))
        Assert.Equal(1, opened.Roads.Count)
        Assert.Equal(FlexMapData.RoadType.MajorRoad, opened.Roads(0).RoadType)
        ' The road was built from X2=600 and Y2=260. EndPoint reads them back as a Point.
        Assert.Equal(New Point(600, 260), opened.Roads(0).EndPoint)
        Assert.Equal(25, opened.PixelsPerOneMile())
        Assert.Equal("Km", opened.unitName)
        ' Opened with Editable False, so the base feature keeps its size.
        opened.Width = 800
        opened.ResizeBaseFeature()
        Assert.Equal(New RectangleF(0, 0, 600, 600), Bounds(opened.Features(0)))

        ' A file holding a type that no map holds is refused before that type is built.
        map.Labels.Add(New NotAMapPart)
        ' SaveMap writes the foreign object without complaint, because MapFileBinder guards only
        ' reading.
        map.SaveMap(path)
        ' Built is Shared, so an earlier read in the same run could have left it True. It is reset
        ' before this read.
        NotAMapPart.Built = False
        ' NotAMapPart is neither a type of the assembly holding MapFileBinder nor one of that
        ' binder's four framework types. BindToType therefore throws SerializationException.
        Assert.Throws(Of Runtime.Serialization.SerializationException)(Function() map.OpenMap(path))
        ' Built stays False because binding fails before any instance exists, so the
        ' OnDeserialized callback never runs.
        Assert.False(NotAMapPart.Built)
    End Sub

    <Fact>
    Sub RoadLeftAtItsDefaultTypeReopens()
        Dim map As FlexMapData = SampleMap()
        ' RoadType is never set, so after reopening the road is expected to keep Unimproved and
        ' the code "u".
        map.Roads.Add(New Road With {.X1 = 10, .Y1 = 20, .X2 = 30, .Y2 = 40})
        map.SaveMap(path)

        Dim road As Road = map.OpenMap(path).Roads(0)
        Assert.Equal(FlexMapData.RoadType.Unimproved, road.RoadType)
        Assert.Equal("u"c, road.Code)
        Assert.Equal(New Point(10, 20), road.StartPoint)
        Assert.Equal(New Point(30, 40), road.EndPoint)
    End Sub

    <Fact>
    Sub Type2MapKeepsItsStructuresWhenSavedOrCloned()
        Dim map As New Type2FlexMapData
        ' SampleMap takes an existing map, so the subclass gets the same base, lake and forest
        ' features.
        SampleMap(map)
        map.Structures.Add(New Type2Structure With {.StructureType = Type2FlexMapData.Type2Structures_t2s.Ruin, .XLocation = 40, .YLocation = 60})
        map.SaveMap(path)

        ' OpenMap must hand back the saved subclass with its Structures, not a plain FlexMapData.
        Dim opened As Type2FlexMapData = Assert.IsType(Of Type2FlexMapData)(map.OpenMap(path))
        Assert.Equal(Type2FlexMapData.Type2Structures_t2s.Ruin, opened.Structures(0).StructureType)
        Assert.Equal(60L, opened.Structures(0).YLocation)
        ' clone is held to the same rule: it keeps the subclass and copies both Structures and the
        ' three features.
        Dim copy As Type2FlexMapData = Assert.IsType(Of Type2FlexMapData)(map.clone())
        Assert.Equal(40L, copy.Structures(0).XLocation)
        Assert.Equal(3, copy.Features.Count)
    End Sub

    <Fact>
    Sub RenderFillsFeaturesAndBorderAndReusesTheCachedImage()
        Dim map As FlexMapData = SampleMap()
        Dim events As New List(Of String)
        AddHandler map.RenderRequest, Sub() events.Add("request")
        AddHandler map.RenderComplete, Sub() events.Add("complete")
        Dim hard As New Bitmap(600, 600), soft As New Bitmap(600, 600), half As New Bitmap(600, 600)
        map.Render(Graphics.FromImage(hard), New RectangleF(0, 0, 600, 600))
        ' A soft render straight after the hard one must give the same pixels. Compare
        ' SoftRenderBeforeAnyHardOneIsLoggedAndShown, where the same call with no earlier hard
        ' render shows an error box instead.
        map.Render(Graphics.FromImage(soft), New RectangleF(0, 0, 600, 600), HardRender:=False)
        ' At half scale the lake square (100..200) lands on 50..100, so (75,75) is lake. With the
        ' border off, (0,150) shows ground. Point (400,400), beyond the 300-pixel drawing, is
        ' expected to be opaque black.
        map.Render(Graphics.FromImage(half), New RectangleF(0, 0, 600, 600), scaleFactorX:=0.5, scaleFactorY:=0.5, BaseFeatureBorder:=False)

        For Each bmp As Bitmap In {hard, soft}
            Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(150, 150).ToArgb())
            Assert.Equal(Color.DarkGreen.ToArgb(), bmp.GetPixel(350, 350).ToArgb())
            Assert.Equal(Color.OliveDrab.ToArgb(), bmp.GetPixel(50, 50).ToArgb())
            ' Column x=0 is expected red on both full renders, where BaseFeatureBorder keeps its
            ' default.
            Assert.Equal(Color.Red.ToArgb(), bmp.GetPixel(0, 300).ToArgb())
        Next
        Assert.Equal(Color.Blue.ToArgb(), half.GetPixel(75, 75).ToArgb())
        Assert.Equal(Color.OliveDrab.ToArgb(), half.GetPixel(0, 150).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), half.GetPixel(400, 400).ToArgb())
        ' Each render, hard or soft, raises RenderRequest and then RenderComplete once.
        Assert.Equal({"request", "complete", "request", "complete", "request", "complete"}, events)
    End Sub

    <Fact>
    Sub TopographicRenderShadesElevationAndOutlinesIt()
        Dim map As FlexMapData = SampleMap()
        Dim hill As New Elevation With {.ElevationRank = 5}
        ' Cleared so that the hill's only outline is the square added next.
        hill.graphPaths.Clear()
        ' Area is used here only to build a square path over 450..550. Its name, colour and
        ' classes are discarded.
        hill.graphPaths.Add(Area("", 0, 0, False, Color.Empty, New Rectangle(450, 450, 100, 100)).graphPaths(0))
        map.Features.Add(hill)
        Dim plain As New Bitmap(600, 600), topo As New Bitmap(600, 600)
        map.Render(Graphics.FromImage(plain), New RectangleF(0, 0, 600, 600))
        map.Render(Graphics.FromImage(topo), New RectangleF(0, 0, 600, 600), Topographic:=True)

        Assert.Equal(Color.OliveDrab.ToArgb(), plain.GetPixel(500, 500).ToArgb())
        ' The plain render is expected to keep ground colour inside the hill but show blue at
        ' x=450, on its left edge.
        Assert.Equal(Color.Blue.ToArgb(), plain.GetPixel(450, 500).ToArgb())
        Dim shaded As Color = topo.GetPixel(500, 500)
        Assert.NotEqual(Color.OliveDrab.ToArgb(), shaded.ToArgb())
        ' Topographic shading must raise the blue channel above the ground colour at the hill's
        ' centre.
        Assert.True(shaded.B > Color.OliveDrab.B)
    End Sub

    <Fact>
    Sub ScaleGivesPixelsPerMileAndDistances()
        Dim map As New FlexMapData
        Assert.Equal(50, map.PixelsPerOneMile())
        Assert.Equal("Mi.", map.unitName)
        map.MapScale = New FMPScale With {.PixelCount = 90, .MilesPerPixelCount = 3}
        Assert.Equal(3, map.MapScale.MilesPerPixelCount)
        ' 90 pixels per 3 miles gives 90 / 3 = 30.
        Assert.Equal(30, map.PixelsPerOneMile())
        ' The expected 5 needs the arguments paired as x 1 to 4 and y 2 to 6. That gives sides of
        ' 3 and 4 in a 3-4-5 triangle. Read as (1,4) to (2,6), the distance would be about 2.24.
        Assert.Equal(5, map.XYDistance(1, 4, 2, 6))
    End Sub

    <Fact>
    Sub SoftRenderBeforeAnyHardOneIsLoggedAndShown()
        Dim log As String = AppDomain.CurrentDomain.BaseDirectory & "FMPLibA.log"
        ' The log beside the test binaries is deleted first, so the text read below comes only
        ' from this run.
        If File.Exists(log) Then File.Delete(log)
        Dim map As FlexMapData = SampleMap()
        ' This fresh map has never had a hard render. The soft render is expected to report that
        ' through a message box rather than throw.
        Dim softRender As Action = Sub() map.Render(Graphics.FromImage(New Bitmap(600, 600)), New RectangleF(0, 0, 600, 600), HardRender:=False)
        ' PressButton dismisses the box so that Render can return.
        Dim titles As List(Of String) = WithDialogs(softRender, AddressOf PressButton)

        Assert.StartsWith("Unexpected Exception.", Assert.Single(titles))
        Dim text As String = File.ReadAllText(log)
        Assert.Contains("Module: FlexMapData.Render", text)
        Assert.Contains("Stack: ", text)

        ' A log that can't be written still leaves the box to show the error, and nothing is thrown.
        File.Delete(log)
        ' A directory with the log's name makes that file impossible to write.
        Directory.CreateDirectory(log)
        Try
            titles = WithDialogs(softRender, AddressOf PressButton)
        Finally
            ' Removed in Finally so that later runs can write the log even if an assert fails.
            Directory.Delete(log)
        End Try
        Assert.StartsWith("Unexpected Exception.", Assert.Single(titles))
    End Sub

End Class

' A serializable type of no map's, which tells when a reader has built it.
<Serializable()> Public Class NotAMapPart
    Public Shared Built As Boolean

    ''' <summary>
    ''' OnDeserialized runs only once an instance has been read, so Built shows that the type got
    ''' past binding.
    ''' </summary>
    <Runtime.Serialization.OnDeserialized()> Private Sub Deserialized(context As Runtime.Serialization.StreamingContext)
        Built = True
    End Sub
End Class
