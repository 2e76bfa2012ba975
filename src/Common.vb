Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports ads = Autodesk.AdvanceSteel.DotNetRoots
Imports System
Imports System.Data
Imports Autodesk.AdvanceSteel.Connection
Imports System.Collections.Generic
Imports Autodesk.AdvanceSteel.Profiles

''' <summary>
''' Common Module
''' </summary>
Public Module Common

#Region "Constants"
  Public Const c_TABLEPREFIX As String = "RULE_Norvolio_"

  ''' <summary>
  ''' Handrail Rules - Components 
  ''' </summary>
  Public Const c_IRULETABLENAME As String = c_TABLEPREFIX & "Handrail"
  ''' <summary>
  '''  Handrail Panel Rules - Components 
  ''' </summary>
  Public Const c_IRULETABLENAME_PANEL As String = c_TABLEPREFIX & "Handrail_P"

#Region "BoltLevels"
  Public Const c_Post_Role As String = "HR_Post"
  Public Const c_HRRail_Role As String = "HR_HandRail"
  Public Const c_MRRail_Role As String = "HR_MidRail"
  Public Const c_RailFittings_Role As String = "HR_Fitting"
  Public Const c_KickPlate_Role As String = "Kickprofile"


#End Region


#End Region

#Region "Functions"

  Public Function GetProfileClass(ByVal ProfileHashName As String) As String
    Dim szSeparator As String = "#@§@#"

    ' "A#@§@#B" gives class "A". Without the separator, the whole string comes back as the class.
    Dim strArray() As String = ProfileHashName.Split(szSeparator, StringSplitOptions.None)
    Return strArray(0)
  End Function

  Public Function GetProfileName(ByVal ProfileHashName As String) As String
    Dim szSeparator As String = "#@§@#"

    ' Without the separator there is no element 1, so this throws IndexOutOfRangeException.
    Dim strArray() As String = ProfileHashName.Split(szSeparator, StringSplitOptions.None)
    Return strArray(1)
  End Function

  ''' <summary>
  ''' GetAcadPointFromASPoint
  ''' </summary>
  ''' <param name="passedPoint">Passed Point</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetAcadPointFromASPoint(ByVal passedPoint As Point3d) As Autodesk.AutoCAD.Geometry.Point3d
    Return New Autodesk.AutoCAD.Geometry.Point3d(passedPoint.x, passedPoint.y, passedPoint.z)
  End Function


  ''' <summary>
  ''' GetDatabaseData
  ''' </summary>
  ''' <param name="TableName">Table Name</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetDatabaseData(ByVal TableName As String) As DataTable
    Dim dt As DataTable = Nothing
    ' Pass the name without the prefix: "Handrail" reads "RULE_Norvolio_Handrail". Returns Nothing
    ' when the table is absent.
    If ads.DatabaseAccess.AstorRules.Instance.TableExist(c_TABLEPREFIX & TableName) Then
      dt = ads.DatabaseAccess.AstorRules.Instance.ReadTable(c_TABLEPREFIX & TableName)
    End If
    Return dt
  End Function

  ''' <summary>
  ''' GetSumAtLevel
  ''' </summary>
  ''' <param name="PassedList"></param>
  ''' <param name="Level"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetSumAtLevel(ByVal PassedList As List(Of Double), ByVal Level As Integer) As Double
    ' The sum includes index Level. Level 2 over {10, 20, 30, 40} gives 60 and Level -1 gives 0. A
    ' Level at or above Count throws ArgumentOutOfRangeException.
    GetSumAtLevel = 0
    For o As Integer = 0 To Level
      GetSumAtLevel += PassedList(o)
    Next
  End Function

