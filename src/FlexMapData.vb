Option Explicit On 

Imports System.Drawing.Drawing2D
Imports System.Collections.Generic
Imports System.Text
Imports System.Xml

''' <summary>
''' Serializable lets clone, SaveMap and OpenMap copy the whole map with BinaryFormatter. Fields
''' marked NonSerialized come back from deserialization as Nothing or False, because the formatter
''' runs neither the constructor nor field initializers. OpenMap and the lazy region cache recreate
''' the ones they need.
''' </summary>
<Serializable()> _
Public Class FlexMapData

#Region "Declare Structures"

    ''' <summary>
    ''' A text label stored as one line of eleven space-separated tokens: a fixed tag, the text, x,
    ''' y, three foreground colour components, the bounding-box flag and three background
    ''' components. AsString writes that line and FromString reads it back by position.
    ''' </summary>
    <Serializable()> _
       Public Class MapLabel
        Public labelID As Int32
        Public text As String                 '   "text"
        Public x As Int32                     '   xyCoord
        Public y As Int32                     '   xyCoord
        Public foreColor As Color        '   "(int r int g int b)"
        Public boundingBox As Boolean         '   "true/false"
        Public backgroundColor As Color  '   "(int r int g int b)"

        ''' <summary>
        ''' Returns only the label text; the full record comes from AsString.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.text
        End Function

        Public Function AsString() As String
            ' Example: text "Hill 40" at (10, 20), white on black with a box, gives "LabelType1
            ' Hill_40 10 20 255 255 255 true 0 0 0". Spaces in the text become underscores so the
            ' text stays a single token for FromString.
            Dim sb As New System.Text.StringBuilder
            Dim sbout As New System.Text.StringBuilder
            sbout.Append("LabelType1 ")
            sb.Append(Me.text)
            sb.Replace(" ", "_")
            sbout.Append(sb.ToString & " ")
            sbout.Append(Me.x.ToString & " ")
            sbout.Append(Me.y.ToString & " ")
            sbout.Append(Me.foreColor.R.ToString & " " & Me.foreColor.G.ToString & " " & Me.foreColor.B.ToString & " ")
            ' Boolean.ToString yields "True" or "False". Lowering it matches the exact "true"
            ' comparison in FromString.
            sbout.Append(Me.boundingBox.ToString.ToLower & " ")
            ' Only R, G and B are written, so alpha is not kept. FromString rebuilds both colours
            ' fully opaque.
            sbout.Append(Me.backgroundColor.R.ToString & " " & Me.backgroundColor.G.ToString & " " & Me.backgroundColor.B.ToString)
            Return sbout.ToString
        End Function

        Public Sub FromString(ByVal value As String)
            ' Token 0, the tag, is read past and never checked; tokens 1 to 10 are taken by
            ' position. Any conversion error, or a line with fewer than eleven tokens, goes to the
            ' handler. Fields assigned before the failure keep their new values.
            Try
                Dim wp As New WordParser(value)
                ' Capacity 11 matches the token count of one label line. The list still grows if
                ' more tokens arrive, and the extra ones are ignored.
                Dim values As New ArrayList(11)
                Dim str As String
                For Each str In wp
                    values.Add(str)
                Next
                Me.text = CStr(values(1))
                ' Undoes the space-to-underscore swap from AsString. Any underscore that was in
                ' the original text also comes back as a space.
                Me.text = Me.text.Replace("_", " ")
                Me.x = CInt(values(2))
                Me.y = CInt(values(3))
                ' Color.FromArgb with three arguments gives an opaque colour and throws if a
                ' component is outside 0 to 255.
                Me.foreColor = Color.FromArgb(CInt(values(4)), CInt(values(5)), CInt(values(6)))
                ' Only the exact lowercase token "true" sets the flag. Every other token,
                ' including "True", clears it.
                If values(7) = "true" Then
                    Me.boundingBox = True
                Else
                    Me.boundingBox = False
                End If
                Me.backgroundColor = Color.FromArgb(CInt(values(8)), CInt(values(9)), CInt(values(10)))
            Catch ex As Exception
                fmpUnexpectedExceptionHandler.HandleException("FlexMapData.MapLabel.FromString", ex)
            End Try
        End Sub
    End Class


    ''' <summary>
    ''' A bridge point on the map. LocationBridged scans the Bridges list for one within range of a
    ''' location and reports its type. MovementAllowed uses that type to let a unit over terrain
    ''' that is otherwise impassable.
    ''' </summary>
    <Serializable()> _
    Public Class Bridge
        Public type As BridgeType           '   if type = -1 then delete bridge
        Public x As Int32
        Public y As Int32
        Public name As String
        Public integrity As Int16           '   0 is non-functional
        Public Overrides Function ToString() As String
            Return Me.name
        End Function

    End Class

    ''' <summary>
    ''' Destroyed shares value 0 with _firstenum, so both names compare equal. noBridge, &amp;HFF,
    ''' is what LocationBridged returns when no bridge is in range, and _lastenum follows it.
    ''' MovementAllowed treats noBridge and Destroyed alike as no crossing.
    ''' </summary>
    Public Enum BridgeType As Int32
        _firstenum = 0
        Destroyed = 0
        temporaryBridge
        smallBridge
        mediumBridge
        heavyBridge
        railBridge
        noBridge = &HFF
        _lastenum
    End Enum


    ''' <summary>
    ''' Road grade. RoadsFromExtendedProperties maps the letter tokens u, i and m to these three
    ''' values when a map is opened.
    ''' </summary>
    Public Enum RoadType As Int32
        _firstenum = 0
        Unimproved = 0
        ImprovedRoad
        MajorRoad
    End Enum
#End Region

#Region "FlexMapData Declarations"
    ''' <summary>
    ''' Marker stored in MovementValues for a move-class and move-type pair that cannot be crossed.
    ''' Both MovementAllowed overloads and AllMovementsAllowed compare table entries against it.
    ''' MovementCost and MoveClassLOSAndDefenseAtCoord read entries as percentages.
    ''' </summary>
    Private Const IMPASSABLEVALUE As Integer = 11
    Private Const CHUNKSIZE As Integer = 10
    ''' <summary>
    ''' Highest movement type index, not a count. Loops run 0 To MAXMOVEMENTTYPES, covering the
    ''' eleven types 0 to 10 that MoveTypeLookup and the second dimension of MovementValues hold.
    ''' </summary>
    Private Const MAXMOVEMENTTYPES As Integer = 10
    ''' <summary>
    ''' Reported by MaxMapDimensions and MinMapDimension; Width and Height are not checked against
    ''' them in this class.
    ''' </summary>
    Private Const MAXMAPSIZE As Integer = 1600
    Private Const MINMAPSIZE As Integer = 100

    ''' <summary>
    ''' NonSerialized keeps subscribers out of the binary copy made by clone and SaveMap. Render
    ''' raises RenderRequest before drawing and RenderComplete after it succeeds; an exception in
    ''' between skips RenderComplete.
    ''' </summary>
    <NonSerialized()> Public Event RenderRequest()
    <NonSerialized()> Public Event RenderComplete()


    Public MapName As String = "defmap"
    ''' <summary>
    ''' Map size in pixels. Render, the base feature rectangle, the sampling grid and the LOSCost
    ''' bounds all read these values.
    ''' </summary>
    Public Width As Int16 = 600
    Public Height As Int16 = 600
    Public MapVersion As String = "1.0.0c"
    ''' <summary>
    ''' Feature objects in layer order, with index 0 as the base feature that ResizeBaseFeature and
    ''' BuildBaseTerrain manage. Render paints from index 0 upward, so later features cover earlier
    ''' ones. Each lookup walks from the last index down, so the topmost layer answers first.
    ''' </summary>
    Public Features As ArrayList
    ''' <summary>
    ''' Set once PopulateFeatureRegions has filled FeatureRegs. Nothing in this class clears it, so
    ''' MoveClassAtCoord and LOSCost keep using the regions built at first use even if Features
    ''' changes later.
    ''' </summary>
    <NonSerialized()> Private bFeatureregionsInitialized As Boolean = False
    ''' <summary>
    ''' Regions for each feature, built top layer first by PopulateFeatureRegions. After
    ''' deserialization this field is Nothing, which PopulateFeatureRegions checks for.
    ''' </summary>
    <NonSerialized()> Private FeatureRegs As New FeaturesWithRegions
    Public MoveTypeLookup(10) As String         '   ie "Infantry"
    ''' <summary>
    ''' Indexed as MovementValues(moveClass, moveType). moveClass comes from Feature.moveClass and
    ''' selects the first index (0 to 9); the movement type selects the second (0 to 10).
    ''' DefineDefaults fills it.
    ''' </summary>
    Public MovementValues(9, 10) As Int16       '   columns (0-9) are movement classes, rows (0-10) are movement types
    ''' <summary>
    ''' DefineDefaults re-dimensions this array to (3, 10) without Preserve, so its declared size
    ''' lasts only until the constructor runs.
    ''' </summary>
    Public BridgeMoveAllowances(9, 10) As Int16      '   columns (0-10) are movement types, rows are bridge types
    Public MoveClassLookup(9) As String                  '   ie "deep water"
    ''' <summary>
    ''' Holds MapLabel objects, which are serialized with the map, while TemporaryLabels is not.
    ''' </summary>
    Public Labels As New ArrayList(15)               '   stores MapLabel structures
    ''' <summary>
    ''' Bridge objects scanned in list order by LocationBridged. Every item must be a Bridge, since
    ''' the loop there casts each one.
    ''' </summary>
    Public Bridges As New ArrayList(10)
    Public MapDescription As String
    ''' <summary>
    ''' Space-separated text holding the scale pair read by MapScale, then five tokens per road
    ''' written by SaveMap. Example: "50 1 u 10 20 30 40" is PixelCount 50, MilesPerPixelCount 1,
    ''' plus one road coded u from (10, 20) to (30, 40). The default gives a scale and no roads.
    ''' </summary>
    Private ExtendedProperties As String = "50 1"
    '   Road types are stored in the ExtendedProperties property as road type, x1, y1, x2, and y2
    '   The first 2 values represent pixelCount:MilesPerPixel
    Private _unitName As String = "Mi."                  '   storage for the unitName property, default to "Mi."
    <NonSerialized()> Public ExtendedPropertiesXML As XmlDocument
    ''' <summary>
    ''' TemporaryLabels and Roads are not serialized. Roads survive a save only as the tokens
    ''' SaveMap writes into ExtendedProperties, and OpenMap rebuilds both collections on the map it
    ''' returns.
    ''' </summary>
    <NonSerialized()> Public TemporaryLabels As New MapLabels_fmp
    <NonSerialized()> Public Roads As New Roads
    Protected colorsList As New ArrayList(20)   '   [string:name, int:index]   stores colors as list of structures consisting of a name and id
    ''' <summary>
    ''' Render draws a red border when this is set. BuildBaseTerrain sets it on this instance; a
    ''' freshly constructed map starts with it False.
    ''' </summary>
    Private baseFeatureDefined As Boolean = False
#End Region

#Region "Defaults"
    '   These are default values assigned to all FlexMapData objects
    <NonSerialized()> Private Editable As Boolean = True
    ''' <summary>
    ''' Offscreen copy of the last hard render. It is created at Width by Height the first time
    ''' HardRender is used and is kept at that size. A render with HardRender False draws this
    ''' bitmap instead of the features.
    ''' </summary>
    <NonSerialized()> Private BaseBMP As Bitmap

    ''' <summary>
    ''' Bit value for each movement type: type n is 2 to the power n. The masks built by
    ''' GenerateMovementAllowedMatrix, the three-argument MovementAllowed and AllMovementsAllowed
    ''' use the same bits. For example, types 0 and 2 passable gives 1 + 4 = 5.
    ''' </summary>
    Private Const C_MoveType0 As Integer = 1
    Private Const C_MoveType1 As Integer = 2
    Private Const C_MoveType2 As Integer = 4
    Private Const C_MoveType3 As Integer = 8
    Private Const C_MoveType4 As Integer = 16
    Private Const C_MoveType5 As Integer = 32
    Private Const C_MoveType6 As Integer = 64
    Private Const C_MoveType7 As Integer = 128
    Private Const C_MoveType8 As Integer = 256
    Private Const C_MoveType9 As Integer = 512
    Private Const C_MoveType10 As Integer = 1024

#End Region

    ''' <summary>
    ''' Creates an empty Features list and fills the lookup tables. No base feature exists until
    ''' BuildBaseTerrain adds one.
    ''' </summary>
    Sub New()
        Me.Features = New ArrayList(16)
        DefineDefaults()
    End Sub

    ''' <summary>
    ''' Distance unit label kept with the map. OpenMap replaces an empty value with "Mi." on the map
    ''' it loads.
    ''' </summary>
    Public Property unitName() As String
        Get
            Return Me._unitName
        End Get
        Set(ByVal Value As String)
            Me._unitName = Value
        End Set
    End Property

    ''' <summary>
    ''' Rewrites the lookup names and MovementValues and re-dimensions BridgeMoveAllowances, so any
    ''' edits to those tables are lost.
    ''' </summary>
    Public Sub ResetDefaults()
        DefineDefaults()
    End Sub

    Public Function PixelsPerOneMile() As Integer
        ' MapScale reparses ExtendedProperties on every call. CInt rounds half to even: "50 1"
        ' gives 50, and 50 pixels per 3 miles gives 16.67, returned as 17. A MilesPerPixelCount of
        ' 0 makes the division infinite, and CInt throws OverflowException.
        Return CInt(Me.MapScale.PixelCount / Me.MapScale.MilesPerPixelCount)
    End Function

    '   Returns the name of the terrain or feature at the designated xyCoordinate
    '   Complicated routine -
    Public Sub TerrainInfoAtCoord(ByVal location As Point, ByRef TerrainName As String, ByRef TerrainDescription As String)
        ' Walks layers from the top down. The first covering feature that contains the point
        ' supplies a name prefix and a parenthesised description; lower covering features are
        ' passed over. The first non-covering feature hit ends the search: TerrainName becomes the
        ' prefix, ": " and its name, and TerrainDescription becomes its description plus the
        ' covering one. Example: covering "Forest" over "Open" gives "Forest: Open". If no
        ' non-covering feature contains the point, both ByRef outputs stay as the caller passed
        ' them.
        Try
            Dim foundCoveringTerrain As Boolean = False
            Dim joinedFeatureNames As String = ""
            Dim joinedDescriptionNames As String = ""   'paren
            For layer As Integer = Me.Features.Count - 1 To 0 Step -1
                Dim thisFeature As Feature = CType(Me.Features(layer), Feature)
                Dim i As Integer
                For i = 0 To thisFeature.graphPaths.Count - 1
                    If thisFeature.graphPaths.Count > 0 Then
                        Dim reg As New Region
                        ' An error for one path is swallowed, and the search goes on with the next
                        ' path.
                        Try
                            ' A new Region is infinite, so intersecting it with the path leaves
                            ' exactly the path's interior for the hit test.
                            reg.Intersect(thisFeature.graphPaths(i))
                            If reg.IsVisible(CType(location.X, Single), CType(location.Y, Single)) Then
                                If thisFeature.isCoveringTerrain Then
                                    If foundCoveringTerrain Then
                                        ' Continue For moves to this feature's next path, so a
                                        ' lower covering feature never replaces the first one
                                        ' found.
                                        Continue For
                                    Else
                                        joinedFeatureNames = thisFeature.featureName
                                        If thisFeature.description.Length <> 0 Then
                                            joinedDescriptionNames = "(" & thisFeature.description & ")"
                                        End If
                                        foundCoveringTerrain = True
                                    End If
                                Else
                                    ' With no covering feature above, joinedFeatureNames is still
                                    ' empty and the name comes out with a leading ": ".
                                    joinedFeatureNames = joinedFeatureNames & ": " & thisFeature.featureName
                                    TerrainName = joinedFeatureNames
                                    TerrainDescription = thisFeature.description
                                    If joinedDescriptionNames.Length <> 0 Then
                                        TerrainDescription = TerrainDescription & " " & joinedDescriptionNames
                                    End If
                                    Exit Sub
                                End If
                            End If
                        Catch ex As System.Exception
                        End Try
                    End If
                Next
            Next
        Catch ex2 As System.Exception
        End Try
    End Sub

    '   Returns the name of the terrain or feature at the designated xyCoordinate
    '   Complicated routine -
    Public Function TerrainNameAtCoord(ByVal location As Point) As String
        ' Same top-down search as TerrainInfoAtCoord, without descriptions. A point covered only
        ' by covering features, or by nothing, yields "Undefined Terrain". So does an unexpected
        ' error, after the handler has run.
        Try
            Dim foundCoveringTerrain As Boolean = False
            Dim joinedFeatureNames As String = ""
            For layer As Integer = Me.Features.Count - 1 To 0 Step -1
                Dim thisFeature As Feature = CType(Me.Features(layer), Feature)
                Dim i As Integer
                For i = 0 To thisFeature.graphPaths.Count - 1
                    Dim reg As New Region
                    Try
                        reg.Intersect(thisFeature.graphPaths(i))
                        If reg.IsVisible(CType(location.X, Single), CType(location.Y, Single)) Then
                            If thisFeature.isCoveringTerrain Then
                                If foundCoveringTerrain Then
                                    Continue For
                                Else
                                    joinedFeatureNames = thisFeature.featureName
                                    foundCoveringTerrain = True
                                End If
                            Else
                                joinedFeatureNames = joinedFeatureNames & ": " & thisFeature.featureName
                                Return joinedFeatureNames
                            End If
                        End If
                    Catch ex As System.Exception
                    End Try
                Next
            Next
            Return "Undefined Terrain"
        Catch ex2 As System.Exception
            fmpUnexpectedExceptionHandler.HandleException("FlexMapData.TerrainNameAtCoord", ex2)
            Return "Undefined Terrain"
        End Try
    End Function

    '   Temporary Badazz implementation of matrix builder for characterizing terrain layout
    Public Function GenerateMovementAllowedMatrixBadazz(Optional ByVal sampleSize As Integer = 3) As Text.StringBuilder
        ' Builds a Region list for every feature once, top layer first. It then samples a grid
        ' every sampleSize pixels and writes one token per sample: the movement bitmask from the
        ' three-argument MovementAllowed. The 0 passed as the type has no effect, because that
        ' overload reuses the parameter as its loop counter.
        Dim mx, my As Integer
        Dim result As New Text.StringBuilder
        Dim p As Point
        Dim thisFeature As Feature
        Dim allFeatureRegions As New FeaturesWithRegions
        Dim FeatRegions As FeatureRegions
        Dim reg As Region
        '   Finds all of the features on the map, and converts the graphpaths we use to define feature regions to region objects
        For layer As Integer = Me.Features.Count - 1 To 0 Step -1
            thisFeature = CType(Me.Features(layer), Feature)
            FeatRegions = New FeatureRegions

            FeatRegions.ParentFeature = thisFeature

            For j As Integer = 0 To thisFeature.graphPaths.Count - 1
                reg = New Region
                reg.Intersect(thisFeature.graphPaths(j))
                FeatRegions.Add(reg)
            Next

            allFeatureRegions.Add(FeatRegions)
        Next

        Dim movementCost As Integer
        ' The outer loop runs over x and the inner over y, so tokens go down each column before
        ' moving right. With Width and Height 600 and sampleSize 3 there are 200 by 200 samples,
        ' from (3, 3) to (600, 600). CInt rounds the counts, so 601 / 3 still gives 200 columns.
        For mx = 1 To CInt(Me.Width / sampleSize)
            For my = 1 To CInt(Me.Height / sampleSize)
                p.X = mx * sampleSize
                p.Y = my * sampleSize
                movementCost = CInt(MovementAllowed(p, 0, allFeatureRegions))
                result = result.Append(movementCost.ToString & " ")
            Next
        Next
        Return result
    End Function
    ''' <summary>
    ''' Produces the same grid and token order as GenerateMovementAllowedMatrixBadazz. Here, though,
    ''' the two-argument MovementAllowed is called once per movement type at each sample, and that
    ''' call builds fresh Regions every time, so each point costs eleven full layer searches.
    ''' Elapsed time is shown in a message box. On error the handler runs and the tokens gathered so
    ''' far are returned.
    ''' </summary>
    Public Function GenerateMovementAllowedMatrix(Optional ByVal sampleSize As Integer = 3) As Text.StringBuilder
        Dim mx, my As Integer
        Dim result As New Text.StringBuilder
        Dim p As Point
        Dim originStart As Long
        Dim originEnd As Long
        Dim totalSamples As Integer = CInt((Me.Width / sampleSize) * (Me.Height / sampleSize))
        originStart = Now.Ticks
        Try

            For mx = 1 To CInt(Me.Width / sampleSize)
                For my = 1 To CInt(Me.Height / sampleSize)
                    p.X = mx * sampleSize
                    p.Y = my * sampleSize
                    Dim movementCost As Integer = 0
                    Dim movementtype As Integer = 0
                    For movementtype = 0 To MAXMOVEMENTTYPES
                        ' Bit n is set when type n may move here. Math.Pow(2, 0) is 1, so types 0,
                        ' 1 and 4 passable give 1 + 2 + 16 = 19.
                        If MovementAllowed(p, CShort(movementtype)) Then movementCost += CInt(Math.Pow(2, movementtype))
                    Next
                    result = result.Append(movementCost.ToString & " ")
                Next
            Next
            originEnd = Now.Ticks
            ' The tick difference over TimeSpan.TicksPerSecond gives seconds, rounded to two
            ' places.
            MessageBox.Show(CStr(Math.Round((originEnd - originStart) / TimeSpan.TicksPerSecond, 2)) & " seconds to complete.")
            Return result
        Catch ex2 As System.Exception
            fmpUnexpectedExceptionHandler.HandleException("FlexMapData.GenerateMovementAllowedMatrix", ex2)
            Return result
        End Try
    End Function

    '   Moves the designated unit along the bresenham's line between the start and end points, returns false if movement was impeded
    Public Function MovementFromAToBAllowed(ByVal start As Point, ByVal endP As Point, ByVal moveType As Int32) As Boolean
        ' Walks from start toward endP, asking SMVector.GeneratePtOnVector for each next point
        ' with a step of 3 and checking MovementAllowed there. It stops at the first blocked
        ' point, or once XYDistance reports 5 or less. The start point itself is never checked,
        ' and if start is already within 5 pixels of endP the result is True. After an error the
        ' handler runs and the function returns False, the Boolean default.
        Try
            Dim blocked As Boolean = False
            Dim movementSection As Boolean = True
            Dim MovingUnitLocation As New PointF(start.X, start.Y)
            Do While Not (blocked)
                Dim oVector As New SMVector

                ' XYDistance truncates, so a true distance of 5.9 counts as 5 and ends the walk.
                If XYDistance(MovingUnitLocation.X, endP.X, MovingUnitLocation.Y, endP.Y) <= 5 Then                       '   5 pixels to destination are acceptable
                    Exit Do
                End If
                MovingUnitLocation = oVector.GeneratePtOnVector(MovingUnitLocation, New PointF(endP.X, endP.Y), 3)        '   atm set for 3 pixels
                ' Converting Single to Int32 with CType rounds half to even, so 2.5 maps to 2 and
                ' 3.5 to 4.
                movementSection = MovementAllowed(New Point(CType(MovingUnitLocation.X, Int32), CType(MovingUnitLocation.Y, Int32)), CType(moveType, Short))
                If movementSection = False Then
                    blocked = True
                    Exit Do
                End If

            Loop
            Return movementSection
        Catch ex2 As System.Exception
            fmpUnexpectedExceptionHandler.HandleException("FlexMapData.MovementFromAToBAllowed", ex2)
        End Try
    End Function

    '   Returns whether a specified movement type can move at a location
    Public Function MovementAllowed(ByVal location As Point, ByVal MoveType As Short) As Boolean
        ' Bridge status is looked up once, within the default 5-pixel range. Covering features are
        ' skipped, and the topmost non-covering feature whose path contains the point decides. Its
        ' MovementValues entry for MoveType allows movement unless it equals IMPASSABLEVALUE. In
        ' that case, only a bridge in range that is neither noBridge nor Destroyed allows it. A
        ' point inside no such feature returns False.
        Try
            Dim bridgeStatus As BridgeType = LocationBridged(location)
            For layer As Int32 = Me.Features.Count - 1 To 0 Step -1
                Dim thisFeature As Feature = CType(Me.Features(layer), Feature)
                If Not thisFeature.isCoveringTerrain Then
                    Dim i As Int32
                    For i = 0 To thisFeature.graphPaths.Count - 1
                        Dim reg As New Region
                        Try
                            reg.Intersect(thisFeature.graphPaths(i))
                            If reg.IsVisible(CType(location.X, Single), CType(location.Y, Single)) Then
                                Dim moveClass As Int32 = thisFeature.moveClass
                                ' With the defaults, Deep Water (class 9) for Infantry (type 0)
                                ' holds IMPASSABLEVALUE. A point there is therefore False unless,
                                ' say, a smallBridge lies within 5 pixels.
                                If Me.MovementValues(moveClass, MoveType) <> IMPASSABLEVALUE Then
                                    Return True                                                         '   If the respective value in the MovementValues array is  "impassable value" the movement isn't allowed
                                Else                                                                    '   Otherwise, .... 
                                    If bridgeStatus = BridgeType.noBridge OrElse bridgeStatus = BridgeType.Destroyed Then
                                        Return False                                                    '   if the starting and ending coord is non-passable and there isn't a bridge, movement isn't allowed
                                    End If
                                    Return True
                                End If
                            End If
                        Catch ex As System.Exception
                            ' An error for one path, such as a MoveType past 10 indexing the
                            ' table, shows a message box, and the loop carries on with the next
                            ' path.
                            MessageBox.Show(ex.Message & " encountered in MovementAllowed.")
                        End Try
                    Next
                End If
            Next
        Catch ex2 As System.Exception
            fmpUnexpectedExceptionHandler.HandleException("FlexMapData.MovementAllowed", ex2)
        End Try
    End Function

    '   Old method.  Will be removed following full implementation of county level maps
    Public Function MovementAllowed(ByVal location As Point, ByVal moveType As Int32, ByVal featses As FeaturesWithRegions) As Long

        ' Works on regions built ahead of time, so the caller's order decides which layer answers;
        ' GenerateMovementAllowedMatrixBadazz supplies them top layer first. The moveType argument
        ' is overwritten by the loop. The first non-covering region containing the point gives a
        ' bitmask of every type whose entry is not IMPASSABLEVALUE; no hit returns 0.
        Dim bridgeStatus As BridgeType = Me.LocationBridged(location)
        Dim movesAllowed As Int32
        '   New method implemented here
        For Each featRegions As FeatureRegions In featses
            If Not featRegions.ParentFeature.isCoveringTerrain Then
                For Each reg As Drawing.Region In featRegions
                    If reg.IsVisible(location) Then
                        Dim moveClass As Int32 = featRegions.ParentFeature.moveClass
                        ' With the default table, class 0 (Open) allows types 0 to 8, giving 1 + 2
                        ' + ... + 256 = 511.
                        For moveType = 0 To MAXMOVEMENTTYPES
                            If Me.MovementValues(moveClass, moveType) <> IMPASSABLEVALUE Then
                                ' Adding 1 for type 0 matches Math.Pow(2, 0), so this branch gives
                                ' the same bits as the general case.
                                If moveType = 0 Then
                                    movesAllowed += 1
                                Else
                                    movesAllowed += CInt(Math.Pow(2, moveType))
                                End If
                            End If
                        Next

                        Return movesAllowed
                    End If
                Next
            End If
        Next
    End Function

    ''' <summary>
    ''' Gives the same bitmask as the three-argument MovementAllowed, but builds Regions from
    ''' Features on each call. The topmost non-covering feature containing the point decides. No hit
    ''' returns 0, and so does an error after the handler has run. Example with defaults: class 8
    ''' (Water) allows types 4, 7, 9 and 10, giving 16 + 128 + 512 + 1024 = 1680.
    ''' </summary>
    Public Function AllMovementsAllowed(ByVal location As Point) As Int32
        Dim movesAllowed As Int32
        Try
            For layer As Int32 = Me.Features.Count - 1 To 0 Step -1
                Dim thisFeature As Feature = CType(Me.Features(layer), Feature)
                If Not thisFeature.isCoveringTerrain Then
                    Dim i As Int32
                    For i = 0 To thisFeature.graphPaths.Count - 1
                        Dim reg As New Region
                        reg.Intersect(thisFeature.graphPaths(i))
                        If reg.IsVisible(CType(location.X, Single), CType(location.Y, Single)) Then
                            Dim moveClass As Int32 = thisFeature.moveClass
                            For moveType As Int32 = 0 To MAXMOVEMENTTYPES
                                If Me.MovementValues(moveClass, moveType) <> IMPASSABLEVALUE Then
                                    If moveType = 0 Then
                                        movesAllowed += 1
                                    Else
                                        movesAllowed += CInt(Math.Pow(2, moveType))
                                    End If
                                End If
                            Next
                            Return movesAllowed
                        End If
                    Next
                End If
            Next
            Return movesAllowed
        Catch ex2 As System.Exception
            fmpUnexpectedExceptionHandler.HandleException("FlexMapData.MovementAllowed", ex2)
        End Try
    End Function

    '   Find if the coordinate has a bridge within range of location return bridge type, or no bridge
    Public Function LocationBridged(ByVal pnt As Point, Optional ByVal range As Int32 = 5) As BridgeType
        ' Returns the first bridge in list order whose truncated distance is within range, which
        ' need not be the nearest one. An empty Bridges list, or no bridge in range, returns
        ' noBridge.
        For Each bridge As Bridge In Me.Bridges
            If Me.XYDistance(bridge.x, pnt.X, bridge.y, pnt.Y) <= range Then
                Return bridge.type
            End If
        Next
        Return BridgeType.noBridge
    End Function

