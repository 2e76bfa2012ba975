' Lays out construction points for bends and places bend blocks as Advance Steel special parts.
' The point functions step from a start point by given lengths along the world axes or a
' direction. Each Create...AtPoint function builds a new block database through CreateBendBase
' only when no block of that name exists, and otherwise reuses the stored block id. The two
' private helpers then set the part's coordinate system, attach whichever source was produced, and
' fill in item number, material, scale, role and weight.
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Module NorvolioSTDComponents


    ''' <summary>
    ''' Three points in the XY plane: p0 is offset -LL along X from the origin, p1 is p0 moved LTL
    ''' along X and LTH along Y, and p2 is offset LR along X.
    ''' </summary>
    Public Function GetCornerBendPointsFromPoint(LL As Double, LR As Double, LTL As Double, LTH As Double) As List(Of Point3d)
        Dim RetCol As New List(Of Point3d)
        Dim PT1 As Point3d = GetPointInDirection(Point3d.kOrigin, Vector3d.kXAxis, -LL)
        RetCol.Add(PT1) 'p0
        Dim PT2 As Point3d = GetPointInDirection(GetPointInDirection(PT1, Vector3d.kXAxis, LTL), Vector3d.kYAxis, LTH)
        RetCol.Add(PT2) 'p1
        Dim PT3 As Point3d = GetPointInDirection(Point3d.kOrigin, Vector3d.kXAxis, LR)
        RetCol.Add(PT3) 'p2
        Return RetCol
    End Function
    ''' <summary>
    ''' PTb is StartingPoint moved LL along X and LR along Z, PTc drops VerticalOffset, and PTd
    ''' drops LTH more and steps LTL back along -X. The list is returned in reverse order, PTd first
    ''' and StartingPoint last; LR is a Z offset here, unlike in GetCornerBendPointsFromPoint.
    ''' </summary>
    Public Function GetACBPointsFromEnd(StartingPoint As Point3d, VerticalOffset As Double, LL As Double, LR As Double, LTL As Double, LTH As Double) As List(Of Point3d)
        Dim RetVal As New List(Of Point3d)
        Dim PTb As Point3d = GetPointInDirection(GetPointInDirection(StartingPoint, Vector3d.kXAxis, LL), Vector3d.kZAxis, LR)
        Dim PTc As Point3d = GetPointInDirection(PTb, GetVectorInverse(Vector3d.kZAxis), VerticalOffset)
        Dim PTd As Point3d = GetPointInDirection(GetPointInDirection(PTc, GetVectorInverse(Vector3d.kZAxis), LTH), GetVectorInverse(Vector3d.kXAxis), LTL)
        RetVal.Add(PTd)
        RetVal.Add(PTc)
        RetVal.Add(PTb)
        RetVal.Add(StartingPoint)
        Return RetVal
    End Function
    Public Function GetCBPointsFromEnd(StartingPoint As Point3d, Direction As Vector3d, VerticalOffset As Double, Optional UseRealWorld As Boolean = False) As List(Of Point3d)


        Dim RetPoints As New List(Of Point3d)
        Dim DistVTriangle As Double = 0
        Dim DistHTriangle As Double = 0
        Dim DirectionReference As Vector3d = Vector3d.kXAxis

        Direction.Normalize()

        ' Legs of 300 and 260 follow the X axis unless UseRealWorld is set. In that case they
        ' follow Direction and are stretched by 1/cos of its angle to the XY plane. At 30 degrees,
        ' cos is about 0.866, giving about 346.4 and 300.2, so PTA's offset grows from 40 to about
        ' 46.2.
        DistVTriangle = 300
        DistHTriangle = 260
        If UseRealWorld = True Then
           DirectionReference = Direction
            Dim angleToPlane As Double = Direction.GetAngleTo(Plane.kXYPlane)
            DistVTriangle = 300 / Math.Cos(angleToPlane)
            DistHTriangle = 260 / Math.Cos(angleToPlane)
        End If

        ' PTA sits VerticalOffset below StartingPoint and DistV-DistH along the reference; PTB
        ' adds DistH, and PTC climbs back up by VerticalOffset. Order returned: PTA, PTB, PTC,
        ' StartingPoint.
        Dim PTA As Point3d = GetPointInDirection(GetPointInDirection(StartingPoint, GetVectorInverse(Vector3d.kZAxis), VerticalOffset), DirectionReference, (DistVTriangle - DistHTriangle))
        RetPoints.Add(PTA)
        Dim PTB As Point3d = GetPointInDirection(PTA, DirectionReference, (DistHTriangle))
        RetPoints.Add(PTB)
        Dim PTC As Point3d = GetPointInDirection(PTB, Vector3d.kZAxis, VerticalOffset)
        RetPoints.Add(PTC)
        RetPoints.Add(StartingPoint)
        Return RetPoints
    End Function
    Public Function CreateRBAtPoint(InsertPoint As Point3d, ProfileName As String, XToInsertCnrToCnr As Vector3d, YToBendFromOrigin As Vector3d, ZVector As Vector3d, LengthPreviousLowerLeft As Double, LengthLowerRight As Double, LengthTriLower As Double, HeightTri As Double, BendRadius As Double, BendType As Norvolio_Enums.mwBendType, BlockName As String, Material As String) As Modelling.SpecialPart
        Dim BlockID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
        Dim AsDb As Autodesk.AdvanceSteel.DocumentManagement.OpenDatabase = Nothing
        ' CreateBendBase is keyed by BlockName, so an existing block of that name is reused and
        ' the profile, bend type and lengths given here are not applied to it.
        Dim oCreateBend As New CreateBendBase(BlockName)
        If Not (oCreateBend.BlockExist) Then
            oCreateBend(ProfileName) = BendType
            oCreateBend.SetBendSpecs(LengthPreviousLowerLeft, LengthLowerRight, LengthTriLower, HeightTri, BendRadius)
            AsDb = oCreateBend.CreateBendBlockDatabase()
        Else
            BlockID = oCreateBend.BlockID
        End If
        ' Exactly one of BlockID and AsDb is set. The callee chooses between them by
        ' BlockID.IsValid.
        Return CreateSpecialPartNew(BlockID, AsDb, BlockName, InsertPoint, XToInsertCnrToCnr, YToBendFromOrigin, ZVector, BlockName, Material)
    End Function
    Public Function CreateCBAtPoint(InsertPoint As Point3d, ProfileName As String, DirectionReference As Vector3d, DirectionReferencePrevious As Vector3d, Redundant As Vector3d, LengthV2_N As Vector3d, BendRadius As Double, BendType As Norvolio_Enums.mwBendType, BlockName As String, Material As String) As Modelling.SpecialPart
        Dim BlockID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
        Dim AsDb As Autodesk.AdvanceSteel.DocumentManagement.OpenDatabase = Nothing
        Dim oCreateBend As New CreateBendBase(BlockName)
        If Not (oCreateBend.BlockExist) Then
            oCreateBend(ProfileName) = BendType
            oCreateBend.SetBendSpecs(DirectionReference, LengthV2_N, BendRadius)
            AsDb = oCreateBend.CreateBendBlockDatabase()
        Else
            BlockID = oCreateBend.BlockID
        End If
        ' BlockName also becomes the part's item number, and DirectionReference its X axis.
        Return CreateSpecialPart(BlockID, AsDb, BlockName, InsertPoint, DirectionReference, BlockName, Material)
    End Function
    Public Function CreateACBAtPoint(InsertPoint As Point3d, ProfileName As String, DirectionReference As Vector3d, DirectionReferencePrevious As Vector3d, SlopeAng As Double, LengthV2_N As Vector3d, BendRadius As Double, BendType As Norvolio_Enums.mwBendType, BlockName As String, Material As String) As Modelling.SpecialPart
        Dim BlockID As Autodesk.AutoCAD.DatabaseServices.ObjectId = Autodesk.AutoCAD.DatabaseServices.ObjectId.Null
        Dim AsDb As Autodesk.AdvanceSteel.DocumentManagement.OpenDatabase = Nothing
        Dim oCreateBend As New CreateBendBase(BlockName)
        If Not (oCreateBend.BlockExist) Then
            oCreateBend(ProfileName) = BendType
            oCreateBend.SetBendSpecs(DirectionReference, LengthV2_N, BendRadius)
            ' Legs 300 and 260 get rises from tan(SlopeAng) in radians; at SlopeAng = π/4 the
            ' rises equal the legs.
            oCreateBend.SetBendSpecs(300, (300 * Math.Tan(SlopeAng)), 260, (260 * Math.Tan(SlopeAng)), BendRadius)
            AsDb = oCreateBend.CreateBendBlockDatabase()
        Else
            BlockID = oCreateBend.BlockID
        End If
        Dim XVectorFlat As Vector3d = New Vector3d(DirectionReference)
        ' Dropping Z keeps the part's X axis horizontal even for a sloped direction.
        XVectorFlat.z = 0
        Return CreateSpecialPart(BlockID, AsDb, BlockName, InsertPoint, XVectorFlat, BlockName, Material)
    End Function

    Private Function CreateSpecialPart(BlockID As Autodesk.AutoCAD.DatabaseServices.ObjectId, AsDb As Autodesk.AdvanceSteel.DocumentManagement.OpenDatabase, BlockName As String, OriginPoint As Point3d, XVector As Vector3d, ItemNumber As String, Material As String) As Modelling.SpecialPart

        ' Builds a right-handed frame around world Z: Y = Z cross X, then Z = X cross Y. For X =
        ' (1,0,0) this gives Y = (0,1,0) and Z = (0,0,1).
        XVector = XVector.GetNormal
        Dim ZVector As Vector3d = Vector3d.kZAxis
        Dim Yvect As Vector3d = ZVector.CrossProduct(XVector)
        Yvect = Yvect.Normalize
        ZVector = XVector.CrossProduct(Yvect)
        Dim mat As New Matrix3d
        mat.SetCoordSystem(OriginPoint, XVector.Normalize, Yvect.Normalize, ZVector.Normalize)
        Dim spPart As New Modelling.SpecialPart(mat)
        spPart.WriteToDb()
        If BlockID.IsValid Then
            ' The AutoCAD id is rewrapped as an Advance Steel ObjectId through its OldId handle.
            spPart.SetBlock(New Autodesk.AdvanceSteel.CADLink.Database.ObjectId(CType(BlockID.OldId, IntPtr)), 1.0)
        Else
            ' Without a valid id, the block named BlockName is taken from the database built by
            ' CreateBendBlockDatabase.
            spPart.SetFrom(AsDb, BlockName, False, 1)
        End If
        spPart.ItemNumber = ItemNumber
        spPart.Material = Material
        spPart.Scale = 1
        spPart.Role = c_Post_Role
        ' Weight is assigned last, after block, scale and the other properties are set on the
        ' part.
        spPart.Weight = Common.GetSpecialPartWeight(spPart)
        Return spPart
    End Function

    Private Function CreateSpecialPartNew(BlockID As Autodesk.AutoCAD.DatabaseServices.ObjectId, AsDb As Autodesk.AdvanceSteel.DocumentManagement.OpenDatabase, BlockName As String, OriginPoint As Point3d, XVector As Vector3d, YVector As Vector3d, ZVector As Vector3d, ItemNumber As String, Material As String) As Modelling.SpecialPart

        ' The axes are only normalized, not rebuilt as in CreateSpecialPart, so callers must pass
        ' mutually perpendicular vectors.
        Dim mat As New Matrix3d
        mat.SetCoordSystem(OriginPoint, XVector.Normalize, YVector.Normalize, ZVector.Normalize)
        Dim spPart As New Modelling.SpecialPart(mat)
        spPart.WriteToDb()

        If BlockID.IsValid Then
            spPart.SetBlock(New Autodesk.AdvanceSteel.CADLink.Database.ObjectId(CType(BlockID.OldId, IntPtr)), 1.0)
        Else
            spPart.SetFrom(AsDb, BlockName, False, 1)
        End If

        spPart.ItemNumber = ItemNumber
        spPart.Material = Material
        spPart.Scale = 1
        spPart.Role = c_Post_Role
        spPart.Weight = Common.GetSpecialPartWeight(spPart)

        Return spPart

    End Function



End Module