#Region "AutoCAD Point"
  ''' <summary>
  ''' Get Acad Point Id From AS Point 
  ''' </summary>
  ''' <param name="PassedHole">Passed Hole</param>
  ''' <returns></returns>
  Function GetAutoCADOID(ByVal PassedHole As ConnectionHolePlate) As ObjectId
    ' The Advance Steel representation id is turned into an AutoCAD ObjectId through its old id
    ' pointer.
    Dim ManagedId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = DatabaseManager.GetReprId(PassedHole)
    Dim objId As ObjectId = New ObjectId(ManagedId.AsOldId())
    Return objId
  End Function
#End Region

#Region "Short"
  ''' <summary>
  ''' Get Acad Point Id From AS Point 
  ''' </summary>
  ''' <param name="PassedShort">Passed Short</param>
  ''' <returns></returns>
  Function GetAutoCADOID(ByVal PassedShort As BeamMultiContourNotch) As ObjectId
    Dim ManagedId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = DatabaseManager.GetReprId(PassedShort)
    Dim objId As ObjectId = New ObjectId(ManagedId.AsOldId())
    Return objId
  End Function


  ''' <summary>
  ''' Get Acad Point Id From AS Point 
  ''' </summary>
  ''' <param name="PassedShort">Passed Short</param>
  ''' <returns></returns>
  Function GetAutoCADOID(ByVal PassedShort As BeamShortening) As ObjectId
    Dim ManagedId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = DatabaseManager.GetReprId(PassedShort)
    Dim objId As ObjectId = New ObjectId(ManagedId.AsOldId())
    Return objId
  End Function

#End Region

#Region "Straight Beam"
  ''' <summary>
  ''' Get Acad Point Id From AS Point 
  ''' </summary>
  ''' <param name="PassedBeam">Beam</param>
  ''' <returns></returns>
  Function GetAutoCADOID(ByVal PassedBeam As StraightBeam) As ObjectId
    Dim ManagedId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = DatabaseManager.GetReprId(PassedBeam)
    Dim objId As ObjectId = New ObjectId(ManagedId.AsOldId())
    Return objId
  End Function
#End Region