#Region "Scale Code"
    '
    '   Maximum dimensions per fmp map:  1600x1600: this(MaxMapDimensions)
    '
    ReadOnly Property MaxMapDimensions() As Int16
        Get
            Return MAXMAPSIZE
        End Get
    End Property
    ReadOnly Property MinMapDimension() As Int16
        Get
            Return MINMAPSIZE
        End Get

    End Property

    '
    '   Scale of the map.  To set, instantiate FMPScale structure and feed to ChangeMapScale()  
    '
    '   read/write
    Public Property MapScale() As FMPScale
        Get
            ' Reads only the first two tokens of ExtendedProperties; road tokens after them are
            ' ignored. Each call returns a new FMPScale, so changing the returned value does not
            ' alter the map until it is assigned back. Fewer than two tokens, or a non-numeric
            ' token, throws.
            Dim wp As New WordParser(Me.ExtendedProperties)
            Dim properties As New ArrayList(2)
            Dim scale As New FMPScale()
            Dim str As String
            For Each str In wp
                properties.Add(str)
            Next
            scale.PixelCount = CInt(properties(0))
            scale.MilesPerPixelCount = CInt(properties(1))
            Return scale
        End Get
        Set(ByVal Value As FMPScale)
            ' Replaces the whole string, so any road tokens stored there are dropped. SaveMap
            ' writes them again from Roads.
            Me.ExtendedProperties = Value.PixelCount.ToString & " " & Value.MilesPerPixelCount.ToString
        End Set
    End Property

