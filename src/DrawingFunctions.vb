''' <summary>
''' Geometry helpers for hit-testing a point against a line segment. DistPointToLine finds the
''' perpendicular distance from a 3D point to the infinite line through a start point along a
''' direction vector, using the projection onto that vector. It also reports through its ByRef flag
''' whether the point falls outside the segment's span. IsPtWithinRange does that span test on
''' integer-rounded 2D coordinates, so Z plays no part in the flag.
''' </summary>
Public Module DrawingFunctions

    Public Function DistPointToLine(ByVal hitPtx As Single, ByVal hitPty As Single, ByVal hitPtz As Single, ByVal TLX1 As Single, ByVal TLY1 As Single, ByVal TLZ1 As Single, ByVal vecXTarg As Single, ByVal vecYTarg As Single, ByVal vecZTarg As Single, ByRef blnOutOfRange As Boolean) As Single

        Dim dotProduct, cosAngle As Single
        Dim projLength As Double
        Dim dx, unitHitX, dy, unitHitY, dz, unitHitZ, hitLength, hitLengthSq, vecLength, slope, perpSlope As Single
        Dim ptHit As Point
        Dim ptLineEnd, ptLineStart As Point

        ' Only X and Y are rounded into Points for the span test, while the distance uses the
        ' unrounded Single values.
        ptHit.X = CInt(hitPtx)
        ptHit.Y = CInt(hitPty)
        ptLineStart.X = CInt(TLX1)
        ptLineStart.Y = CInt(TLY1)

        Dim endX As Single = TLX1 + vecXTarg
        Dim endY As Single = TLY1 + vecYTarg
        Dim endZ As Single = TLZ1 + vecZTarg

        ptLineEnd.X = CInt(endX)
        ptLineEnd.Y = CInt(endY)

        dx = hitPtx - TLX1
        dy = hitPty - TLY1
        dz = hitPtz - TLZ1

        slope = vecXTarg / vecYTarg
        If slope <> 0 Then
            perpSlope = -(1 / slope)
        End If

        hitLength = CSng(Math.Sqrt(dx * dx + dy * dy + dz * dz))
        unitHitX = dx / hitLength
        unitHitY = dy / hitLength
        unitHitZ = dz / hitLength

        hitLengthSq = dx * dx + dy * dy + dz * dz

        dotProduct = dx * vecXTarg + dy * vecYTarg + dz * vecZTarg

        vecLength = CSng(Math.Sqrt(vecXTarg * vecXTarg + vecYTarg * vecYTarg + vecZTarg * vecZTarg))
        Dim unitVecX As Single = vecXTarg / vecLength
        Dim unitVecY As Single = vecYTarg / vecLength
        Dim unitVecZ As Single = vecZTarg / vecLength

        cosAngle = unitHitX * unitVecX + unitHitY * unitVecY + unitHitZ * unitVecZ

        ' The flag does not affect the distance, so callers get a distance even for points beyond
        ' the segment ends.
        If IsPtWithinRange(ptHit, ptLineStart, ptLineEnd) Then
            blnOutOfRange = False
        Else
            blnOutOfRange = True
        End If

        projLength = dotProduct / vecLength

        ' By Pythagoras, the squared distance is the hit vector's squared length minus its squared
        ' projection. Example: start (0,0,0), vector (0,10,0) and hit (4,3,0) give hitLengthSq 25,
        ' dotProduct 30, vecLength 10 and projLength 3, so the result is sqrt(25 - 9) = 4.
        Return CSng(Math.Sqrt(hitLengthSq - CSng(projLength) ^ 2))

    End Function

    ''' <summary>
    ''' Returns True when ptHit lies strictly between the two lines perpendicular to the segment
    ''' through its endpoints. A point exactly on either boundary gives False, and so does every
    ''' point when both ends coincide.
    ''' </summary>
    Friend Function IsPtWithinRange(ByVal ptHit As Point, ByVal ptLSt As Point, ByVal ptLEnd As Point) As Boolean

        If ptLEnd.Y - ptLSt.Y <> 0 Then
            Dim slope, perpSlope, yAtEnd, yAtStart As Single
            Dim deltaX As Integer = ptLEnd.X - ptLSt.X

            ' A vertical segment has horizontal perpendiculars, so only Y is compared.
            If deltaX = 0 Then
                perpSlope = 0
                If ptLEnd.Y > ptLSt.Y Then
                    If ptHit.Y > ptLSt.Y And ptHit.Y < ptLEnd.Y Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    If ptHit.Y > ptLEnd.Y And ptHit.Y < ptLSt.Y Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            ElseIf deltaX > 0 Then
                slope = CSng((ptLEnd.Y - ptLSt.Y) / (ptLEnd.X - ptLSt.X))
                perpSlope = -(1 / slope)
                ' Each perpendicular is evaluated at the hit point's X, and the hit is inside when
                ' its Y lies between the two results. Example: start (0,0), end (4,4) and
                ' perpSlope -1 with hit (2,2) give yAtStart -2 and yAtEnd 6, so True. Hit (5,5)
                ' gives -5 and 3, so False.
                yAtStart = perpSlope * ptHit.X - perpSlope * ptLSt.X + ptLSt.Y
                yAtEnd = perpSlope * ptHit.X - perpSlope * ptLEnd.X + ptLEnd.Y
                If yAtStart > yAtEnd Then
                    If ptHit.Y > yAtEnd And ptHit.Y < yAtStart Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    If ptHit.Y > yAtStart And ptHit.Y < yAtEnd Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            ElseIf deltaX < 0 Then
                slope = CSng((ptLEnd.Y - ptLSt.Y) / (ptLEnd.X - ptLSt.X))
                perpSlope = -(1 / slope)
                yAtStart = perpSlope * ptHit.X - perpSlope * ptLSt.X + ptLSt.Y
                yAtEnd = perpSlope * ptHit.X - perpSlope * ptLEnd.X + ptLEnd.Y
                If yAtStart > yAtEnd Then
                    If ptHit.Y > yAtEnd And ptHit.Y < yAtStart Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    If ptHit.Y > yAtStart And ptHit.Y < yAtEnd Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        Else
            ' A horizontal segment has vertical perpendiculars, so only X is compared, whichever
            ' end is larger.
            If ptLSt.X > ptLEnd.X Then
                If ptHit.X > ptLEnd.X And ptHit.X < ptLSt.X Then
                    Return True
                Else
                    Return False
                End If
            Else
                If ptHit.X > ptLSt.X And ptHit.X < ptLEnd.X Then
                    Return True
                Else
                    Return False
                End If
            End If
        End If

    End Function

End Module