#Region "Poly Beam"
  ''' <summary>
  ''' Get Acad Point Id From AS Point 
  ''' </summary>
  ''' <param name="PassedBeam">Beam</param>
  ''' <returns></returns>
  Function GetAutoCADOID(ByVal PassedBeam As PolyBeam) As ObjectId

    Dim ManagedId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = DatabaseManager.GetReprId(PassedBeam)
    Dim objId As ObjectId = New ObjectId(ManagedId.AsOldId())

    Return objId
  End Function
#End Region

#Region "Straight Plate  "
  ''' <summary>
  ''' Get Acad Point Id From AS Point
  ''' </summary>
  ''' <param name="PassedPlate">Beam</param>
  ''' <returns></returns>
  Function GetAutoCADOID(ByVal PassedPlate As Plate) As ObjectId
    Dim ManagedId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = DatabaseManager.GetReprId(PassedPlate)
    Dim objId As ObjectId = New ObjectId(ManagedId.AsOldId())
    Return objId
  End Function

  ''' <summary>
  ''' Get Acad Point Id From AS Point 
  ''' </summary>
  ''' <param name="PassedPlate">Beam</param>
  ''' <returns></returns>
  Function GetAutoCADOID(ByVal PassedPlate As FoldedPlate) As ObjectId
    Dim ManagedId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = DatabaseManager.GetReprId(PassedPlate)
    Dim objId As ObjectId = New ObjectId(ManagedId.AsOldId())
    Return objId
  End Function

  ''' <summary>
  ''' Get Acad Point Id From AS Point 
  ''' </summary>
  ''' <param name="PassedPlate">Beam</param>
  ''' <returns></returns>
  Function GetAutoCADOID(ByVal PassedPlate As PlateFold) As ObjectId
    Dim ManagedId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = DatabaseManager.GetReprId(PassedPlate)
    Dim objId As ObjectId = New ObjectId(ManagedId.AsOldId())
    Return objId
  End Function
  ''' <summary>
  ''' Get Acad Point Id From AS Point 
  ''' </summary>
  ''' <param name="PassedPlate">Beam</param>
  ''' <returns></returns>
  Function GetAutoCADOID(ByVal PassedPlate As PlateFoldRelation) As ObjectId
    ' This is the only overload that accepts Nothing. It returns a default ObjectId in that case.
    Dim objId As New ObjectId
    If Not IsNothing(PassedPlate) Then
      Dim ManagedId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = DatabaseManager.GetReprId(PassedPlate)
      objId = New ObjectId(ManagedId.AsOldId())
    End If
    Return objId
  End Function
#End Region


  ''' <summary>
  ''' Get Acad Point Id From AS Point 
  ''' </summary>
  ''' <param name="PassedPart">Special part</param>
  ''' <returns></returns>
  Function GetAutoCADOID(ByVal PassedPart As SpecialPart) As ObjectId
    Dim ManagedId As Autodesk.AdvanceSteel.CADLink.Database.ObjectId = DatabaseManager.GetReprId(PassedPart)
    Dim objId As ObjectId = New ObjectId(ManagedId.AsOldId())
    Return objId
  End Function

  ''' <summary>
  ''' GetPointOnCentreOfplaneIntersection
  ''' </summary>
  ''' <param name="TestPoint">Test Point</param>
  ''' <param name="MyPlaneY">Plane</param>
  ''' <param name="MyPlaneZ">Plane</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function GetPointOnCentreOfplaneIntersection(ByVal TestPoint As Point3d, ByVal MyPlaneY As Plane, ByVal MyPlaneZ As Plane) As Point3d
    ' For perpendicular planes the result is the foot of TestPoint on their intersection line. For
    ' other planes the projection order changes the result.
    Return TestPoint.OrthoProject(MyPlaneY).OrthoProject(MyPlaneZ)
  End Function

  ''' <summary>
  ''' GetPlanes
  ''' </summary>
  ''' <param name="PassedObject">Passed Object</param>
  ''' <param name="PlaneList">Receives the seven working planes</param>
  ''' <param name="OffsetFromWeb">Offset From Web</param>
  ''' <returns>Indicates if planes created</returns>
  ''' <remarks></remarks>
  Public Function GetPlanes(ByVal PassedObject As Beam, ByRef PlaneList As List(Of Plane), ByVal OffsetFromWeb As Double, ByVal BeamGaugeOffset As Double, Optional ByVal TestingPoints As List(Of Point3d) = Nothing) As Boolean
    Dim pntBeamStart As Point3d = PassedObject.GetPointAtStart()
    Dim pntBeamEnd As Point3d = PassedObject.GetPointAtEnd()


    Select Case IsNothing(TestingPoints)
      Case True
        pntBeamStart = PassedObject.GetPointAtStart()
        pntBeamEnd = PassedObject.GetPointAtEnd()

      Case False
        ' The testing points replace the beam ends, so the list must hold at least one point or
        ' First throws. A single point gives a zero beam direction.
        pntBeamStart = TestingPoints.First()
        pntBeamEnd = TestingPoints.Last()

    End Select

    Dim extTempObj = PassedObject.GeomExtents

    'Variables for intersection
    Dim pntLastIntersection As Point3d = GeometryFunctions.GetMidPointBetween(extTempObj.MinPoint, extTempObj.MaxPoint)
    Dim blnSuccess As Boolean = False
    Dim vCrossZ As New Vector3d(0, 0, 1)
    Dim vCrossY As New Vector3d()
    ' For a beam along world +X, vCrossY is (1,0,0)x(0,0,1) = (0,-1,0) and vCrossZ is
    ' (1,0,0)x(0,-1,0) = (0,0,-1). A beam parallel to world Z, or start and end points that
    ' coincide, give a zero vCrossY.
    Dim vCrossX As Vector3d = pntBeamEnd.Subtract(pntBeamStart)
    vCrossY = vCrossX.CrossProduct(vCrossZ)

    vCrossZ = vCrossX.CrossProduct(vCrossY)

    'Intersection
    Dim InterSectionFlange As IntersectionRay = New IntersectionRay(PassedObject, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.kDetailed)
    InterSectionFlange.SetTolerance(1000.0, 1000.0)
    Dim HitCount As Integer = 0

    ' The first ray starts at the middle of the beam extents and runs across the beam along
    ' vCrossY, using the detailed body. Planes are added only when it hits.
    If InterSectionFlange.IntersectWith(pntLastIntersection, vCrossY, HitCount) Then
      ' The list is appended to and never cleared, so it must not be Nothing. Callers read the
      ' planes by position: 0 goes through the beam start with normal vCrossY, 1 is gauge offset
      ' along vCrossY, 2 is gauge offset the opposite way with the normal reversed, 3 is the last
      ' hit plus OffsetFromWeb, and 4 is the first hit offset the opposite way. Indexes 5 and 6
      ' follow below, seven planes in total.
      PlaneList.Add(New Plane(GeometryFunctions.GetPointInDirection(pntBeamStart, vCrossY, 0.0), vCrossY))
      PlaneList.Add(New Plane(GeometryFunctions.GetPointInDirection(pntBeamStart, vCrossY, BeamGaugeOffset), vCrossY))
      PlaneList.Add(New Plane(GeometryFunctions.GetPointInDirection(pntBeamStart, GeometryFunctions.GetVectorInverse(vCrossY, False), BeamGaugeOffset), GeometryFunctions.GetVectorInverse(vCrossY, False)))
      PlaneList.Add(New Plane(GeometryFunctions.GetPointInDirection(InterSectionFlange.GetLast, vCrossY, OffsetFromWeb), vCrossY))
      PlaneList.Add(New Plane(GeometryFunctions.GetPointInDirection(InterSectionFlange.GetFirst, GeometryFunctions.GetVectorInverse(vCrossY, False), OffsetFromWeb), GeometryFunctions.GetVectorInverse(vCrossY, False)))

      'Intersection
      Dim InterSectionWeb As IntersectionRay = New IntersectionRay(PassedObject, Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.kNormal)
      ' If this second ray misses, planes 0 to 4 stay in the list but the function returns False.
      If InterSectionWeb.IntersectWith(pntLastIntersection, vCrossZ, HitCount) Then
        ' Index 5 is the highest Z hit and index 6 the lowest, both with normal vCrossZ.
        PlaneList.Add(New Plane(InterSectionWeb.GetHighestZPoint, vCrossZ))
        PlaneList.Add(New Plane(InterSectionWeb.GetLowestZPoint, vCrossZ))
        blnSuccess = True
      End If

    End If

    Return blnSuccess
  End Function


