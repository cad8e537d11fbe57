' Example: builds a small map as a map editor would, saves and opens it, renders it to map.png
' and answers terrain questions at the points given as x,y on the command line.
' With the argument zorder it opens the Z Order dialog and prints the feature order after OK.
Module Program

    ''' <summary>
    ''' Returns a feature painted one solid colour, with the rectangle r as its only outline path.
    ''' The tests' Area does the same with a 4x4 texture instead of an 8x8 one.
    ''' </summary>
    Function Area(name As String, moveClass As Short, los As Short, covering As Boolean, c As Color, r As Rectangle) As Feature
        Dim tex As New Bitmap(8, 8)
        Using g As Graphics = Graphics.FromImage(tex)
            g.Clear(c)
        End Using
        Dim f As New Feature(tex)
        f.featureName = name
        f.moveClass = moveClass
        f.LOS = los
        f.isCoveringTerrain = covering
        Dim pth As New Drawing2D.GraphicsPath
        pth.AddRectangle(r)
        f.graphPaths.Add(pth)
        Return f
    End Function

    Sub Main(args As String())
        Dim map As New FlexMapData
        ' BuildBaseTerrain leaves one feature at index 0, which the tests expect to be a 600x600
        ' rectangle on a new map. That feature is renamed and recoloured here rather than
        ' replaced.
        map.BuildBaseTerrain()
        Dim base As Feature = CType(map.Features(0), Feature)
        base.featureName = "Open Ground"
        base.LOS = 5
        base.defensive = 1
        ' The texture is cleared in place. The tests expect a map made this way to render open
        ' ground in this colour.
        Using g As Graphics = Graphics.FromImage(base.texture)
            g.Clear(Color.OliveDrab)
        End Using
        ' The order of entries in Features is the layer order that the Z Order dialog lists and
        ' rearranges. The lake and forest therefore come after the base ground.
        map.Features.Add(Area("Lake", 9, 2, False, Color.SteelBlue, New Rectangle(100, 100, 100, 100)))
        map.Features.Add(Area("Forest", 4, 20, True, Color.DarkGreen, New Rectangle(300, 300, 100, 100)))
        Dim road As New Road
        road.RoadType = FlexMapData.RoadType.MajorRoad
        road.StartPoint = New Point(0, 250)
        road.EndPoint = New Point(600, 250)
        map.Roads.Add(road)
        Dim label As New FlexMapData.MapLabel
        label.text = "Blue Lake"
        label.x = 110
        label.y = 210
        label.foreColor = Color.White
        map.Labels.Add(label)
        Dim bridge As New FlexMapData.Bridge
        bridge.name = "Lake Bridge"
        bridge.type = FlexMapData.BridgeType.mediumBridge
        bridge.x = 150
        bridge.y = 150
        map.Bridges.Add(bridge)

        ' The map is saved and read back, so everything printed and rendered below comes from the
        ' file rather than from the objects built above.
        map.SaveMap("map.fmp")
        Dim opened As FlexMapData = map.OpenMap("map.fmp")
        ' No scale is set, so this prints the default. On a new map the tests expect 50 pixels per
        ' "Mi.".
        Console.WriteLine("Opened map.fmp: {0} features, {1} roads, {2} labels, {3} bridges, {4} pixels per {5}",
                          opened.Features.Count, opened.Roads.Count, opened.Labels.Count, opened.Bridges.Count,
                          opened.PixelsPerOneMile, opened.unitName)

        ' The bitmap takes the opened map's Width and Height, and the rectangle passed to Render
        ' covers the same area from the origin.
        Using bmp As New Bitmap(opened.Width, opened.Height), g As Graphics = Graphics.FromImage(bmp)
            opened.Render(g, New RectangleF(0, 0, opened.Width, opened.Height), showBoundaries:=True)
            bmp.Save("map.png", Imaging.ImageFormat.Png)
        End Using
        Console.WriteLine("Rendered map.png")

        For Each arg As String In args
            If arg = "zorder" Then
                ' ZOrderFeatures returns only after its dialog is closed. The loop therefore
                ' prints the order the dialog left in Features.
                opened.ZOrderFeatures()
                For Each f As Feature In opened.Features
                    Console.WriteLine("Layer: " & f.featureName)
                Next
                ' Skips the x,y parsing below, which this word would fail.
                Continue For
            End If
            Dim xy As String() = arg.Split(","c)
            ' An argument without a comma throws IndexOutOfRangeException at xy(1). Non-numeric
            ' text throws InvalidCastException in CInt.
            Dim p As New Point(CInt(xy(0)), CInt(xy(1)))
            Dim name As String = "", info As String = ""
            ' The tests read name and info back after this call, so the call fills them.
            opened.TerrainInfoAtCoord(p, name, info)
            ' Move type 0 is the one whose MoveTypeLookup name is "Infantry", hence the label.
            ' Both movement queries use that type.
            Console.WriteLine("{0}: terrain {1}; info {2}; move class {3}; defence {4}; Infantry may move {5}; movement cost {6}; LOS cost {7}",
                              arg, opened.TerrainNameAtCoord(p), name & " " & info, opened.MoveClassAtCoord(p),
                              opened.DefenseAtCoord(p), opened.MovementAllowed(p, 0S), opened.MovementCost(p, 0), opened.LOSCost(p))
        Next
    End Sub

End Module
