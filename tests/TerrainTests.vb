' J4 terrain, J5 movement, J6 movement matrix, J7 line of sight, on the map of TestMaps.SampleMap.
Public Class TerrainTests

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a fresh SampleMap. Changes such
    ''' as an added bridge or a new moveValue do not carry over.
    ''' </summary>
    ReadOnly map As FlexMapData = SampleMap()
    ReadOnly lake As New Point(150, 150), open As New Point(50, 50), forest As New Point(350, 350)

    <Fact>
    Sub TerrainNameInfoClassAndDefenceAtPoints()
        Assert.EndsWith("Lake", map.TerrainNameAtCoord(lake))
        ' The covering forest lies over open ground, so the name joins both features.
        Assert.Equal("Forest: Open", map.TerrainNameAtCoord(forest))
        ' A point outside the 600x600 map falls on no feature.
        Assert.Equal("Undefined Terrain", map.TerrainNameAtCoord(New Point(700, 700)))
        CType(map.Features(2), Feature).description = "Tall pines"
        Dim name As String = "", info As String = ""
        map.TerrainInfoAtCoord(forest, name, info)
        Assert.Equal("Forest: Open", name)
        Assert.Equal("Enter a description. (Tall pines)", info)

        Assert.Equal(9L, map.MoveClassAtCoord(lake))
        Assert.Equal(0L, map.MoveClassAtCoord(open))
        ' The forest never had defensive set, yet the result is the open ground's 1, so the
        ' covering layer reports the ground's defence.
        Assert.Equal(1L, map.DefenseAtCoord(forest))
        ' A fractional point inside the lake is accepted and gives the lake's defence of 0.
        Assert.Equal(0L, map.DefenseAtCoord(New PointF(150.4F, 149.6F)))
    End Sub

    <Fact>
    Sub MoveModifierDefenceAndLOSComeBackTogether()
        Dim modifier As Single, def As Short, los As Single
        map.MoveClassLOSAndDefenseAtCoord(lake, 0S, modifier, def, los)
        Assert.Equal(0.11F, modifier)
        Assert.Equal(0S, def)
        ' The lake is not covering, so its LOS of 2 comes back alone.
        Assert.Equal(2.0F, los)

        ' Covering terrain adds its LOS to that of the ground beneath.
        map.MoveClassLOSAndDefenseAtCoord(forest, 1S, modifier, def, los)
        Assert.Equal(0.0F, modifier)
        Assert.Equal(1S, def)
        ' 25 = the forest's 20 plus the open ground's 5.
        Assert.Equal(25.0F, los)
    End Sub

    <Fact>
    Sub MovementAtAPointFollowsTheTopLayerAndBridges()
        Assert.True(map.MovementAllowed(open, 0S))
        Assert.False(map.MovementAllowed(lake, 0S))
        Assert.True(map.MovementAllowed(lake, 10S))
        Assert.True(map.MovementAllowed(forest, 0S))
        ' 1024 is bit 10 alone, matching type 10 being the only one to cross the lake. 511 is bits
        ' 0 to 8 for open ground.
        Assert.Equal(1024, map.AllMovementsAllowed(lake))
        Assert.Equal(511, map.AllMovementsAllowed(open))

        ' A small bridge near the lake point lets type 0 cross. Once it is Destroyed the lake
        ' blocks again, so the bridge's type decides, not just its presence.
        Dim bridge As New FlexMapData.Bridge With {.type = FlexMapData.BridgeType.smallBridge, .x = 152, .y = 148}
        map.Bridges.Add(bridge)
        Assert.True(map.MovementAllowed(lake, 0S))
        bridge.type = FlexMapData.BridgeType.Destroyed
        Assert.False(map.MovementAllowed(lake, 0S))
    End Sub

    <Fact>
    Sub MovementAlongALineAndItsCost()
        ' y=50 runs over open ground only. y=150 crosses the lake, which blocks type 0. The short
        ' 120..180 segment lies inside the lake and is allowed for type 10.
        Assert.True(map.MovementFromAToBAllowed(New Point(20, 50), New Point(580, 50), 0))
        Assert.False(map.MovementFromAToBAllowed(New Point(20, 150), New Point(580, 150), 0))
        Assert.True(map.MovementFromAToBAllowed(New Point(120, 150), New Point(180, 150), 10))

        ' Forest with moveValue 10 is expected to cost 72, against 100 in the open and 89 in the
        ' lake. Type 11, outside 511's bits, costs 0 in the open.
        CType(map.Features(2), Feature).moveValue = 10
        Assert.Equal(100.0F, map.MovementCost(open, 0))
        Assert.Equal(89.0F, map.MovementCost(lake, 0))
        Assert.Equal(72.0F, map.MovementCost(forest, 0))
        Assert.Equal(0.0F, map.MovementCost(open, 11))
    End Sub

    <Fact>
    Sub MovementFromPrebuiltRegionsTakesTheTopNonCoveringFeature()
        Dim regions As New FeaturesWithRegions
        ' Regions are added from the top layer down. The forest is covering, so at its point the
        ' open ground's 511 applies.
        For layer As Integer = map.Features.Count - 1 To 0 Step -1
            Dim f As Feature = CType(map.Features(layer), Feature)
            Dim fr As New FeatureRegions With {.ParentFeature = f}
            fr.Add(New Region(CType(f.graphPaths(0), Drawing2D.GraphicsPath)))
            regions.Add(fr)
        Next
        Assert.Equal(1024L, map.MovementAllowed(lake, 0, regions))
        Assert.Equal(511L, map.MovementAllowed(forest, 0, regions))
        ' No region holds a point off the map, so no movement bits come back.
        Assert.Equal(0L, map.MovementAllowed(New Point(700, 700), 0, regions))
    End Sub

    <Fact>
    Sub MovementMatrixHoldsTheBitsOfEveryAllowedType()
        Dim matrix As String = ""
        ' Building the matrix shows one message box, which PressButton dismisses.
        Dim titles As List(Of String) = WithDialogs(Sub() matrix = map.GenerateMovementAllowedMatrix(150).ToString(), AddressOf PressButton)
        Assert.Single(titles)
        Dim samples As String() = matrix.Trim().Split(" "c)
        Assert.Equal(16, samples.Length)
        ' A 150-pixel step gives 16 samples. The first is expected to be the lake's 1024 and the
        ' second the open ground's 511.
        Assert.Equal("1024", samples(0))
        Assert.Equal("511", samples(1))
        ' The Badazz variant must produce exactly the same text.
        Assert.Equal(map.GenerateMovementAllowedMatrixBadazz(150).ToString(), matrix)
    End Sub

    <Fact>
    Sub LOSCostAtAPointOnANewMap()
        ' Both values equal the LOS divided by 100: open 5 gives 0.05, and forest plus ground 25
        ' gives 0.25.
        Assert.Equal(0.05F, map.LOSCost(open))
        Assert.Equal(0.25F, map.LOSCost(forest))
        ' The map edge at x=0 and the point at y=601, beyond the 600-pixel map, both cost 10000.
        Assert.Equal(10000.0F, map.LOSCost(New Point(0, 50)))
        Assert.Equal(10000.0F, map.LOSCost(New Point(50, 601)))
    End Sub

    <Fact>
    Sub LOSCostAlongALineAddsEachStep()
        ' 25 steps of 3 pixels inside the forest, 0.25 each.
        Assert.Equal(6L, map.LOSCost(New Point(310, 350), New Point(390, 350)))
        ' Three steps off the map at 10000 each, then five in the open at 0.05.
        Assert.Equal(30000L, map.LOSCost(New Point(-10, 50), New Point(20, 50)))
        ' These points are under 3 pixels apart, about 2.83, so no whole step is taken and the
        ' cost is 0.
        Assert.Equal(0L, map.LOSCost(forest, New Point(352, 352)))
    End Sub

End Class