#Region "Create Weld"
  ''' <summary>
  ''' CreateWeldAt 
  ''' </summary>
  ''' <param name="CreatedEntityCollection">List Of Created Objects</param>
  ''' <param name="WeldType">Weld Type</param>
  ''' <param name="WeldSize">Weld Size</param>
  ''' <param name="WeldObjectOne">Object One</param>
  ''' <param name="WeldObjectTwo">Object Two</param>
  ''' <param name="WeldPoint">Location of Weld</param>
  ''' <param name="WeldXVector">X direction</param>
  ''' <param name="WeldYVector">Y direction</param>
  ''' <param name="WeldNo">Iterative No Suffix </param>
  Public Sub CreateWeldAt(ByRef CreatedEntityCollection As List(Of CreatedObjectInformation),
                          ByVal WeldType As Integer,
                          ByVal WeldSize As Double,
                          ByVal WeldObjectOne As Autodesk.AdvanceSteel.CADAccess.FilerObject,
                          ByVal WeldObjectTwo As Autodesk.AdvanceSteel.CADAccess.FilerObject,
                          ByVal WeldPoint As Autodesk.AdvanceSteel.Geometry.Point3d,
                          ByVal WeldXVector As Autodesk.AdvanceSteel.Geometry.Vector3d,
                          ByVal WeldYVector As Autodesk.AdvanceSteel.Geometry.Vector3d,
                          ByRef WeldNo As Integer)
        Dim oWeld As New Autodesk.AdvanceSteel.Modelling.WeldPoint(WeldPoint, WeldXVector, WeldYVector)
        oWeld.Role = "Weld"
        ' The weld type and thickness are set before WriteToDb.
        oWeld.SetWeldType(WeldPattern.eSeamPosition.kUpperSeam, WeldType)
        oWeld.Thickness = WeldSize


        If IsNothing(oWeld) = False Then
            oWeld.WriteToDb()
            ' The weld is linked to exactly these two objects, in this order.
            Dim connectedDatabaseObjects() As FilerObject = New FilerObject(1) {}
            connectedDatabaseObjects(0) = WeldObjectOne
            connectedDatabaseObjects(1) = WeldObjectTwo
            ''Write object to the database
            FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(oWeld, CreatedEntityCollection, "Weld", WeldNo, connectedDatabaseObjects)

        End If
    End Sub


