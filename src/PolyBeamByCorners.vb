' Turns an ordered list of corner points into an Advance Steel rail, either as one PolyBeam or as
' separate straight beams joined by corner fittings and welds. Points are added first. The OffSet
' setter may then shift them sideways. InitialiseGeometry then builds the point and vertex arrays
' that every Create overload reads, so it must run before any Create. With a positive bend radius
' each inner corner becomes two tangent points and an arc vertex. The per-corner shortening list
' can replace the computed tangent distances, and it also supplies the leg names for fittings.
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling

Public Class PolyBeamByCorners
    ''' <summary>
    ''' Corner points in path order. The OffSet setter rewrites them in place, and the third Create
    ''' reads them back as the corner positions.
    ''' </summary>
    Private m_lstOffsetCornerPoints As New List(Of Point3d)
    ''' <summary>
    ''' Entry k belongs to the inner corner at point k+1. InitialiseGeometry reads it when
    ''' m_bCornerShortening is set, and the fitting step of the third Create always reads it for the
    ''' leg name.
    ''' </summary>
    Private m_lstCornerShortening As New List(Of CornerShorteningValues)

    Private m_sProfileName As String
    Private m_sClassName As String
    Private m_sSectionName As String
    Private m_sMaterial As String
    Private m_dBendRadius As Double
    Private m_dOffSet As Double
    Private m_bCornerShortening As Boolean = False

    ''' <summary>
    ''' Set by InitialiseGeometry once at least one point was written; the first two Create
    ''' overloads do nothing while it is False.
    ''' </summary>
    Private m_bFoundPoints As Boolean = False
    Private m_arrMyPoints() As Point3d
    ''' <summary>
    ''' Parallel to m_arrMyPoints. Only the slot at the first tangent point of each bend gets its
    ''' own VertexInfo; the rest keep the value from the initial fill.
    ''' </summary>
    Private m_arrMyVerts() As VertexInfo
    Private m_FeatureCount As Integer

    Private m_pStoredStartPoint As Point3d
    Private m_pStoredEndPoint As Point3d

    Public Sub New(ProfileHashName As String)
        m_sProfileName = ProfileHashName
        m_sClassName = Common.GetProfileClass(m_sProfileName)
        m_sSectionName = Common.GetProfileName(m_sProfileName)
    End Sub

    Public WriteOnly Property AddNextPoint As Point3d
        Set(value As Point3d)
            Me.m_lstOffsetCornerPoints.Add(value)
        End Set
    End Property

    Public WriteOnly Property AddPoints As List(Of Point3d)
        Set(value As List(Of Point3d))
            Me.m_lstOffsetCornerPoints.AddRange(value)
        End Set
    End Property

    Public ReadOnly Property PointCount As Integer
        Get
            Return Me.m_lstOffsetCornerPoints.Count
        End Get
    End Property

    Public WriteOnly Property BendRadius As Double
        Set(value As Double)
            Me.m_dBendRadius = value
        End Set
    End Property


    Public WriteOnly Property Material As String
        Set(value As String)
            Me.m_sMaterial = value
        End Set
    End Property

    Public WriteOnly Property CornerShortening As Boolean
        Set(value As Boolean)
            Me.m_bCornerShortening = value
        End Set
    End Property
    Public WriteOnly Property AddCornerShortenings As List(Of CornerShorteningValues)
        Set(value As List(Of CornerShorteningValues))
            Me.m_lstCornerShortening.AddRange(value)
        End Set
    End Property


    ''' <summary>
    ''' Index -1, or any index at or past the end, appends a new entry; a smaller index overwrites
    ''' both values of that entry. With two entries, index 1 edits the second, while index 5 adds a
    ''' third entry, not a sixth.
    ''' </summary>
    Public Sub CornerShorteningAtIndex(ShorteningValue1 As Double, ShorteningValue2 As Double, Optional Index As Integer = -1)
        Select Case Index
            Case -1
                Dim Shortening As New CornerShorteningValues(ShorteningValue1, ShorteningValue2)
                Me.m_lstCornerShortening.Add(Shortening)
            Case Else
                If Index < Me.m_lstCornerShortening.Count Then
                    Me.m_lstCornerShortening.Item(Index).ShorteningValuePrevious = ShorteningValue1
                    Me.m_lstCornerShortening.Item(Index).ShorteningValueNext = ShorteningValue2
                Else
                    Dim Shortening As New CornerShorteningValues(ShorteningValue1, ShorteningValue2)
                    Me.m_lstCornerShortening.Add(Shortening)
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Moves every corner point sideways, perpendicular to its segment in plan. The side vector is
    ''' segment × Z, so for a segment along +X it is −Y, to the right seen from above. Points added
    ''' after this setter runs are not offset, and setting it again shifts the already shifted
    ''' points.
    ''' </summary>
    Public WriteOnly Property OffSet As Double
        Set(value As Double)
            Me.m_dOffSet = value
            Dim lstExtendedLines As New List(Of LineSeg3d)
            For i = 0 To Me.m_lstOffsetCornerPoints.Count - 2
                ' Both points are still unshifted here, because iteration i−1 only replaced point
                ' i−1, so the direction is always that of the original segment.
                Dim vctOffSet As Vector3d = Me.m_lstOffsetCornerPoints.Item(i + 1).Subtract(Me.m_lstOffsetCornerPoints.Item(i))
                Dim vctParallel As Vector3d = vctOffSet.CrossProduct(Vector3d.kZAxis)

                ' Each offset line is stretched 1000 past both ends so that neighbouring lines can
                ' still cross where the shifted segments themselves fall short of each other.
                Dim ptStartLine As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(Me.m_lstOffsetCornerPoints.Item(i), vctParallel, Me.m_dOffSet), vctOffSet, -1000)
                Dim ptEndLine As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(Me.m_lstOffsetCornerPoints.Item(i + 1), vctParallel, Me.m_dOffSet), vctOffSet, 1000)
                Dim lnSeg As New LineSeg3d(ptStartLine, ptEndLine)
                lstExtendedLines.Add(lnSeg)

                ' Select Case takes the first matching case, so with two points i = 0 lands in
                ' Case 0, which is why that case also shifts the end point.
                Select Case i
                    Case 0  'first point, and the end point of a two-point path
                        Me.m_lstOffsetCornerPoints.Item(i) = (GeometryFunctions.GetPointInDirection(Me.m_lstOffsetCornerPoints.Item(i), vctParallel, Me.m_dOffSet))
                        If i = Me.m_lstOffsetCornerPoints.Count - 2 Then Me.m_lstOffsetCornerPoints.Item(i + 1) = (GeometryFunctions.GetPointInDirection(Me.m_lstOffsetCornerPoints.Item(i + 1), vctParallel, Me.m_dOffSet))
                    Case Me.m_lstOffsetCornerPoints.Count - 2   'end point
                        Dim lstCommonPoints() As Point3d = Nothing
                        ' The new corner i is where the previous offset line meets this one,
                        ' keeping the rail the same distance from both legs. If the lines do not
                        ' meet in exactly one point, as for collinear legs, corner i stays
                        ' unshifted.
                        If lstExtendedLines.Item(lstExtendedLines.Count - 2).IntersectWith(lstExtendedLines.Item(lstExtendedLines.Count - 1), lstCommonPoints, New Tol(0.0001, 0.0001)) Then
                            If lstCommonPoints.Count = 1 Then
                                Me.m_lstOffsetCornerPoints.Item(i) = lstCommonPoints(0)
                            End If
                        End If
                        ' The last point has no following segment, so it is moved sideways like
                        ' the first.
                        Me.m_lstOffsetCornerPoints.Item(i + 1) = (GeometryFunctions.GetPointInDirection(Me.m_lstOffsetCornerPoints.Item(i + 1), vctParallel, Me.m_dOffSet))
                    Case Else   'misc point
                        Dim lstCommonPoints() As Point3d = Nothing
                        If lstExtendedLines.Item(lstExtendedLines.Count - 2).IntersectWith(lstExtendedLines.Item(lstExtendedLines.Count - 1), lstCommonPoints, New Tol(0.0001, 0.0001)) Then
                            If lstCommonPoints.Count = 1 Then
                                Me.m_lstOffsetCornerPoints.Item(i) = lstCommonPoints(0)
                            End If
                        End If
                End Select
            Next
        End Set
    End Property

    ''' <summary>
    ''' Returns the list itself, not a copy, so changes made by the caller alter the points this
    ''' object uses.
    ''' </summary>
    Public ReadOnly Property PointsOffset As List(Of Point3d)
        Get
            Return Me.m_lstOffsetCornerPoints
        End Get
    End Property

    ''' <summary>
    ''' Must run after the points, offset, radius and shortenings are set, because Create reads only
    ''' the arrays filled here.
    ''' </summary>
    Public Sub InitialiseGeometry()
        Dim LoopCount As Integer = 0
        Dim iCount As Integer = 0
        Dim PointCount As Integer = Me.m_lstOffsetCornerPoints.Count

        Select Case PointCount
            Case 2
                Me.m_arrMyPoints = Enumerable.Repeat(New Point3d, Me.m_lstOffsetCornerPoints.Count).ToArray
                Me.m_arrMyVerts = Enumerable.Repeat(New VertexInfo, Me.m_lstOffsetCornerPoints.Count).ToArray

                For Each pt As Point3d In Me.m_lstOffsetCornerPoints
                    Me.m_arrMyPoints(LoopCount) = pt
                    LoopCount += 1
                Next
            Case Is < 2
                Me.m_bFoundPoints = False
            Case Else
                ' Each inner corner yields two tangent points, plus the two ends: 5 corners give
                ' (5−2)·2+2 = 8 points.
                Dim PointsOutCount As Integer = (Me.m_lstOffsetCornerPoints.Count - 2) * 2 + 2


                Dim PrevPoint As Point3d = Nothing
                Dim VectorToPrevious As Vector3d = Nothing
                Dim VectorToNext As Vector3d = Nothing

                ' A zero or negative radius falls to the Else branch, which copies the corners
                ' unchanged with no arc vertices.
                If Me.m_dBendRadius > 0 Then
                    Me.m_arrMyPoints = Enumerable.Repeat(New Point3d, PointsOutCount).ToArray
                    Me.m_arrMyVerts = Enumerable.Repeat(New VertexInfo, PointsOutCount).ToArray

                    For Each pt As Point3d In Me.m_lstOffsetCornerPoints
                        Select Case iCount
                            Case 0
                                Me.m_arrMyPoints(LoopCount) = pt
                                LoopCount += 1
                            Case Me.m_lstOffsetCornerPoints.Count - 1
                                Me.m_arrMyPoints(LoopCount) = pt
                                LoopCount += 1
                            Case Else
                                PrevPoint = Me.m_lstOffsetCornerPoints.Item(iCount - 1)
                                Dim NextPoint As Point3d = Me.m_lstOffsetCornerPoints.Item(iCount + 1)
                                VectorToPrevious = PrevPoint.Subtract(pt)
                                VectorToNext = NextPoint.Subtract(pt)
                                ' Crossing the two legs gives the normal of the corner's plane.
                                ' Crossing the outgoing leg with that normal gives an in-plane
                                ' direction perpendicular to the outgoing leg, and its negation
                                ' points toward the inside of the bend.
                                Dim vcBiSectPlaneVert As Vector3d = VectorToNext.CrossProduct(VectorToPrevious)
                                Dim vcBiSectPlaneHorz As Vector3d = VectorToNext.CrossProduct(vcBiSectPlaneVert)

                                Dim dAngle As Double = VectorToPrevious.GetAngleTo(VectorToNext)
                                ' A fillet of radius R at corner angle θ touches each leg
                                ' R/tan(θ/2) from the corner. For 90° and R = 50, tan 45° = 1, so
                                ' each tangent point sits 50 away; for 120° it is 50/tan 60° ≈
                                ' 28.9.
                                Dim dShorteningDist1 As Double = Me.m_dBendRadius / Math.Tan(dAngle / 2)
                                Dim dShorteningDist2 As Double = Me.m_dBendRadius / Math.Tan(dAngle / 2)

                                ' Custom shortenings replace both tangent distances, but the arc
                                ' vertex still uses m_dBendRadius. The list needs an entry for
                                ' every inner corner, read as entry iCount−1.
                                If Me.m_bCornerShortening Then
                                    dShorteningDist1 = Me.m_lstCornerShortening.Item(iCount - 1).ShorteningValuePrevious
                                    dShorteningDist2 = Me.m_lstCornerShortening.Item(iCount - 1).ShorteningValueNext
                                End If

                                Me.m_arrMyPoints(LoopCount) = GeometryFunctions.GetPointInDirection(pt, VectorToPrevious, dShorteningDist1)
                                LoopCount += 1
                                Me.m_arrMyPoints(LoopCount) = GeometryFunctions.GetPointInDirection(pt, VectorToNext, dShorteningDist2)
                                ' The bend is stored at the index of the first tangent point. Its
                                ' centre is one radius from the second tangent point toward the
                                ' inside of the bend, and its axis lies along the corner normal.
                                Me.m_arrMyVerts(LoopCount - 1) = New VertexInfo(Me.m_dBendRadius, GeometryFunctions.GetPointInDirection(Me.m_arrMyPoints(LoopCount), vcBiSectPlaneHorz.Negate, Me.m_dBendRadius), vcBiSectPlaneVert)
                                LoopCount += 1
                        End Select
                        iCount += 1
                    Next
                Else
                    Me.m_arrMyPoints = Enumerable.Repeat(New Point3d, Me.m_lstOffsetCornerPoints.Count).ToArray
                    Me.m_arrMyVerts = Enumerable.Repeat(New VertexInfo, Me.m_lstOffsetCornerPoints.Count).ToArray

                    For Each pt As Point3d In Me.m_lstOffsetCornerPoints
                        Me.m_arrMyPoints(LoopCount) = pt
                        LoopCount += 1
                    Next
                End If
        End Select

        ' LoopCount stays 0 only for fewer than two points, the one case left with m_bFoundPoints
        ' False.
        If LoopCount > 0 Then Me.m_bFoundPoints = True
    End Sub

    ''' <summary>
    ''' Builds one PolyBeam along the prepared polyline, passing the Z axis, and writes it to the
    ''' database itself. Returns Nothing when InitialiseGeometry found no points.
    ''' </summary>
    Public Function Create() As PolyBeam
        Dim myPolyBeam As PolyBeam = Nothing
        If Me.m_bFoundPoints Then

            Dim PolyLine As Polyline3d = New Polyline3d(Me.m_arrMyPoints, Me.m_arrMyVerts, False, True)
            myPolyBeam = New PolyBeam(Me.m_sProfileName, PolyLine, Vector3d.kZAxis)
            If Not IsNothing(myPolyBeam) Then
                myPolyBeam.Role = c_RailFittings_Role
                myPolyBeam.RefAxis = CType(9, Beam.eRefAxis)
                myPolyBeam.Material = Me.m_sMaterial
                myPolyBeam.MainPartUsedForNumbering = 0
                myPolyBeam.SinglePartUsedForNumbering = 0
                myPolyBeam.MainPartUsedForBOM = 0
                myPolyBeam.SinglePartUsedForBOM = 0

                myPolyBeam.WriteToDb()
            End If
        End If
        Return myPolyBeam
    End Function

    ''' <summary>
    ''' Builds the same beam, but the role comes from the caller and recording goes through
    ''' FinalizeObjectAsCreatedObjectInformation with RoleNo. Returns that call's result, or False
    ''' when there were no points.
    ''' </summary>
    Public Function Create(ByRef arrCOI As List(Of ConstructionTypes.CreatedObjectInformation), ByRef CreatedPolyBeam As PolyBeam, Role As String, ByRef RoleNo As Integer) As Boolean
        Dim bNoAddErrors As Boolean = False
        If Me.m_bFoundPoints Then
            Dim PolyLine As Polyline3d = New Polyline3d(Me.m_arrMyPoints, Me.m_arrMyVerts, False, True)
            CreatedPolyBeam = New PolyBeam(Me.m_sProfileName, PolyLine, Vector3d.kZAxis)
            If Not IsNothing(CreatedPolyBeam) Then
                CreatedPolyBeam.Role = Role
                CreatedPolyBeam.RefAxis = CType(9, Beam.eRefAxis)
                CreatedPolyBeam.Material = Me.m_sMaterial

                bNoAddErrors = FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(CreatedPolyBeam, arrCOI, Role, RoleNo)
            End If
        End If
        Return bNoAddErrors
    End Function


    ''' <summary>
    ''' True unless the segment's end is farther from SP than its start. With SP at 0 on a line,
    ''' start 30 and end 100 give False. If overlapping shortenings put the end at 20 and the start
    ''' at 30, or both at one spot, the result is True.
    ''' </summary>
    Private Function IsNegativeSegment(SP As Point3d, SP_SegPt As Point3d, EP_SegPt As Point3d) As Boolean
        Dim bNegative As Boolean = True
        Dim d1 As Double = SP.DistanceTo(EP_SegPt)
        Dim d2 As Double = SP.DistanceTo(SP_SegPt)

        If d1 - d2 > 0 Then bNegative = False

        Return bNegative
    End Function

    ''' <summary>
    ''' Bookkeeping for one piece of the rail in the third Create: whether it was recorded, the
    ''' object, and where it is welded.
    ''' </summary>
    Private Structure CreatedRailSubPart
        Dim AddedToDB As Boolean
        Dim CreatedObj As FilerObject
        Dim WeldPoint As Point3d
    End Structure
    ''' <summary>
    ''' Builds the rail as separate straights between the point pairs (0,1), (2,3), and so on, with
    ''' a corner fitting between each two straights, so the point array must come in such pairs, as
    ''' the bend branch of InitialiseGeometry lays them out. With corners C0 to C3 the pairs are
    ''' C0–T1a, T1b–T2a and T2b–C3, and iVectCount is the corner where the current straight starts.
    ''' </summary>
    Public Function Create(ByRef arrCOI As List(Of ConstructionTypes.CreatedObjectInformation), ByRef CreatedElements As List(Of FilerObject), AngleBendNames As String, RailBendNames As String, HCBBendNames As String,
                           WeldType As Integer, WeldSize As Double, ByRef WeldNo As Integer, Role As String, ByRef RoleNo As Integer, ByRef FittingCounter As Integer) As Boolean
        Dim bNoAddErrors As Boolean = True

        Dim lstCreatedRailPart As New List(Of CreatedRailSubPart)
        Dim iVectCount As Integer = 0
        For i = 0 To Me.m_arrMyPoints.Count - 1 Step 2
            Dim CreatedSB As StraightBeam = Nothing
            Dim bSBCreated As Boolean = False

            CreatedSB = New StraightBeam(Me.m_sProfileName, Me.m_arrMyPoints(i), Me.m_arrMyPoints(i + 1), Vector3d.kZAxis)
            CreatedSB.RefAxis = CType(9, Beam.eRefAxis)
            CreatedSB.Material = Me.m_sMaterial

            'only create a segment in the point is not negative
            Dim sAddLegName As String
            ' A straight whose ends have crossed over is not recorded but still counts as created.
            ' It joins CreatedElements and its start corner still gets a fitting, but it is never
            ' welded.
            If Me.IsNegativeSegment(Me.m_lstOffsetCornerPoints.Item(iVectCount), Me.m_arrMyPoints(i), Me.m_arrMyPoints(i + 1)) = False Then

                bSBCreated = FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(CreatedSB, arrCOI, Role, RoleNo)
                Dim RailPart As CreatedRailSubPart
                RailPart.AddedToDB = True
                RailPart.CreatedObj = CreatedSB
                RailPart.WeldPoint = CreatedSB.GetPointAtEnd
                lstCreatedRailPart.Add(RailPart)
            Else
                bSBCreated = True
                Dim RailPart As CreatedRailSubPart
                RailPart.AddedToDB = False
                RailPart.CreatedObj = CreatedSB
                RailPart.WeldPoint = CreatedSB.GetPointAtEnd
                lstCreatedRailPart.Add(RailPart)
            End If

            sAddLegName = ""


            ' A straight whose recording failed skips both CreatedElements and the fitting at its
            ' start corner.
            If bSBCreated Then
                CreatedElements.Add(CreatedSB)

                'create the corner if the two vector connect to a segment
                If iVectCount > 0 Then
                    Dim CreatedFitting As SpecialPart = Nothing

                    ' m_arrMyPoints(i−1) ends the previous straight and m_arrMyPoints(i) starts
                    ' this one; both are tangent points of corner iVectCount.
                    Dim vctBruce1 As Vector3d = GeometryFunctions.GetVectorInverse(GeometryFunctions.GetVectorBetweenPoints(Me.m_arrMyPoints(i), Me.m_lstOffsetCornerPoints.Item(iVectCount)), False)
                    Dim vctBruce2 As Vector3d = GeometryFunctions.GetVectorInverse(GeometryFunctions.GetVectorBetweenPoints(Me.m_arrMyPoints(i - 1), Me.m_lstOffsetCornerPoints.Item(iVectCount)), False)

                    ' An entry is needed for this corner even when CornerShortening is off,
                    ' because its LegName fills %LENGTH.
                    Dim cnrShortening As CornerShorteningValues = Me.m_lstCornerShortening.Item(iVectCount - 1)

                    ' Perpendicular legs choose RailBendNames; any other angle chooses
                    ' AngleBendNames.
                    Dim bPosOnPipe As Boolean = vctBruce1.IsPerpendicularTo(vctBruce2, New Tol(0.0001, 0.0001))

                    Dim MatrixA As New Matrix3d

                    Dim ptCorner As Point3d = New Point3d(Me.m_lstOffsetCornerPoints.Item(iVectCount))

                    Dim vctPtBruce As Point3d = GeometryFunctions.GetMidPointBetween(Me.m_arrMyPoints(i), Me.m_arrMyPoints(i - 1))

                    'vector between the two backing lines so that its always on the centre of the two
                    Dim vectSeg As Vector3d = GeometryFunctions.GetVectorBetweenPoints(vctPtBruce, ptCorner)

                    Dim MatrixX As New Vector3d(vectSeg)
                    ' This sets the fitting's frame. MatrixZ runs along the chord from the
                    ' previous tangent point to the next. vctWebNormal (chord × bisector) is
                    ' normal to the corner's plane. MatrixY comes from the chord crossed with that
                    ' normal.
                    Dim MatrixZ As Vector3d = GeometryFunctions.GetVectorBetweenPoints(Me.m_arrMyPoints(i - 1), Me.m_arrMyPoints(i))
                    Dim vctWebNormal As Vector3d = MatrixZ.CrossProduct(vectSeg)
                    Dim MatrixY As Vector3d = GeometryFunctions.GetVectorInverse(MatrixZ.CrossProduct(vctWebNormal), False)

                    Dim ptProjected As Point3d = Me.m_arrMyPoints(i - 1).OrthoProject(New Plane(ptCorner, MatrixZ))

                    ' Take a 90° corner at the origin with tangent points (50,0) and (0,50). The
                    ' midpoint is (25,25) and dSeg1 = dSeg2 ≈ 35.36. The previous point projects
                    ' onto the plane through the corner, normal to the chord, at (25,25), so dSeg3
                    ' ≈ 35.36 and dSeg4 ≈ 35.36.
                    Dim dSeg1 As Double = vctPtBruce.DistanceTo(Me.m_arrMyPoints(i - 1))
                    Dim dSeg2 As Double = vctPtBruce.DistanceTo(Me.m_arrMyPoints(i))
                    Dim dSeg3 As Double = Me.m_arrMyPoints(i - 1).DistanceTo(ptProjected)
                    Dim dSeg4 As Double = ptProjected.DistanceTo(ptCorner)

                    Dim RailPart As CreatedRailSubPart

                    If bPosOnPipe = False Then
                        Dim dAngle As Double = vctBruce1.GetAngleTo(vctBruce2) 'calculates the angle between the two vectors

                        ' %ANGLE gets the angle in degrees rounded to one place, so 134.96°
                        ' becomes 135.
                        sAddLegName = AngleBendNames
                        sAddLegName = sAddLegName.Replace("%LENGTH", cnrShortening.LegName)
                        sAddLegName = sAddLegName.Replace("%ANGLE", Math.Round(GeometryFunctions.ToDegrees(dAngle), 1).ToString)
                    ElseIf bPosOnPipe = bNoAddErrors Then
                        sAddLegName = RailBendNames
                        sAddLegName = sAddLegName.Replace("%LENGTH", cnrShortening.LegName)
                        sAddLegName = sAddLegName.Replace("%ANGLE", "")
                    End If

                    CreatedFitting = NorvolioSTDComponents.CreateRBAtPoint(vctPtBruce, Me.m_sProfileName, MatrixZ, MatrixY, vctWebNormal, dSeg1, dSeg2, dSeg3, dSeg4, Me.m_dBendRadius, Norvolio_Enums.mwBendType.mwBendCorner, sAddLegName, Me.m_sMaterial)

                    ' The fitting is added to CreatedElements, and welded, only when recording
                    ' succeeds. Like each straight it is welded at its own end, where the
                    ' straight after it starts.
                    RailPart.AddedToDB = FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(CreatedFitting, arrCOI, c_RailFittings_Role, FittingCounter)
                    If RailPart.AddedToDB Then CreatedElements.Add(CreatedFitting)

                    RailPart.CreatedObj = CreatedFitting
                    RailPart.WeldPoint = Me.m_arrMyPoints(i)
                    lstCreatedRailPart.Add(RailPart)
                End If
            End If
            iVectCount += 1
        Next

        ' Every recorded part is welded to the first recorded one at its own weld point. Parts not
        ' recorded are skipped, so with none recorded no weld is made.
        Dim q As IEnumerable(Of CreatedRailSubPart) = From X As CreatedRailSubPart In lstCreatedRailPart Where X.AddedToDB

        Dim FirstCreatedObject As CreatedRailSubPart = q.FirstOrDefault
        If IsNothing(FirstCreatedObject) = False Then
            For i1 As Integer = 0 To lstCreatedRailPart.Count - 1
                Dim TempCrSubPart As CreatedRailSubPart = lstCreatedRailPart.Item(i1)
                If TempCrSubPart.AddedToDB Then
                    Common.CreateWeldAt(arrCOI, WeldType, WeldSize, TempCrSubPart.CreatedObj, FirstCreatedObject.CreatedObj, TempCrSubPart.WeldPoint, Vector3d.kXAxis, Vector3d.kYAxis, WeldNo)

                End If
            Next
        End If
        ' Counts the whole CreatedElements list, so it only matches when the list starts empty.
        ' Six points give three straights and two fittings: 5 = 6 − 1.
        Return CreatedElements.Count = (Me.m_arrMyPoints.Count - 1)
    End Function
End Class
