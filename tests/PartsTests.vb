' J10 labels as text, J11 features and roads, J12 polylines, J13 geometry and words.
Public Class PartsTests

    <Fact>
    Sub LabelRoundTripsThroughItsText()
        Dim label As New FlexMapData.MapLabel With {.text = "Blue Lake", .x = 110, .y = 210, .boundingBox = True,
            .foreColor = Color.FromArgb(1, 2, 3), .backgroundColor = Color.FromArgb(200, 100, 50)}
        Dim text As String = label.AsString()
        ' The text form writes the name with spaces as underscores, then x, y, the three
        ' foreground components and a lowercase flag, before the rest.
        Assert.StartsWith("LabelType1 Blue_Lake 110 210 1 2 3 true ", text)

        Dim back As New FlexMapData.MapLabel
        back.FromString(text)
        ' Underscores turn back into spaces when the label is read.
        Assert.Equal("Blue Lake", back.text)
        Assert.Equal({110, 210}, {back.x, back.y})
        Assert.Equal(label.foreColor.ToArgb(), back.foreColor.ToArgb())
        Assert.True(back.boundingBox)
        Assert.Equal(label.backgroundColor.ToArgb(), back.backgroundColor.ToArgb())
        label.boundingBox = False
        ' back is reused here, which checks that FromString also clears a flag it set earlier.
        back.FromString(label.AsString())
        Assert.False(back.boundingBox)

        Dim labels As New MapLabels_fmp
        labels.Add(label)
        labels.Add(back)
        labels.Remove(label)
        ' label and back now hold the same values, yet only the one passed to Remove is expected
        ' to go.
        Assert.Same(back, Assert.Single(labels))
    End Sub

    <Fact>
    Sub RoadsTakeTheirCodeFromTheirType()
        ' StartPoint is expected as (2,4): the halves round to the even integer, 2.5 to 2 and 3.5
        ' to 4.
        Dim road As New Road With {.X1 = 2.5F, .Y1 = 3.5F}
        Assert.Equal("u"c, road.Code)
        ' Code follows RoadType each time it is set: u, then i, then m.
        road.RoadType = FlexMapData.RoadType.ImprovedRoad
        Assert.Equal("i"c, road.Code)
        road.RoadType = FlexMapData.RoadType.MajorRoad
        Assert.Equal("m"c, road.Code)
        Assert.Equal(New Point(2, 4), road.StartPoint)
        road.EndPoint = New Point(7, 9)
        ' Setting EndPoint writes X2 and Y2 as Singles.
        Assert.Equal({7.0F, 9.0F}, {road.X2, road.Y2})

        Dim roads As New Roads
        roads.Add(road)
        roads.Add(New Road)
        roads.Remove(road)
        ' The road left in the list is the default one, so its code is "u".
        Assert.Equal("u"c, roads(0).Code)
    End Sub

    <Fact>
    Sub RoadFeaturesCarryABrownTexture()
        For Each f As Feature In New Feature() {New MinorRoadFeature, New MajorRoadFeature}
            Assert.Equal(Color.Brown.ToArgb(), f.texture.GetPixel(3, 3).ToArgb())
        Next
        Assert.Equal("Major Road", New MajorRoadFeature().sdescription)
    End Sub

    <Fact>
    Sub CloneCopiesTheFeatureWithItsOutline()
        Dim forest As Feature = Area("Forest", 4, 20, True, Color.DarkGreen, New Rectangle(300, 300, 100, 100))
        ' Clone is expected to give a new Feature with its own single outline. Cloning twice still
        ' leaves the source and each copy with exactly one path.
        Dim copy As Feature = forest.Clone()
        Assert.IsType(Of Feature)(copy)
        Assert.Equal("Forest", copy.featureName)
        Assert.Equal({4S, 20S}, {copy.moveClass, copy.LOS})
        Assert.True(copy.isCoveringTerrain)
        Assert.Equal(Color.DarkGreen.ToArgb(), copy.texture.GetPixel(0, 0).ToArgb())
        Dim outline As Drawing2D.GraphicsPath = Assert.IsType(Of Drawing2D.GraphicsPath)(Assert.Single(copy.graphPaths))
        Assert.Equal(New RectangleF(300, 300, 100, 100), outline.GetBounds())
        Assert.Single(forest.Clone().graphPaths)
        Assert.Single(forest.graphPaths)

        ' A new ElevationFeature has exactly one outline path. The copy must keep the negative
        ' height and the same path points.
        Dim hill As New ElevationFeature With {.Elevation = -3, .featureName = "Hill"}
        Dim hillCopy As ElevationFeature = Assert.IsType(Of ElevationFeature)(hill.Clone())
        Assert.Equal(-3, hillCopy.Elevation)
        Assert.Equal(Assert.Single(hill.graphPaths).PathPoints, Assert.Single(hillCopy.graphPaths).PathPoints)
    End Sub

    <Fact>
    Sub PolylinesDrawThroughTheirPoints()
        Dim dxf As New DXFPoints
        dxf.points.Add(New Point(10, 10))
        dxf.points.Add(New Point(50, 10))
        dxf.points.Add(New Point(50, 50))
        Assert.Equal(New Point(50, 50), dxf.points.LastPt)
        Dim bmp As New Bitmap(60, 60)
        dxf.Draw(Graphics.FromImage(bmp))
        ' The polyline is drawn blue. (30,10) lies on its first segment and (50,30) on its second,
        ' while (30,30), off both, is expected to be opaque black.
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(30, 10).ToArgb())
        Assert.Equal(Color.Blue.ToArgb(), bmp.GetPixel(50, 30).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), bmp.GetPixel(30, 30).ToArgb())
        ' DrawSegment draws in salmon, unlike Draw's blue.
        dxf.DrawSegment(Graphics.FromImage(bmp), New Point(0, 40), New Point(40, 40))
        Assert.Equal(Color.Salmon.ToArgb(), bmp.GetPixel(20, 40).ToArgb())

        Dim gp As New GraphPath With {.Points = New ArrayList From {New Point(1, 2), New Point(5, 6)}}
        ' ClosePath appends a copy of the first point, so the list ends where it began.
        gp.ClosePath()
        Assert.Equal(New Object() {New Point(1, 2), New Point(5, 6), New Point(1, 2)}, gp.Points.ToArray())
    End Sub

    <Fact>
    Sub GeometryHelpersMeasureAndStep()
        Dim outOfRange As Boolean = True
        ' The expected 4 fits the point (3,4,0) and the line from (0,0,0) to (10,0,0). outOfRange
        ' tells whether the foot of the perpendicular leaves the segment: x=3 stays on it, x=12
        ' falls past its end, and x=5 against (10,10,0) stays on it.
        Assert.Equal(4.0F, DistPointToLine(3, 4, 0, 0, 0, 0, 10, 0, 0, outOfRange), 3)
        Assert.False(outOfRange)
        DistPointToLine(12, 4, 0, 0, 0, 0, 10, 0, 0, outOfRange)
        Assert.True(outOfRange)
        DistPointToLine(5, 4, 0, 0, 0, 0, 10, 10, 0, outOfRange)
        Assert.False(outOfRange)

        Dim v As New SMVector
        Assert.Equal(5.0, v.Distance(3, 4))
        ' Straight down, (0,-1), is expected as 1.5π. (-1,-1) is expected as Math.Atan2's own
        ' value, -3π/4.
        Assert.Equal(1.5 * Math.PI, v.VectorAngle(0, -1))
        Assert.Equal(Math.Atan2(-1, -1), v.VectorAngle(-1, -1))
        ' Ten units along the 3-4-5 direction (3,4) from the origin is (6,8).
        Dim p As PointF = v.GeneratePtOnVector(New PointF(0, 0), New PointF(3, 4), 10)
        Assert.Equal(6.0F, p.X, 4)
        Assert.Equal(8.0F, p.Y, 4)
        ' Add gives (1,2)+(4,6) = (5,8). Subtract takes the first argument from the second:
        ' (4,6)-(1,2) = (3,4).
        Dim sum As SMVector = v.Add(New SMVector(1, 2), New SMVector(4, 6))
        Dim diff As SMVector = v.Subtract(New SMVector(1, 2), New SMVector(4, 6))
        Assert.Equal({5.0F, 8.0F, 3.0F, 4.0F}, {sum.DX, sum.DY, diff.DX, diff.DY})
    End Sub

    <Fact>
    Sub WordParserSplitsOnNonWordCharacters()
        Dim words As New List(Of String)
        ' Spaces, commas and parentheses split words. Underscores and digits stay inside a word,
        ' and a run of separators yields no empty word.
        For Each w As String In New WordParser("ab cd,ef_1  (x)")
            words.Add(w)
        Next
        Assert.Equal({"ab", "cd", "ef_1", "x"}, words)
    End Sub

End Class