#End Region

#Region "Base block creation"

  ''' <summary>
  ''' Derives an offset based on the type of the memeber (Beam, Column etc.)
  ''' </summary>
  ''' <param name="BeamX">Beam Cast as Object</param>
  ''' <returns>
  ''' Offset Based on Object Type
  ''' </returns>
  ''' <remarks>
  ''' Needed when ACB are cut out in the general block creation method
  ''' </remarks>
  Public Function GetOffsetBasedOnObjectType(ByVal BeamX As FilerObject) As Double

    Dim Offset As Double = 0
    ' Throws InvalidCastException unless the object is a Beam.
    Dim objBeam As Beam = DirectCast(BeamX, Beam)

    Select Case objBeam.GetProfType().GetDSTVValues().DSTVType
      Case ProfileDSTVValues.eDSTVType.eIType
        Offset = objBeam.GetProfType().GetDSTVValues().W1

      Case ProfileDSTVValues.eDSTVType.eLType
        Offset = objBeam.GetProfType().GetDSTVValues().W1 * 2

      Case ProfileDSTVValues.eDSTVType.eUType
        Offset = objBeam.GetProfType().GetDSTVValues().W1 * 2

      Case ProfileDSTVValues.eDSTVType.eHOLType
        Offset = 0

      Case Else
        Offset = objBeam.GetProfType().GetDSTVValues().W1

    End Select
    Return Offset

  End Function

#End Region