#End Region

    '
    '
    '   Method to set the base terrain rectangle and dimensions to the size of a new or existing map:from insert map
    '
    Public Sub ResizeBaseFeature()
        ' Maps opened read-only are left alone. Only the first path of Features(0) is reset, to a
        ' rectangle from (0, 0) to (Width, Height), and CloseAllFigures joins the last point back
        ' to the origin. A base feature with no paths is not given one. FeatureRegs and BaseBMP
        ' are not rebuilt here.
        If Me.Editable = False Then Exit Sub
        If Not Me.Features Is Nothing AndAlso Me.Features.Count > 0 Then
            Dim baseFeature As Feature = CType(Me.Features(0), Feature)
            If baseFeature.graphPaths.Count > 0 Then
                Dim basePath As GraphicsPath = CType(baseFeature.graphPaths(0), GraphicsPath)
                basePath.Reset()
                basePath.AddLine(0, 0, Me.Width, 0)
                basePath.AddLine(Me.Width, 0, Me.Width, Me.Height)
                basePath.AddLine(Me.Width, Me.Height, 0, Me.Height)
                basePath.CloseAllFigures()
            End If
        End If
    End Sub

    '
    '   Makes a physical deep copy of the flexMapData object(as fmd1 (itself)).  USE THIS WHEN deep copying the fmd1 object
    '   It performs a binary serialization of its self to memory, and then proceeds to deserialize it as the copy that is returned
    '
    '   
    Public Function clone() As FlexMapData
        ' The copy comes from serializing to memory and reading back. NonSerialized fields in the
        ' copy, such as Roads, TemporaryLabels, FeatureRegs and BaseBMP, come back as Nothing, and
        ' Editable as False, because the formatter runs no initializers. Code that uses the copy
        ' directly gets those fields empty.
        Dim ms As New System.IO.MemoryStream()
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim f As Feature

        '   remove path information in the paths property of the feature object prior to cloning,
        '   paths cause problems since they cannot be serialized in Feature.paths: path.serialize error
        For Each f In Me.Features
            f.fillSpecialPaths()
        Next

        bf.Serialize(ms, Me)
        ms.Position = 0
        ' Rewinding to 0 is required; otherwise Deserialize would start at the end of the stream
        ' and fail.
        Return CType(bf.Deserialize(ms), FlexMapData)
    End Function

    Public Sub SaveMap(ByVal filePath As String)
        Dim fmd2 As FlexMapData
        ' Deleting first ignores any error, such as a missing file. FileMode.Create below would
        ' also truncate an existing file.
        Try
            Kill(filePath)
        Catch
        End Try
        Dim fs As New System.IO.FileStream(filePath, System.IO.FileMode.Create)
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter

        ' specialPaths is cleared here, and clone below calls fillSpecialPaths on these same
        ' features before serializing.
        For Each f As Feature In Me.Features
            f.specialPaths.Clear()
        Next

        ' The scale must be read before ExtendedProperties is overwritten, since MapScale parses
        ' that string. The string is then rebuilt as the scale pair plus five tokens per road.
        ' With scale 50 1 and one road whose Code is "i" running from (5, 5) to (100, 5), it
        ' becomes "50 1 i 5 5 100 5". RoadsFromExtendedProperties expects that first road token to
        ' be u, i or m.
        Dim scale As FMPScale = Me.MapScale
        Dim pixel As Integer = scale.PixelCount
        Dim milesPerPxl As Integer = scale.MilesPerPixelCount
        Me.ExtendedProperties = ""
        Dim resultBuilder As New StringBuilder
        Dim r As Road
        resultBuilder.Append(pixel.ToString & " " & milesPerPxl.ToString)
        For Each r In Me.Roads
            resultBuilder.Append(" " & r.Code & " " & r.X1 & " " & r.Y1 & " " & r.X2 & " " & r.Y2)
        Next
        Me.ExtendedProperties = Me.ExtendedProperties & resultBuilder.ToString
        Try
            ' The live map's ExtendedProperties stays rewritten after the save. The Finally closes
            ' the file even when serialization throws.
            fmd2 = Me.clone
            bf.Serialize(fs, fmd2)
        Finally
            fs.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Instance method that returns a new map rather than loading into Me, so callers use the
    ''' returned object. The file is read with MapFileBinder. A SerializationException closes it and
    ''' retries once with a fresh formatter on a read-only stream; any other exception is rethrown.
    ''' The loaded map then gets a unit name, placeholder textures, refilled graph paths, roads and
    ''' labels before it is returned.
    ''' </summary>
    Public Function OpenMap(ByVal filePath As String, Optional ByVal Editable As Boolean = True) As FlexMapData
        Dim fs As New System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite, System.IO.FileShare.ReadWrite) 
        Dim bf As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        bf.Binder = New MapFileBinder
        Dim newMapVersion As FlexMapData

        Try
            newMapVersion = CType(bf.Deserialize(fs), FlexMapData)
            '   korperate (1.0.0c) changes to 1.1.0a mapfile structure, or later versions
            If newMapVersion.ExtendedProperties = "" Then
                ' A blank value would leave MapScale and RoadsFromExtendedProperties without the
                ' two scale tokens they read, so the default scale is put in.
                newMapVersion.ExtendedProperties = "50 1"
            End If
        Catch ex As System.Runtime.Serialization.SerializationException
            fs.Close()
            Dim oldFormatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter
            oldFormatter.Binder = New MapFileBinder
            Dim gs As New System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
            Dim oldMapVersion = oldFormatter.Deserialize(gs)
            gs.Close()
            newMapVersion = CType(oldMapVersion, FlexMapData)
        Catch ex As Exception
            Throw (ex)
        End Try
        fs.Close()

        If newMapVersion.unitName = "" Then newMapVersion.unitName = "Mi."
        '   Make sure all features in the new version can be rendered
        Dim NoDefaultTexture As Boolean = False
        For Each thisFeature As Feature In newMapVersion.Features
            '   If an image has been removed from the project corresponding to a feature add it to the collection
            '   of fmplib01.textures as feature.name
            '   OR if the features texture reference points to "nothing", the texture file was not available
            If thisFeature.texture Is Nothing Then
                ' A blank 16 by 16 bitmap gives Render an image for its TextureBrush. The message
                ' below is shown once, however many features needed one.
                thisFeature.texture = New Bitmap(16, 16)
                NoDefaultTexture = True
            End If
            ' Runs for every feature, whether or not its texture was replaced above.
            thisFeature.fillGraphPaths()

        Next

        If NoDefaultTexture Then
            MessageBox.Show("There was a feature missing a texture. An empty texture was created for features with missing textures.", "Missing Texture", MessageBoxButtons.OK)
        End If


        '   Copy road locations from extended properties to roads collection
        RoadsFromExtendedProperties(newMapVersion)
        Me.baseFeatureDefined = True
        ' TemporaryLabels and Editable are NonSerialized and come back empty, so both are set on
        ' the returned map. Editable decides whether ResizeBaseFeature may change it.
        newMapVersion.TemporaryLabels = New MapLabels_fmp
        newMapVersion.Editable = Editable

        Return newMapVersion
    End Function

    ''' <summary>
    ''' Appends one FeatureRegions per feature, top layer first, so For Each loops over FeatureRegs
    ''' meet upper layers before lower ones. It adds without clearing; the flag checked by its
    ''' callers keeps it to one run per instance.
    ''' </summary>
    Private Sub PopulateFeatureRegions()
        '
        '   Finds all of the features on the map, and converts the graphpaths we use to define feature regions to region objects
        '
        If Me.FeatureRegs Is Nothing Then
            ' The field initializer does not run on deserialization, so a loaded or cloned map
            ' reaches here with FeatureRegs set to Nothing.
            Me.FeatureRegs = New FeaturesWithRegions
        End If
        For layer As Integer = Me.Features.Count - 1 To 0 Step -1
            Dim thisFeature As Feature = CType(Me.Features(layer), Feature)
            Dim FeatRegions As New FeatureRegions
            FeatRegions.ParentFeature = thisFeature
            For j As Integer = 0 To thisFeature.graphPaths.Count - 1
                Dim reg As New Region
                reg.Intersect(thisFeature.graphPaths(j))
                FeatRegions.Add(reg)
            Next
            Me.FeatureRegs.Add(FeatRegions)
        Next

    End Sub

    ''' <summary>
    ''' Collection indexes from 1, so the two Remove(1) calls drop the scale pair, and what remains
    ''' is read five tokens at a time. Example: "50 1 m 0 0 10 10" yields one MajorRoad from (0, 0)
    ''' to (10, 10). A code other than u, i or m leaves RoadType as the new Road had it. A leftover
    ''' group shorter than five, or fewer than two tokens in all, throws. Roads are written to the
    ''' map passed in, not to Me.
    ''' </summary>
    Private Sub RoadsFromExtendedProperties(ByRef map As FlexMapData)
        Dim wp As New WordParser(map.ExtendedProperties)
        Dim values As New Collection
        Dim str As String
        For Each str In wp
            values.Add(str)
        Next
        '   Eliminate first two values in properties
        values.Remove(1)      'pixp
        values.Remove(1)      ' mpp

        map.Roads = New Roads
        If values.Count > 0 Then
            For i As Int32 = 1 To values.Count Step 5
                Dim thisRoad As New Road
                Select Case values.Item(i)
                    Case "u" : thisRoad.RoadType = RoadType.Unimproved
                    Case "i" : thisRoad.RoadType = RoadType.ImprovedRoad
                    Case "m" : thisRoad.RoadType = RoadType.MajorRoad
                End Select
                thisRoad.X1 = CSng(values.Item(i + 1))
                thisRoad.Y1 = CSng(values.Item(i + 2))
                thisRoad.X2 = CSng(values.Item(i + 3))
                thisRoad.Y2 = CSng(values.Item(i + 4))
                map.Roads.Add(thisRoad)
            Next
        End If
    End Sub

    '   Adds a terrain feature if none is found and sets the moveclasses to the default
    '   Called by ResetTerrain_Map
    Public Sub BuildBaseTerrain()
        ' Appends a full-map rectangle to Features(0), first creating a base feature with a blank
        ' 16 by 16 texture when the list is empty. Only three lines are added, but consecutive
        ' AddLine calls in one figure are joined. The segment from (Width, Height) to (0, Height)
        ' therefore closes the rectangle. Calling this again adds another rectangle path.
        ' DefineDefaults afterwards resets the movement tables.
        Dim basePath As New GraphicsPath
        basePath.AddLine(0, 0, Me.Width, 0)
        basePath.AddLine(Me.Width, 0, Me.Width, Me.Height)
        basePath.AddLine(0, Me.Height, 0, 0)
        basePath.CloseFigure()
        If Me.Features.Count = 0 Then Me.Features.Add(New Feature(New Bitmap(16, 16)))
        Dim baseFeature As Feature = CType(Me.Features(0), Feature)
        baseFeature.graphPaths.Add(basePath)

        '   Define arrays used to determine movement costs for movement types on various terrain
        DefineDefaults()
        baseFeatureDefined = True

    End Sub


    Public Sub Render(ByVal grender As Graphics, ByVal clipRect As RectangleF, Optional ByVal lineWork As Boolean = True, _
                Optional ByVal showBoundaries As Boolean = False, Optional ByVal scaleFactorX As Single = -1, Optional ByVal scaleFactorY As Single = -1, _
                Optional ByVal offSetX As Int16 = 0, Optional ByVal offSetY As Int16 = 0, Optional ByVal BaseFeatureBorder As Boolean = True, _
                Optional ByVal HardRender As Boolean = True, Optional ByVal Topographic As Boolean = False)
        '   Cycle through the features in the map, draw them 
        Dim thisBrush As Drawing.Brush
        ' Raises RenderRequest, clips to the map rectangle and clears to black before any scale
        ' transform. With HardRender, each feature is filled onto grender and also onto BaseBMP.
        ' Without it, BaseBMP is drawn as it is, which needs an earlier hard render on this
        ' instance; otherwise DrawImage fails on Nothing and the handler runs.
        Try
            RaiseEvent RenderRequest()
            Dim grid As Rectangle = New Rectangle(0, 0, Me.Width, Me.Height)
            Dim gridReg As New Region(grid)

            grender.SetClip(gridReg, CombineMode.Intersect)
            gridReg.Dispose()
            grender.Clear(Color.Black)

            '   If scaling is involved, scale the render zone
            If scaleFactorX <> -1 Or scaleFactorY <> -1 Then
                ' Applied only when a factor other than -1 is given, and it affects only drawing
                ' after this point.
                grender.ScaleTransform(scaleFactorX, scaleFactorY)
            End If

            If HardRender Then
                If Me.BaseBMP Is Nothing Then
                    Me.BaseBMP = New Bitmap(Me.Width, Me.Height)
                End If
                Dim BaseGraphic As Graphics = Graphics.FromImage(Me.BaseBMP)
                For Each thisFeature As Feature In Me.Features
                    '   Iterate from lowest layer of thisFeature to highest, rendering objects defined at this layer
                    If Topographic = False Then
                        ' Outside topographic mode, elevation features get a fully transparent
                        ' brush, so only their blue outline shows.
                        If TypeOf thisFeature Is Elevation Then
                            thisBrush = New SolidBrush(Color.FromArgb(0, 0, 0, 0))
                        Else
                            ' MakeTransparent changes the feature's own texture, turning its
                            ' magenta pixels transparent each time it is rendered.
                            thisFeature.texture.MakeTransparent(Color.Magenta)
                            thisBrush = New TextureBrush(thisFeature.texture)
                        End If
                    Else
                        If TypeOf thisFeature Is Elevation Then
                            ' Shade is ElevationRank times 20 at alpha 60, so rank 3 gives grey
                            ' 60, 60, 60. A rank above 12 passes more than 255, and FromArgb
                            ' throws.
                            Dim elv As Int32 = CType(thisFeature, Elevation).ElevationRank * 20
                            thisBrush = New SolidBrush(Color.FromArgb(60, elv, elv, elv))
                        Else
                            thisFeature.texture.MakeTransparent(Color.Magenta)
                            thisBrush = New TextureBrush(thisFeature.texture)
                        End If
                    End If

                    If Not thisFeature.graphPaths Is Nothing AndAlso thisFeature.graphPaths.Count > 0 Then
                        For Each path As GraphicsPath In thisFeature.graphPaths
                            grender.FillPath(thisBrush, path)
                            BaseGraphic.FillPath(thisBrush, path)


                            '   If this feature defines elevation, then draw the outline for it in addition to the fill
                            If TypeOf thisFeature Is Elevation Then
                                ' Pen width is 6 minus the rank, so rank 1 draws 5 pixels and rank
                                ' 5 draws 1. The outline goes only to grender, so a later render
                                ' from BaseBMP lacks it.
                                Dim edgePen As New Pen(Color.Blue, 6 - CType(thisFeature, Elevation).ElevationRank)
                                grender.DrawPath(edgePen, path)
                                edgePen.Dispose()
                            ElseIf showBoundaries Then
                                grender.DrawPath(Pens.BlanchedAlmond, path)
                                BaseGraphic.DrawPath(Pens.BlanchedAlmond, path)
                            End If
                        Next
                    End If
                Next
                If BaseFeatureBorder Then
                    ' The red border needs both BaseFeatureBorder and baseFeatureDefined. It is
                    ' drawn onto grender and BaseBMP alike.
                    If Me.baseFeatureDefined Then
                        Dim baseRect As New Rectangle(0, 0, Me.Width, Me.Height)
                        Dim edgePen As New Pen(Color.Red)
                        edgePen.Width = 3
                        grender.DrawRectangle(edgePen, baseRect)
                        BaseGraphic.DrawRectangle(edgePen, baseRect)
                        edgePen.Dispose()
                    End If
                End If
                BaseGraphic.Dispose()
            Else
                grender.DrawImage(Me.BaseBMP, New Point(0, 0))
            End If


            Try
                ' When Features is empty, thisBrush is Nothing, and the empty Catch absorbs that.
                thisBrush.Dispose()
            Catch
            End Try

            RaiseEvent RenderComplete()
        Catch ex2 As System.Exception
            fmpUnexpectedExceptionHandler.HandleException("FlexMapData.Render", ex2)
        End Try
    End Sub

    '
    '   Calculates the cost for moveType
    '
    Public Function MovementCost(ByVal pnt1 As Point, ByVal moveType As Int64) As Single
        ' Starts from 100 and reduces it twice by percentages. BaseCost sums the moveValue of the
        ' topmost covering feature and the topmost non-covering one. The second cut uses
        ' MovementValues for the class from MoveClassAtCoord. Example: base cost 20 leaves 80,
        ' then class 2 for type 0 (20) leaves 80 - 16 = 64. Types above MAXMOVEMENTTYPES return 0.
        Dim movecost As Single = 100
        If moveType > MAXMOVEMENTTYPES Then Return 0        '   Movement type doesn't exist
        Dim baseMoveCost As Single
        BaseCost(pnt1, baseMoveCost)
        movecost = CType(movecost - movecost * (baseMoveCost * 0.01), Single)       '   Reduce available movement by proportional factor which depends on underlying terrain
        ' MoveClassAtCoord uses the cached regions and does not skip covering features, so the
        ' topmost feature of any kind supplies the class here, while BaseCost treats covering
        ' features separately.
        Dim moveClass As Int64 = Me.MoveClassAtCoord(pnt1)
        Dim movementValue As Int16 = Me.MovementValues(CInt(moveClass), CInt(moveType))
        movecost = CType(movecost - movecost * (movementValue * 0.01), Single)
        Return movecost
    End Function

    ''' <summary>
    ''' Adds into cst rather than setting it, so callers pass a variable that starts at 0, as
    ''' MovementCost does. Layers are searched from the top. The first covering feature hit adds its
    ''' moveValue, later covering ones are skipped, and the first non-covering feature adds its
    ''' value and ends the search. Covering 10 over base 15 gives 25; a point under covering
    ''' features only gets the covering value.
    ''' </summary>
    Private Sub BaseCost(ByVal pnt As Point, ByRef cst As Single)
        Dim foundCoveringTerrain As Boolean = False
        '   Cycle the feature layers from highest to lowest
        For layer As Int32 = Me.Features.Count - 1 To 0 Step -1
            Dim thisFeature As Feature = CType(Me.Features(layer), Feature)
            '   loop through the graphpath of .paths() for each feature.  
            '   
            For i As Int32 = 0 To thisFeature.graphPaths.Count - 1

                '   thisReg should be cleared after each pass
                Dim thisReg As New Region
                Try
                    thisReg.Intersect(thisFeature.graphPaths(i))
                    If thisReg.IsVisible(CType(pnt.X, Single), CType(pnt.Y, Single)) = True Then       '   if the selected path contains the coord of the click
                        If thisFeature.isCoveringTerrain Then                           '   The highest layer coveringterrain feature is the answer
                            If foundCoveringTerrain = True Then                         '   Checks for a second covering terrain feature encountered - 
                                Continue For
                            Else
                                cst += thisFeature.moveValue           '   If we haven't found a coveringFeature to this point add its cost and set foundCoveringTerrain to true
                                foundCoveringTerrain = True
                            End If
                        Else                                                            '   if the feature is not covering terrain, add its cost
                            cst += thisFeature.moveValue
                            Exit Sub                                                    '   once a non-coveringfeature is encountered, exit this loop
                        End If
                    End If
                Catch ex As System.Exception
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' moveType is read as the MovementValues column even though it is passed ByRef; the other
    ''' three ByRef arguments are outputs. The topmost non-covering feature containing the point
    ''' sets them. MoveModifier is its table entry divided by 100, def its defensive value, and los
    ''' its LOS plus that of the first covering feature above it. Example: class 3 with type 1 gives
    ''' 60 / 100 = 0.6. If no non-covering feature contains the point, the outputs stay as passed.
    ''' </summary>
    Public Sub MoveClassLOSAndDefenseAtCoord(ByVal pnt As Point, ByRef moveType As Int16, ByRef MoveModifier As Single, ByRef def As Int16, ByRef los As Single)
        Dim baseLOS As Int16
        '   Cycle the feature layers from highest to lowest
        Dim foundCoveringTerrain As Boolean = False
        For layer As Int32 = Me.Features.Count - 1 To 0 Step -1
            Dim thisFeature As Feature = CType(Me.Features(layer), Feature)
            '   loop through the graphpath of .paths() for each feature.  
            '   
            For j As Int32 = 0 To thisFeature.graphPaths.Count - 1

                '   thisReg should be cleared after each pass
                Dim thisReg As New Region
                Try
                    thisReg.Intersect(thisFeature.graphPaths(j))
                    If thisReg.IsVisible(CType(pnt.X, Single), CType(pnt.Y, Single)) Then       '   if the selected path contains the coord of the click
                        '   The highest layer coveringterrain feature is the answer
                        If thisFeature.isCoveringTerrain Then
                            '   Checks for a second covering terrain feature encountered
                            If foundCoveringTerrain Then
                                Continue For
                                '   Otherwise, keep the covering terrain's LOS as the base LOS
                            Else
                                baseLOS = thisFeature.LOS
                                foundCoveringTerrain = True
                            End If
                        Else
                            '   if the feature is not covering terrain, get its movement modifier, defense and LOS
                            MoveModifier = CType(Me.MovementValues(thisFeature.moveClass, moveType) / 100, Single)
                            def = thisFeature.defensive
                            los = thisFeature.LOS
                            '   add the base LOS
                            If foundCoveringTerrain Then
                                los += baseLOS
                            End If
                            Exit Sub
                        End If
                    End If
                Catch ex As System.Exception
                End Try
            Next
        Next
    End Sub

    Public Function MoveClassAtCoord(ByVal pnt As Point) As Int64
        ' Builds the region cache on first use. The first region in FeatureRegs containing the
        ' point, top layer first, gives the class, covering features included. No hit, or an error
        ' after the handler has run, returns 0, the Open class.
        If Me.bFeatureregionsInitialized = False Then
            Me.PopulateFeatureRegions()
            Me.bFeatureregionsInitialized = True
        End If
        Try
            For Each thisFeatureRegion As FeatureRegions In Me.FeatureRegs
                For Each thisRegion As Drawing.Region In thisFeatureRegion
                    If thisRegion.IsVisible(pnt) Then
                        Return thisFeatureRegion.ParentFeature.moveClass
                    End If
                Next
            Next
        Catch ex As System.Exception
            fmpUnexpectedExceptionHandler.HandleException("FlexMapData.MoveClassAtCoord", ex)
        End Try
        Return 0
    End Function

    Public Function DefenseAtCoord(ByVal pnt As Point) As Int64
        ' Searches top layer first, skipping covering features; the first non-covering feature
        ' containing the point gives its defensive value, and no hit gives 0. Errors for a single
        ' path are swallowed.
        For layer As Int32 = Me.Features.Count - 1 To 0 Step -1
            Dim thisFeature As Feature = CType(Me.Features(layer), Feature)
            '   loop through the graphpath of .paths() for each feature.
            For j As Int32 = 0 To thisFeature.graphPaths.Count - 1

                '   thisReg should be cleared after each pass
                Dim thisReg As New Region
                Try
                    thisReg.Intersect(thisFeature.graphPaths(j))
                    If thisReg.IsVisible(CType(pnt.X, Single), CType(pnt.Y, Single)) Then       '   if the selected path contains the coord of the click
                        If thisFeature.isCoveringTerrain Then
                            Continue For
                        Else
                            Return thisFeature.defensive
                        End If
                    End If
                Catch ex As System.Exception
                End Try
            Next
        Next
        Return 0
    End Function
    '
    '   Returns the defense value at a floating point coordinate
    '
    Public Function DefenseAtCoord(ByVal pntf As PointF) As Int64
        ' CType rounds half to even, so (2.5, 3.5) becomes (2, 4) before the integer lookup.
        Dim pnt As New Point(CType(pntf.X, Int32), CType(pntf.Y, Int32))
        Return Me.DefenseAtCoord(pnt)
    End Function


    '
    '
    '   Returns the LOSCost at pnt1
    '
    Public Function LOSCost(ByVal pnt1 As Point) As Single
        ' Points with X or Y at 0 or below, or beyond Width or Height, cost 10000, so the map edge
        ' at 0 is itself out of bounds. Otherwise the first covering feature's LOS and the topmost
        ' non-covering feature's LOS are added and divided by 100: covering 20 over base 30 gives
        ' 0.5. retVal starts at 1.0, so the product equals the sum.
        Dim TotalBaseCost As Single
        Dim retVal As Single = 1.0    '   Start with the base value
        Dim coveringLOSCost As Single                        '   Holds the LOS value for the covered terrain
        Dim foundCoveringTerrain As Boolean = False
        Dim baseTerrainFound As Boolean = False

        If pnt1.X <= 0 OrElse pnt1.Y <= 0 Then
            Return 10000
        End If
        If pnt1.X > Me.Width OrElse pnt1.Y > Me.Height Then
            Return 10000
        End If

        If Me.bFeatureregionsInitialized = False Then
            PopulateFeatureRegions()
            Me.bFeatureregionsInitialized = True
        End If
        '   Cycle through the features defined in FeatureReg, a class that combines .feature and a collection of .region
        For Each fReg As FeatureRegions In Me.FeatureRegs
            ' Exit For below leaves only the inner region loop. This check stops the outer feature
            ' loop once the base terrain is found.
            If baseTerrainFound Then Exit For
            For Each thisRegion As Drawing.Region In fReg
                If thisRegion.IsVisible(pnt1) Then
                    If fReg.ParentFeature.isCoveringTerrain Then
                        If foundCoveringTerrain Then
                            ' Continue For skips to the next region of this same feature, so only
                            ' the topmost covering LOS counts.
                            Continue For
                        Else
                            coveringLOSCost = fReg.ParentFeature.LOS
                            foundCoveringTerrain = True
                        End If
                    Else
                        TotalBaseCost = fReg.ParentFeature.LOS
                        baseTerrainFound = True
                        Exit For
                    End If
                End If
            Next
        Next

        retVal *= (TotalBaseCost + coveringLOSCost)

        Return retVal / 100
    End Function

    ''' <summary>
    ''' Sums single-point LOSCost along the same walk MovementFromAToBAllowed uses: steps of 3 via
    ''' SMVector.GeneratePtOnVector until within 5 truncated pixels of pnt2. pnt1 itself is not
    ''' sampled, and any step outside the map adds 10000. Math.Round rounds half to even, so steps
    ''' totalling 1.5 give 2 and 0.5 gives 0.
    ''' </summary>
    Public Function LOSCost(ByVal pnt1 As Point, ByVal pnt2 As Point) As Int64
        Dim total As Single = 0
        Dim location As New PointF(pnt1.X, pnt1.Y)
        Dim oVector As New SMVector
        Do While XYDistance(location.X, pnt2.X, location.Y, pnt2.Y) > 5                '   walks the line as MovementFromAToBAllowed does
            location = oVector.GeneratePtOnVector(location, New PointF(pnt2.X, pnt2.Y), 3)
            total += LOSCost(New Point(CType(location.X, Int32), CType(location.Y, Int32)))
        Loop
        Return CLng(Math.Round(total))
    End Function


    '
    '   Define classes of movement, and as a banana split, materials used to construct highway bridges
    '
    '
    Public Sub DefineDefaults()

        '   Movement classes define terrain or obstacles that can obscure and impede movement
        MoveClassLookup(0) = "Open"
        ' The index here is the value stored in Feature.moveClass and the first index of
        ' MovementValues. MoveClassAtCoord falls back to 0 when nothing is hit.
        MoveClassLookup(1) = "Elevation"
        MoveClassLookup(2) = "Rough"
        MoveClassLookup(3) = "Difficult Elevation"
        MoveClassLookup(4) = "Dense"
        MoveClassLookup(5) = "Difficult"
        MoveClassLookup(6) = "Dangerous"
        MoveClassLookup(7) = "Shallow Water"
        MoveClassLookup(8) = "Water"
        MoveClassLookup(9) = "Deep Water"

        '   Movement types define different ways that units or individuals can navigate the map
        MoveTypeLookup(0) = "Infantry"
        ' The index here is the movement type: the second index of MovementValues and bit n, value
        ' 2 to the n, in the movement masks. Sea, type 10, is therefore 1024.
        MoveTypeLookup(1) = "Mechanized"
        MoveTypeLookup(2) = "Fast"
        MoveTypeLookup(3) = "Mounted"
        MoveTypeLookup(4) = "Skimmer"
        MoveTypeLookup(5) = "Wheeled"
        MoveTypeLookup(6) = "Tracked"
        MoveTypeLookup(7) = "Heavy"
        MoveTypeLookup(8) = "Mixed"
        MoveTypeLookup(9) = "Riverine"
        MoveTypeLookup(10) = "Sea"

        '   Movement cost multiplier for crossing the terrain defined by a movement class listed as the columns (0-9)  using the movement type defined in the rows (0-10):  Infantry through Sea
        MovementValues(0, 0) = 0
        ' Entries are percentages. MovementCost cuts the remaining movement by the entry, and
        ' MoveClassLOSAndDefenseAtCoord returns it divided by 100. Open ground costs nothing for
        ' types 0 to 8 and holds IMPASSABLEVALUE for Riverine and Sea.
        MovementValues(0, 1) = 0
        MovementValues(0, 2) = 0
        MovementValues(0, 3) = 0
        MovementValues(0, 4) = 0
        MovementValues(0, 5) = 0
        MovementValues(0, 6) = 0
        MovementValues(0, 7) = 0
        MovementValues(0, 8) = 0
        MovementValues(0, 9) = IMPASSABLEVALUE
        MovementValues(0, 10) = IMPASSABLEVALUE

        ' Example: Elevation for Infantry holds 30, so 100 points become 70 in the second step of
        ' MovementCost.
        MovementValues(1, 0) = 30
        MovementValues(1, 1) = 40
        MovementValues(1, 2) = 0
        MovementValues(1, 3) = 40
        MovementValues(1, 4) = 20
        MovementValues(1, 5) = 50
        MovementValues(1, 6) = 40
        MovementValues(1, 7) = 60
        MovementValues(1, 8) = 10
        MovementValues(1, 9) = IMPASSABLEVALUE        'Impassible
        MovementValues(1, 10) = IMPASSABLEVALUE

        MovementValues(2, 0) = 20
        MovementValues(2, 1) = 30
        MovementValues(2, 2) = 30
        MovementValues(2, 3) = 30
        MovementValues(2, 4) = 0
        MovementValues(2, 5) = 40
        MovementValues(2, 6) = 10
        MovementValues(2, 7) = 10
        MovementValues(2, 8) = 40
        MovementValues(2, 9) = IMPASSABLEVALUE        'Impassible
        MovementValues(2, 10) = IMPASSABLEVALUE

        MovementValues(3, 0) = 50
        MovementValues(3, 1) = 60
        MovementValues(3, 2) = 80
        MovementValues(3, 3) = 60
        MovementValues(3, 4) = 40
        MovementValues(3, 5) = 70
        MovementValues(3, 6) = 60
        MovementValues(3, 7) = 80
        MovementValues(3, 8) = 80
        MovementValues(3, 9) = IMPASSABLEVALUE        'Impassible
        MovementValues(3, 10) = IMPASSABLEVALUE

        MovementValues(4, 0) = 20
        MovementValues(4, 1) = 50
        MovementValues(4, 2) = 50
        MovementValues(4, 3) = 40
        MovementValues(4, 4) = 60
        MovementValues(4, 5) = 50
        MovementValues(4, 6) = 50
        MovementValues(4, 7) = 80
        MovementValues(4, 8) = 80
        MovementValues(4, 9) = IMPASSABLEVALUE        'Impassible 
        MovementValues(4, 10) = IMPASSABLEVALUE

        MovementValues(5, 0) = 40
        MovementValues(5, 1) = 50
        MovementValues(5, 2) = 60
        MovementValues(5, 3) = 50
        MovementValues(5, 4) = 30
        MovementValues(5, 5) = 50
        MovementValues(5, 6) = 30
        MovementValues(5, 7) = 30
        MovementValues(5, 8) = 60
        MovementValues(5, 9) = IMPASSABLEVALUE        'Impassible
        MovementValues(5, 10) = IMPASSABLEVALUE

        MovementValues(6, 0) = 80
        MovementValues(6, 1) = 80
        MovementValues(6, 2) = 80
        MovementValues(6, 3) = 80
        MovementValues(6, 4) = 80
        MovementValues(6, 5) = 80
        MovementValues(6, 6) = 80
        MovementValues(6, 7) = 80
        MovementValues(6, 8) = 80
        MovementValues(6, 9) = IMPASSABLEVALUE        'Impassible
        MovementValues(6, 10) = IMPASSABLEVALUE

        ' Shallow Water lets Riverine and Skimmer pass at 0, while Sea holds IMPASSABLEVALUE.
        MovementValues(7, 0) = 60
        MovementValues(7, 1) = 40
        MovementValues(7, 2) = 40
        MovementValues(7, 3) = 50
        MovementValues(7, 4) = 0
        MovementValues(7, 5) = 50
        MovementValues(7, 6) = 40
        MovementValues(7, 7) = 20
        MovementValues(7, 8) = 60
        MovementValues(7, 9) = 0
        MovementValues(7, 10) = IMPASSABLEVALUE

        ' Water holds IMPASSABLEVALUE for most types; only Skimmer, Heavy, Riverine and Sea may
        ' cross.
        MovementValues(8, 0) = IMPASSABLEVALUE
        MovementValues(8, 1) = IMPASSABLEVALUE
        MovementValues(8, 2) = IMPASSABLEVALUE
        MovementValues(8, 3) = IMPASSABLEVALUE
        MovementValues(8, 4) = 0
        MovementValues(8, 5) = IMPASSABLEVALUE
        MovementValues(8, 6) = IMPASSABLEVALUE
        MovementValues(8, 7) = 50
        MovementValues(8, 8) = IMPASSABLEVALUE
        MovementValues(8, 9) = 50
        MovementValues(8, 10) = 40

        ' Deep Water holds IMPASSABLEVALUE for every type except Sea.
        MovementValues(9, 0) = IMPASSABLEVALUE        'Impassible
        MovementValues(9, 1) = IMPASSABLEVALUE        'Impassible
        MovementValues(9, 2) = IMPASSABLEVALUE        'Impassible
        MovementValues(9, 3) = IMPASSABLEVALUE        'Impassible
        MovementValues(9, 4) = IMPASSABLEVALUE        'Impassible
        MovementValues(9, 5) = IMPASSABLEVALUE        'Impassible
        MovementValues(9, 6) = IMPASSABLEVALUE        'Impassible
        MovementValues(9, 7) = IMPASSABLEVALUE        'Impassible
        MovementValues(9, 8) = IMPASSABLEVALUE        'Impassible
        MovementValues(9, 9) = IMPASSABLEVALUE        'Impassible
        MovementValues(9, 10) = 0

        '   Variables define the terrain class that used to define a tile of bridge material on a bridge
        '   0 = open      'passable
        '   1 = Elevation  'passable
        '   2 = Rough       'passable
        '   3 = Difficult elevation   passable
        '   4 = Dense         non bridgeable
        '   5 = Difficult    'passable
        '   6 = Dangerous     non bridgeable
        '   7 = Shallow water    'no bridge
        '   8 = Water
        '   9 = Deep water    'no bridge 
        ReDim BridgeMoveAllowances(3, 10)

        '   Movement allowances for range of movement types on concrete ?
        BridgeMoveAllowances(0, 0) = 1
        ' After the re-dimension above, the table has four rows, 0 to 3, and the second index is
        ' the movement type 0 to 10. Entries here are 0 or 1, and row 3 holds 1 for every type.
        BridgeMoveAllowances(0, 1) = 0
        BridgeMoveAllowances(0, 2) = 0
        BridgeMoveAllowances(0, 3) = 1
        BridgeMoveAllowances(0, 4) = 1
        BridgeMoveAllowances(0, 5) = 1 'passable
        BridgeMoveAllowances(0, 6) = 0
        BridgeMoveAllowances(0, 7) = 0
        BridgeMoveAllowances(0, 8) = 0
        BridgeMoveAllowances(0, 9) = 0
        BridgeMoveAllowances(0, 10) = 0

        BridgeMoveAllowances(1, 0) = 1
        BridgeMoveAllowances(1, 1) = 1
        BridgeMoveAllowances(1, 2) = 1
        BridgeMoveAllowances(1, 3) = 1
        BridgeMoveAllowances(1, 4) = 1
        BridgeMoveAllowances(1, 5) = 1
        BridgeMoveAllowances(1, 6) = 1
        BridgeMoveAllowances(1, 7) = 0
        BridgeMoveAllowances(1, 8) = 1
        BridgeMoveAllowances(1, 9) = 0
        BridgeMoveAllowances(1, 10) = 0

        BridgeMoveAllowances(2, 0) = 1
        BridgeMoveAllowances(2, 1) = 1
        BridgeMoveAllowances(2, 2) = 1
        BridgeMoveAllowances(2, 3) = 1
        BridgeMoveAllowances(2, 4) = 1
        BridgeMoveAllowances(2, 5) = 1
        BridgeMoveAllowances(2, 6) = 1
        BridgeMoveAllowances(2, 7) = 0
        BridgeMoveAllowances(2, 8) = 1
        BridgeMoveAllowances(2, 9) = 1
        BridgeMoveAllowances(2, 10) = 0

        BridgeMoveAllowances(3, 0) = 1
        BridgeMoveAllowances(3, 1) = 1
        BridgeMoveAllowances(3, 2) = 1
        BridgeMoveAllowances(3, 3) = 1
        BridgeMoveAllowances(3, 4) = 1
        BridgeMoveAllowances(3, 5) = 1
        BridgeMoveAllowances(3, 6) = 1
        BridgeMoveAllowances(3, 7) = 1
        BridgeMoveAllowances(3, 8) = 1
        BridgeMoveAllowances(3, 9) = 1
        BridgeMoveAllowances(3, 10) = 1

    End Sub

    ''' <summary>
    ''' Hands the live Features list to the ZOrderFeature form. Render and every lookup depend on
    ''' list order, so any change the form makes there changes layering. The cached FeatureRegs used
    ''' by MoveClassAtCoord and LOSCost is not rebuilt.
    ''' </summary>
    Public Sub ZOrderFeatures()
        Dim zf As New ZOrderFeature
        zf.ShowForm(Me.Features)
        zf.Dispose()
    End Sub


    ''' <summary>
    ''' Arguments go as both x values, then both y values, unlike point order. Int floors the
    ''' non-negative root, so (0, 0) to (3, 4) gives 5, and (0, 0) to (4, 4), about 5.66, also gives
    ''' 5.
    ''' </summary>
    Public Function XYDistance(ByVal X1 As Single, ByVal X2 As Single, ByVal Y1 As Single, ByVal Y2 As Single) As Int32
        Dim distance As Int32 = Int(Math.Abs(Math.Sqrt((((X1 - X2) * (X1 - X2)) + ((Y1 - Y2) * (Y1 - Y2))))))
        Return distance
    End Function

End Class