#Region "Handrail parts"

  ''' <summary>
  ''' Creates a post (CreatePostAtStraightBeam) at each post of the segment on its support beam,
  ''' records them and returns the parts. Heights gets the segment's rail heights from its post
  ''' type, also when the segment has no post.
  ''' </summary>
  Public Function CreateSegmentPosts(ByVal Seg As HandRail_linear_SegmentData, ByVal HandRailType As DataRow, ByRef arrCOI As List(Of CreatedObjectInformation), ByRef PostNo As Integer, ByRef Heights As List(Of Double)) As List(Of SpecialPart)
    Dim Posts As New List(Of SpecialPart)
    Dim AngleBase As DataTable = GetDatabaseData("AngleBase")
    Dim Bracket As DataRow = KickPlateBracket(Seg)
    Dim KPOffset As DataRow = GetDatabaseData("KickPlateOffset").Rows(0)
    For i As Integer = 0 To Math.Max(Seg.PostCount, 1) - 1
      Dim Post As New CreatePostAtStraightBeam(Seg.GetSupportBeam.GetObjectId(), Seg.ManualGauge)
      Post.Material = HandRailType("Material")
      Post.BallDiameter = HandRailType("BallDiameter")
      Post.RailDiameters(RailDiameter(HandRailType("HRProfile")), RailDiameter(HandRailType("MRProfile")))
      Heights = Post.PostData(Seg.PostDataRecord, HandRailType("PostProfile"), AngleBase, Bracket, KPOffset)
      If i < Seg.PostCount Then
        If Seg.PostsPerpendicular = 1 Then Post.SetPostPerpToBeam(Seg.VectorPerp)
        Dim SP As SpecialPart = Nothing
        Dim Created As Boolean = False
        Dim PostCOI As CreatedObjectInformation = Post.Create(Seg(i).PostPoint(0), Seg.VectorSegLength, Seg.PlaneAtStart, PostNo, SP, Created)
        If Created Then
          arrCOI.Add(PostCOI)
          Posts.Add(SP)
        End If
      End If
    Next
    Return Posts
  End Function

  Private Function RailDiameter(ByVal ProfileName As String) As Double
    Return ProfilesManager.GetProfileType(New ProfileName(ProfileName)).GetDSTVValues.H1
  End Function

  ''' <summary>
  ''' The segment's kick plate bracket row; Key 0 is no bracket and no kick plate.
  ''' </summary>
  Public Function KickPlateBracket(ByVal Seg As HandRail_linear_SegmentData) As DataRow
    Return GetDatabaseData("KickPlateBracket").AsEnumerable.First(Function(r) r.Field(Of Integer)("Key") = Seg.HRKPType)
  End Function

  ''' <summary>
  ''' Creates and records the segment's kick plate from KPStartPoint to KPEndPoint (a panel's
  ''' from PanelStart to PanelEnd), HRKPProfile high and thick: PostToKPBack from the post axis
  ''' on the side KPFlip picks, centred at the kick plate offset's height plus KPVertOffset. It is
  ''' welded (KPWeld) to each of Posts where it meets its point, else BoltTo bolts it there, with
  ''' the bracket's bolt rows, to {kick plate, post}.
  ''' </summary>
  Public Sub CreateKickPlate(ByVal Seg As HandRail_linear_SegmentData, ByVal PanelStart As Point3d, ByVal PanelEnd As Point3d, ByVal Posts As List(Of SpecialPart), ByVal PostPoints As List(Of Point3d), ByVal Material As String,
                             ByVal WeldType As Integer, ByVal WeldSize As Double, ByRef arrCOI As List(Of CreatedObjectInformation), ByRef KPNo As Integer, ByRef WeldNo As Integer,
                             ByVal BoltTo As Action(Of Point3d, Vector3d, Vector3d, Integer, Double, List(Of FilerObject)))
    Dim Offset As Double = If(Seg.KPFlip = 1, 1, -1) * CDbl(Seg.PostDataRecord("PostToKPBack"))
    ' VectorPerp points down, so the height goes against it.
    Dim VertOff As Double = -(CDbl(GetDatabaseData("KickPlateOffset").Rows(0)("OffsetToCentre")) + Seg.KPVertOffset)
    Dim KPStart As Point3d = Seg.KPStartPoint(Offset, VertOff, PanelStart)
    Dim KPEnd As Point3d = Seg.KPEndPoint(Offset, VertOff, PanelEnd)
    Dim KPSize As ProfileDSTVValues = ProfilesManager.GetProfileType(New ProfileName(Seg.HRKPProfile)).GetDSTVValues
    Dim Corners As Point3d() = {GeometryFunctions.GetPointInDirection(KPStart, Seg.VectorPerp, -KPSize.H1 / 2), GeometryFunctions.GetPointInDirection(KPEnd, Seg.VectorPerp, -KPSize.H1 / 2),
                                GeometryFunctions.GetPointInDirection(KPEnd, Seg.VectorPerp, KPSize.H1 / 2), GeometryFunctions.GetPointInDirection(KPStart, Seg.VectorPerp, KPSize.H1 / 2)}
    Dim KickPlate As New Plate(New Plane(KPStart, Seg.VectorSegSide), Corners, KPSize.B1)
    KickPlate.Material = Material
    FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(KickPlate, arrCOI, c_KickPlate_Role, KPNo)

    Dim Bracket As DataRow = KickPlateBracket(Seg)
    Dim VectorUp As Vector3d = GeometryFunctions.GetVectorInverse(Seg.VectorPerp, True)
    For i As Integer = 0 To Posts.Count - 1
      Dim FixPoint As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(PostPoints(i), Seg.VectorSegSide, Offset), Seg.VectorPerp, VertOff)
      If Seg.KPWeld = 1 Then
        CreateWeldAt(arrCOI, WeldType, WeldSize, KickPlate, Posts(i), FixPoint, Seg.VectorSegLength, VectorUp, WeldNo)
      Else
        BoltTo(FixPoint, Seg.VectorSegLength, VectorUp, Bracket("NYDirection"), Bracket("DYDirection"), New List(Of FilerObject) From {KickPlate, Posts(i)})
      End If
    Next
  End Sub

  ''' <summary>
  ''' Creates and records one rail through the points: the hand rail (HRProfile) on the top level,
  ''' else a mid rail (MRProfile). Rail connection types 0 and 1 give a single bent PolyBeam, type
  ''' 2 straight rails with welded corner fittings, interior corner k shortened by the bend
  ''' lengths of CornerSegs(k).
  ''' </summary>
  Public Sub CreateRail(ByVal Points As List(Of Point3d), ByVal IsTop As Boolean, ByVal BendRadius As Double, ByVal RailConType As Integer, ByVal CornerSegs As List(Of HandRail_linear_SegmentData), ByVal HandRailType As DataRow,
                        ByVal WeldType As Integer, ByVal WeldSize As Double, ByRef arrCOI As List(Of CreatedObjectInformation), ByRef RailNo As Integer, ByRef WeldNo As Integer, ByRef FittingNo As Integer)
    Dim Rail As New PolyBeamByCorners(If(IsTop, HandRailType("HRProfile"), HandRailType("MRProfile"))) With {.AddPoints = Points, .BendRadius = BendRadius, .Material = HandRailType("Material")}
    Dim Role As String = If(IsTop, c_HRRail_Role, c_MRRail_Role)
    If RailConType = 2 Then
      For Corner As Integer = 0 To Rail.PointCount - 3
        Rail.CornerShorteningAtIndex(CornerSegs(Corner).BendLengthPrevious, CornerSegs(Corner).BendLengthNext)
      Next
      Rail.CornerShortening = True
      Rail.InitialiseGeometry()
      Rail.Create(arrCOI, New List(Of FilerObject), HandRailType("AngleBendNames"), HandRailType("RailBendNames"), HandRailType("HCBBendNames"), WeldType, WeldSize, WeldNo, Role, RailNo, FittingNo)
    Else
      Dim RailBeam As PolyBeam = Nothing
      Rail.InitialiseGeometry()
      Rail.Create(arrCOI, RailBeam, Role, RailNo)
    End If
  End Sub

#End Region

#Region "Tools"

  Public Function GetSpecialPartWeight(sp As SpecialPart) As Double
    Dim SPName As String = sp.BlockName
    Dim dWeight As Double = 0.0

    ' Only poly beams in the special part's block add weight. Other entities are skipped, and an
    ' empty block gives 0.
    Dim oLstBlkLines As List(Of ObjectId) = DebugUtilities.spBlockOIDS(SPName)
    For I As Integer = 0 To oLstBlkLines.Count - 1
      Dim oObjTemp As FilerObject = FilerObject.GetFilerObject(DatabaseManager.GetFilerObjectId(New Autodesk.AdvanceSteel.CADLink.Database.ObjectId(oLstBlkLines(I).OldIdPtr)))
      If oObjTemp.IsKindOf(FilerObject.eObjectType.kPolyBeamDBObject) Then
        Dim objPlBm As PolyBeam = CType(oObjTemp, PolyBeam)
        ' Each standard weight is multiplied by 1000, so 0.0125 adds 12.5.
        dWeight += (objPlBm.GetStandardWeight(2) * 1000)
      End If
    Next

    Return dWeight
  End Function


#End Region


#End Region

End Module
