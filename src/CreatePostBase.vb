' Builds a handrail post as Advance Steel parts (post segments, a base or connection plate, hole
' patterns and an optional bracket) inside a newly created drawing database. It then adds marker
' points and rail spheres to model space of HostApplicationServices.WorkingDatabase. A caller
' configures an instance through the properties and data methods (PostType, PlatePlane,
' StartValue, PlateDetails, HoleData, the KP methods and repeated SpherePoint assignments), then
' calls CreatePostBlockDatabase. That method makes the new database current, runs
' CreatePostElements, builds the marker entities and restores the previous database.
' CreatePostElements branches on the post type, and each branch walks the sphere points in list
' order, cutting the post into segments that stop short of every sphere.
Imports Autodesk.AdvanceSteel
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.DocumentManagement
Imports Autodesk.AdvanceSteel.Connection
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.Arrangement

''' <summary>
''' Several members overwrite shared state as they run. GetBlockName rewrites m_sBlockName in place,
''' and each CreatePostElements branch replaces m_pPlatePlane. The Side and SideOffset branches also
''' set m_ptExtraOrigin. A second build on the same instance therefore starts from these changed
''' values.
''' </summary>
Public Class CreatePostBase
    ''' <summary>
    ''' Each SpherePoint assignment appends one point on the local Z axis. Segments are built
    ''' between consecutive entries in list order. The last entry is treated as the top rail
    ''' (handrail diameter) and every earlier entry as a middle rail.
    ''' </summary>
    Private m_lstSpherePoints As New List(Of Point3d) ' order whatever they are ;-)
    Private m_sBlockName As String
    ''' <summary>
    ''' Selects the branch in CreatePostElements, and decides whether CreatePostBlockDatabase adds
    ''' the extra plate-origin marker point.
    ''' </summary>
    Private m_PostType As Norvolio_Enums.mwPostType
    Private m_sProfileName As String
    ''' <summary>
    ''' The H1 value of the chosen profile, set together with the profile name by the default
    ''' PostType property. CreatePostBlockDatabase uses it to work out how far segments stop short
    ''' of each sphere.
    ''' </summary>
    Private m_dPostDiameter As Double
    Private m_bBlockNameExists As Boolean
    ''' <summary>
    ''' Starts as ObjectId.Null. Only BlockExist hands this field to
    ''' DebugUtilities.IsBlockNameExist.
    ''' </summary>
    Private m_BlockID As ObjectId = ObjectId.Null
    ''' <summary>
    ''' The caller supplies this plane, and only its Normal is read. Every plate branch replaces it
    ''' with a plane at the computed plate origin.
    ''' </summary>
    Private m_pPlatePlane As Plane
    ''' <summary>
    ''' The origin and the three axes below form the local frame that all post geometry is measured
    ''' in.
    ''' </summary>
    Private m_ptOrigin As Point3d
    Private m_vXAxis As Vector3d
    Private m_vYAxis As Vector3d
    Private m_vZAxis As Vector3d
    Private m_sMaterial As String
    ''' <summary>
    ''' Set to the plate origin by the Side and SideOffset branches, then marked with a point in
    ''' model space afterwards.
    ''' </summary>
    Private m_ptExtraOrigin As New Point3d
    ''' <summary>
    ''' Distance along Z from the origin at which the first post segment starts in the AngleBase,
    ''' Through and Side branches.
    ''' </summary>
    Private m_dStartValue As Double
    Private m_dEndValue As Double
    Private m_dThickness As Double
    Private m_dLength As Double
    Private m_dWidth As Double
    Private m_dXOffset As Double
    Private m_dYOffset As Double
    Private m_dZOffset As Double
    Private m_dSlopingOffset As Double
    ''' <summary>
    ''' Passed straight to Math.Sin and Math.Tan, so it is in radians.
    ''' </summary>
    Private m_dSlopingAngle As Double
    ''' <summary>
    ''' Diameters of the top rail (HR) and the middle rails (MR). They size the notches and the
    ''' spheres.
    ''' </summary>
    Private m_dHRDia As Double
    Private m_dMRDia As Double
    Private m_dDia As Double
    ''' <summary>
    ''' Column and row counts and spacings of the base plate hole grid, passed to
    ''' RectangularArranger.
    ''' </summary>
    Private m_iNX As Integer
    Private m_iNY As Integer
    Private m_dDX As Double
    Private m_dDY As Double
    ''' <summary>
    ''' Turns on the bracket in the Top, Through, Side and SideOffset branches. It also decides
    ''' whether "%KPB" becomes "K" or is removed from the block name.
    ''' </summary>
    Private m_bCreateKP As Boolean = False
    Private m_dKPLongLeg As Double
    Private m_dKPShortLeg As Double
    Private m_dKPOffsetFront As Double
    Private m_dKPOffsetBack As Double
    Private m_dKPwidth As Double
    Private m_dKPThickness As Double
    Private m_dKPDia As Double
    Private m_dKPSlotSize As Double
    Private m_dKPHoleXOffset As Double
    Private m_dKPYSpace As Double
    Private m_iKPYCount As Integer
    Private m_dBallDiameter As Double
    ''' <summary>
    ''' Values greater than 1 choose one X direction and all others choose the opposite.
    ''' CreateKPBracket and CreateKPBracketSO map the same value to opposite directions.
    ''' </summary>
    Private m_iKPSide As Integer
    ''' <summary>
    ''' Height along Z of the bracket centre above the origin.
    ''' </summary>
    Private m_iVertOffset As Integer
    ''' <summary>
    ''' Together with m_sHashOffsetCode, this replaces the "%BRACKET" token in the block name.
    ''' </summary>
    Private m_sHashBracketCode As String
    Private m_sHashOffsetCode As String


    ''' <summary>
    ''' BlockName is a template that may contain the "%KPB" and "%BRACKET" tokens. GetBlockName
    ''' resolves them later.
    ''' </summary>
    Public Sub New(ByVal BlockName As String)
        ' created a new instance of this class
        m_sBlockName = BlockName
        m_ptOrigin = New Point3d(0, 0, 0)
        ' The axes are taken from the identity matrix, so the local frame equals the world frame.
        ' This is why the branches can mix m_vZAxis with Vector3d.kZAxis and get the same
        ' direction.
        m_vXAxis = GeometryFunctions.GetMatrixComponent(Matrix3d.kIdentity, Norvolio_Enums.norvalin_eMatrixVectors.norvalin_XVector)
        m_vYAxis = GeometryFunctions.GetMatrixComponent(Matrix3d.kIdentity, Norvolio_Enums.norvalin_eMatrixVectors.norvalin_YVector)
        m_vZAxis = GeometryFunctions.GetMatrixComponent(Matrix3d.kIdentity, Norvolio_Enums.norvalin_eMatrixVectors.norvalin_ZVector)
    End Sub

    ''' <summary>
    ''' The tokens are replaced in the field itself, so once this runs they are gone. Later changes
    ''' to CreateKP or KPLocationData no longer affect the name. Example: "P%KPB%BRACKET" with
    ''' CreateKP True, bracket code "A" and offset code "1" becomes "PKA1".
    ''' </summary>
    Public Function GetBlockName() As String
        m_sBlockName = m_sBlockName.Replace("%KPB", If(m_bCreateKP, "K", ""))
        m_sBlockName = m_sBlockName.Replace("%BRACKET", m_sHashBracketCode & m_sHashOffsetCode)
        Return m_sBlockName
    End Function

    Public WriteOnly Property Material() As String
        Set(ByVal value As String)
            m_sMaterial = value
        End Set
    End Property

    ''' <summary>
    ''' Each read resolves the name through GetBlockName, so reading this property also fixes the
    ''' token substitution.
    ''' </summary>
    Public ReadOnly Property BlockExist() As Boolean
        Get
            m_bBlockNameExists = DebugUtilities.IsBlockNameExist(GetBlockName(), m_BlockID)
            Return m_bBlockNameExists
        End Get
    End Property

    Public WriteOnly Property CreateKP As Boolean
        Set(value As Boolean)
            m_bCreateKP = value
        End Set
    End Property

    Public ReadOnly Property BlockID() As ObjectId
        Get
            Return m_BlockID
        End Get
    End Property

    ''' <summary>
    ''' This is a default indexed property used as instance(profileName) = postType. It must be set
    ''' before CreatePostBlockDatabase, because every beam uses m_sProfileName and the sphere offset
    ''' uses m_dPostDiameter.
    ''' </summary>
    Default Public WriteOnly Property PostType(ByVal ProfileName As String) As Norvolio_Enums.mwPostType
        Set(ByVal value As Norvolio_Enums.mwPostType)
            m_PostType = value
            m_sProfileName = ProfileName
            Dim ProfType As ProfileType = ProfilesManager.GetProfileType(New ProfileName(m_sProfileName))
            ' The profile's DSTV H1 value is taken as the post's outer diameter (or depth).
            m_dPostDiameter = ProfType.GetDSTVValues.H1
        End Set
    End Property

    ''' <summary>
    ''' Set this before building, because every plate branch reads its Normal. After the build it
    ''' returns the rebuilt plane at the plate origin.
    ''' </summary>
    Public Property PlatePlane() As Plane
        Get
            Return m_pPlatePlane
        End Get
        Set(ByVal value As Plane)
            m_pPlatePlane = value
        End Set
    End Property

    Public Property StartValue() As Double
        Get
            Return m_dStartValue
        End Get
        Set(ByVal value As Double)
            m_dStartValue = value
        End Set
    End Property

    Public Property EndValue() As Double
        Get
            Return m_dEndValue
        End Get
        Set(ByVal value As Double)
            m_dEndValue = value
        End Set
    End Property

    ''' <summary>
    ''' SlopingAngle is used in radians. Thickness is also used as the height above the origin where
    ''' the Top branch starts its first segment.
    ''' </summary>
    Public Sub PlateDetails(ByVal Thickness As Double, ByVal Length As Double, ByVal Width As Double, ByVal XOffset As Double, ByVal YOffset As Double, ByVal ZOffset As Double, ByVal SlopingOffset As Double, ByVal SlopingAngle As Double)
        m_dThickness = Thickness
        m_dLength = Length
        m_dWidth = Width
        m_dXOffset = XOffset
        m_dYOffset = YOffset
        m_dZOffset = ZOffset
        m_dSlopingOffset = SlopingOffset
        m_dSlopingAngle = SlopingAngle
    End Sub

    Public Sub HoleData(ByVal Dia As Double, ByVal NX As Integer, ByVal NY As Integer, ByVal DX As Double, ByVal DY As Double)
        m_dDia = Dia
        m_iNX = NX
        m_iNY = NY
        m_dDX = DX
        m_dDY = DY
    End Sub

    ''' <summary>
    ''' The legs, width and thickness define the two bracket plates. OffsetFront sets how far the
    ''' bracket sits along Y from the post centre.
    ''' </summary>
    Public Sub KPData(ByVal LongLeg As Double, ByVal ShortLeg As Double, ByVal OffsetFront As Double, OffsetBack As Double, width As Double, ByVal Thickness As Double)
        m_dKPLongLeg = LongLeg
        m_dKPShortLeg = ShortLeg
        m_dKPOffsetBack = OffsetBack
        m_dKPOffsetFront = OffsetFront
        m_dKPwidth = width
        m_dKPThickness = Thickness
    End Sub

    ''' <summary>
    ''' Sets the bracket's single column of YCount slotted holes, spaced YSpace apart. XOffset is
    ''' read only by CreateKPBracketSO.
    ''' </summary>
    Public Sub KPHoleData(HoleDia As Double, SlotSize As Double, XOffset As Double, YSpace As Double, YCount As Integer)
        m_dKPDia = HoleDia
        m_dKPSlotSize = SlotSize
        m_dKPHoleXOffset = XOffset
        m_dKPYSpace = YSpace
        m_iKPYCount = YCount
    End Sub

    Public Sub KPLocationData(ByVal Side As Integer, ByVal VertOffset As Double, HashBracketCode As String, HashOffsetCode As String)
        m_iKPSide = Side
        ' m_iVertOffset is an Integer, so the Double is rounded here using VB's round-half-to-even
        ' rule. For example, 12.5 becomes 12 and 13.5 becomes 14.
        m_iVertOffset = VertOffset

        m_sHashBracketCode = HashBracketCode
        m_sHashOffsetCode = HashOffsetCode

    End Sub

    ''' <summary>
    ''' Each assignment appends a point value units above the origin along Z, so values must be set
    ''' in the order the rails should be visited. Example: assigning 500 then 1000 gives a middle
    ''' rail at 500 and the top rail at 1000.
    ''' </summary>
    Public WriteOnly Property SpherePoint() As Double
        Set(ByVal value As Double)
            m_lstSpherePoints.Add(GeometryFunctions.GetPointInDirection(m_ptOrigin, m_vZAxis, value))
        End Set
    End Property

    ''' <summary>
    ''' Half of this is the sphere radius, and it also drives the distance that segments stop short
    ''' of each sphere.
    ''' </summary>
    Public Property BallDiameter As Double
        Set(value As Double)
            m_dBallDiameter = value
        End Set
        Get
            Return m_dBallDiameter
        End Get
    End Property

    Public Sub RailDiameters(HRDiameter As Double, MRDiameter As Double)
        m_dHRDia = HRDiameter
        m_dMRDia = MRDiameter

    End Sub

    ''' <summary>
    ''' Returns the field as it stands. It shows resolved tokens only after GetBlockName or
    ''' BlockExist has run.
    ''' </summary>
    Public ReadOnly Property FinalPartBlockName() As String
        Get
            Return m_sBlockName
        End Get
    End Property

    ''' <summary>
    ''' Steps: create and register a new database, make it the document's current database, build
    ''' the Advance Steel parts, add the marker points and spheres in a transaction, restore the
    ''' previous database, and return the registered database.
    ''' </summary>
    Public Function CreatePostBlockDatabase(ByVal vXDir As Vector3d) As OpenDatabase
        ' Here the magic happens

        Dim lstBlkObjectIDs As New List(Of ObjectId)
        Dim dAngle As Double
        Dim dXPos As Double
        ' Passed ByRef to CreatePostElements. The AngleBase branch reduces it by the sloping
        ' angle, and the reduced value then reaches AddSphere.
        dAngle = GeometryFunctions.ToRadians(90.0)
        ' This is the distance along the post axis from a sphere centre to where a cylinder of the
        ' post's radius meets the sphere surface, sqrt(r² − p²). Example: ball 50 and post 30 give
        ' sqrt(625 − 225) = 20. A post wider than the ball makes the square root NaN.
        dXPos = Math.Sqrt((Math.Pow((BallDiameter / 2), 2) - Math.Pow((m_dPostDiameter / 2), 2)))
        ' The document is locked only while the new database is created and registered.
        DocumentManager.LockCurrentDocument()
        Dim MyDB As CADLink.Database.Database = CADLink.Database.Database.CreateDatabase(True, False)
        Dim MyDoc As Document = DocumentManager.GetCurrentDocument()
        Dim MyOpenDB As OpenDatabase = MyDoc.registerDatabase(MyDB)
        DocumentManager.UnlockCurrentDocument()

        Dim SaveDB As CADLink.Database.Database = MyDoc.CurrentCADDatabase
        ' The Advance Steel objects written in CreatePostElements go into whichever database is
        ' current, so the new database is swapped in first. It is swapped back just before
        ' returning, or when creating the elements fails.
        MyDoc.CurrentCADDatabase = MyDB

        ' DocumentAccess commits the Advance Steel objects only if every part was built. On an
        ' exception the previous database is restored before the exception is rethrown.
        Try
            Using MyDocAcc = New DocumentAccess(MyDoc, False)
                CreatePostElements(lstBlkObjectIDs, dAngle, dXPos)
                MyDocAcc.Commit()
            End Using
        Catch
            MyDoc.CurrentCADDatabase = SaveDB
            Throw
        End Try

        ' ----------------- Then create a block from entity and save back

        Dim db As Database = HostApplicationServices.WorkingDatabase
        ' The working database's units are set to millimetres before any marker entities are
        ' added.
        db.Insunits = UnitsValue.Millimeters

        ' Each lookup is checked in turn. The transaction is committed only when the whole chain
        ' reached the model space record, and otherwise aborted so no partial markers remain.
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim blkTblObj As DBObject
            Dim blkIsCreated As Boolean = False
            blkTblObj = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            If blkTblObj IsNot Nothing Then
                ' You have the Block Table Object at this point.

                Dim symbolTable As BlockTable = TryCast(blkTblObj, BlockTable)

                If symbolTable IsNot Nothing Then

                    Dim msId As ObjectId = symbolTable(BlockTableRecord.ModelSpace)

                    If msId.IsValid Then


                        blkTblObj = tr.GetObject(msId, OpenMode.ForWrite)

                        If blkTblObj IsNot Nothing Then
                            ' You have the Block table record here.

                            Dim blockTblRec As BlockTableRecord = TryCast(blkTblObj, BlockTableRecord)
                            If blockTblRec IsNot Nothing Then

                                lstBlkObjectIDs.Add(DebugUtilities.AddDBPoint(tr, blockTblRec, Common.GetAcadPointFromASPoint(m_ptOrigin)))
                                ' m_ptExtraOrigin is assigned inside CreatePostElements, so this
                                ' point must be added after that call.
                                If m_PostType = Norvolio_Enums.mwPostType.mwPostType_Side Or m_PostType = Norvolio_Enums.mwPostType.mwPostType_SideOffset Then
                                    lstBlkObjectIDs.Add(DebugUtilities.AddDBPoint(tr, blockTblRec, Common.GetAcadPointFromASPoint(m_ptExtraOrigin)))
                                End If
                                For i As Integer = 0 To m_lstSpherePoints.Count - 1 Step 1
                                    Dim sP As Point3d = m_lstSpherePoints(i)

                                    ' The last sphere gets the handrail diameter and a True flag.
                                    ' Every earlier sphere gets the middle rail diameter and
                                    ' False, matching the notch sizes in the AngleBase branch.
                                    If i = m_lstSpherePoints.Count - 1 Then
                                        lstBlkObjectIDs.Add(DebugUtilities.AddSphere(tr, blockTblRec, Common.GetAcadPointFromASPoint(sP), BallDiameter / 2, m_dHRDia, dAngle, dXPos, True))
                                        ' A point is also left at each sphere centre.
                                        lstBlkObjectIDs.Add(DebugUtilities.AddDBPoint(tr, blockTblRec, Common.GetAcadPointFromASPoint(sP)))
                                    Else
                                        lstBlkObjectIDs.Add(DebugUtilities.AddSphere(tr, blockTblRec, Common.GetAcadPointFromASPoint(sP), BallDiameter / 2, m_dMRDia, dAngle, dXPos, False))
                                        lstBlkObjectIDs.Add(DebugUtilities.AddDBPoint(tr, blockTblRec, Common.GetAcadPointFromASPoint(sP)))
                                    End If
                                Next
                                blkIsCreated = True
                            End If
                        End If
                    End If
                End If
            End If
            If blkIsCreated Then
                tr.Commit()
            Else
                tr.Abort()
            End If


        End Using

        ' Restores the document's previous database on the success path. The Catch block covers
        ' the failure path.
        MyDoc.CurrentCADDatabase = SaveDB
        Return MyOpenDB

    End Function

    ''' <summary>
    ''' Adjustment is the sphere offset. Segment i ends Adjustment below sphere i, and for i &gt; 0
    ''' it starts Adjustment above sphere i−1. Example: spheres at 500 and 1000, Adjustment 20 and
    ''' StartValue 0 give segments 0→480 and 520→980. Any post type without a Case builds nothing.
    ''' </summary>
    Private Sub CreatePostElements(ByRef MyEntObjectIDs As List(Of ObjectId), ByRef HandRailAngle As Double, ByVal Adjustment As Double)
        Select Case m_PostType
            Case Norvolio_Enums.mwPostType.mwPostType_AngleBase
                ' This equals Thickness / cos(angle), the vertical height of the sloped plate.
                ' Example: 10 at 0.5236 rad (30°) gives about 11.55. An angle of 0 gives Infinity
                ' × 0, which is NaN.
                Dim ThickOffset As Double = m_dThickness / Math.Sin(m_dSlopingAngle) * Math.Tan(m_dSlopingAngle)
                ' HandRailAngle is ByRef, so this also changes the angle the caller later passes
                ' to AddSphere.
                HandRailAngle = HandRailAngle - m_dSlopingAngle
                ' The plate origin is the local origin moved by the X, Y and Z offsets along the
                ' local axes. The other branches use the same expression.
                Dim pPlateOrigin As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(m_ptOrigin, m_vXAxis, m_dXOffset), m_vYAxis, m_dYOffset), m_vZAxis, m_dZOffset)
                ' Y × normal lies in the plate plane at right angles to Y. It sets the slope
                ' offset direction and the notch direction below.
                Dim vTempVector As Vector3d = m_vYAxis.CrossProduct(m_pPlatePlane.Normal)
                ' Only the normal of the incoming PlatePlane is kept. The plane is rebuilt at the
                ' offset plate origin, moved back by SlopingOffset along the in-plane direction
                ' perpendicular to Y. PlatePlane returns this new plane afterwards.
                m_pPlatePlane = New Plane(GeometryFunctions.GetPointInDirection(pPlateOrigin, vTempVector, -m_dSlopingOffset), m_pPlatePlane.Normal)
                ' Width is passed before Length here, the reverse of the other plate branches.
                Dim ConPlate As Plate = New Plate(m_pPlatePlane, m_pPlatePlane.Origin, m_dWidth, m_dLength)
                ConPlate.Thickness = m_dThickness
                ConPlate.Portioning = 0
                ConPlate.Material = m_sMaterial
                ConPlate.Role = c_Post_Role
                ' Every part this class creates has all four numbering and BOM flags turned off.
                ConPlate.MainPartUsedForNumbering = False
                ConPlate.SinglePartUsedForNumbering = False
                ConPlate.MainPartUsedForBOM = False
                ConPlate.SinglePartUsedForBOM = False
                ConPlate.WriteToDb()
                ' Spacing and count go in Y-first here, so this grid is transposed relative to the
                ' Top, Side and SideOffset plates. The hole feature's ID is added before the
                ' plate's.
                MyEntObjectIDs.Add(CreateHolesInPlate(ConPlate, m_dDia, m_dDY, m_dDX, m_iNY, m_iNX))
                MyEntObjectIDs.Add(Common.GetAutoCADOID(ConPlate))
                ' The first segment starts ThickOffset above StartValue, so it begins above the
                ' sloped plate.
                Dim PrevPoint As Point3d = GeometryFunctions.GetPointInDirection(m_ptOrigin, m_vZAxis, StartValue + ThickOffset)
                For i As Integer = 0 To m_lstSpherePoints.Count - 1 Step 1
                    Dim ptTemp As Point3d = Nothing
                    If i = 0 Then
                        ptTemp = GeometryFunctions.GetPointInDirection(m_lstSpherePoints(i), Vector3d.kZAxis, -Adjustment)
                    Else
                        ptTemp = GeometryFunctions.GetPointInDirection(m_lstSpherePoints(i), Vector3d.kZAxis, -Adjustment)
                        ' Moves the start from Adjustment below the previous sphere to Adjustment
                        ' above it, giving a gap of 2 × Adjustment around each sphere centre.
                        PrevPoint = GeometryFunctions.GetPointInDirection(PrevPoint, Vector3d.kZAxis, Adjustment * 2)
                    End If

                    Dim sbPostPartial As StraightBeam = New StraightBeam(m_sProfileName, PrevPoint, ptTemp, m_vYAxis)
                    sbPostPartial.Role = c_Post_Role
                    sbPostPartial.Material = m_sMaterial
                    sbPostPartial.MainPartUsedForNumbering = False
                    sbPostPartial.SinglePartUsedForNumbering = False
                    sbPostPartial.MainPartUsedForBOM = False
                    sbPostPartial.SinglePartUsedForBOM = False
                    sbPostPartial.WriteToDb()
                    ' The notch radius is half the rail diameter plus 4, which leaves 2 of
                    ' clearance per side. For example, a rail of 42.4 gives 23.2. The last sphere
                    ' takes the top rail.
                    Dim EndNotch As BeamMultiContourNotch = New BeamMultiContourNotch(sbPostPartial, Beam.eEnd.kEnd, m_lstSpherePoints(i), vTempVector, Vector3d.kYAxis, If(i = m_lstSpherePoints.Count - 1, (m_dHRDia + 4) / 2, (m_dMRDia + 4) / 2))
                    EndNotch.ReprMode = 0
                    sbPostPartial.AddFeature(EndNotch)
                    sbPostPartial.ReprMode = 1
                    MyEntObjectIDs.Add(Common.GetAutoCADOID(EndNotch))
                    If i > 0 Then
                        ' Centred on the previous sphere (PrevPoint − Adjustment). It always uses
                        ' the middle rail size, because the sphere below a segment is never the
                        ' last one in the list.
                        Dim StartNotch As BeamMultiContourNotch = New BeamMultiContourNotch(sbPostPartial, Beam.eEnd.kStart, GeometryFunctions.GetPointInDirection(PrevPoint, Vector3d.kZAxis, -Adjustment), vTempVector, Vector3d.kYAxis, (m_dMRDia + 4) / 2)
                        StartNotch.ReprMode = 0
                        sbPostPartial.AddFeature(StartNotch)
                        sbPostPartial.ReprMode = 1
                        MyEntObjectIDs.Add(Common.GetAutoCADOID(StartNotch))
                    End If
                    PrevPoint = ptTemp
                    ' Only the first segment is cut at the plate. The cut plane passes ThickOffset
                    ' above the plate origin and uses the plate normal, trimming the segment's
                    ' start.
                    If i = 0 Then
                        Dim Shortening As BeamShortening = New BeamShortening()
                        sbPostPartial.AddFeature(Shortening)
                        Shortening.ReprMode = 0
                        Shortening.Set(GeometryFunctions.GetPointInDirection(pPlateOrigin, m_vZAxis, ThickOffset), m_pPlatePlane.Normal, Beam.eEnd.kStart)
                        MyEntObjectIDs.Add(Common.GetAutoCADOID(Shortening))
                    End If
                    MyEntObjectIDs.Add(Common.GetAutoCADOID(sbPostPartial))
                Next
            ' No notches here. The first segment starts at plate thickness above the origin, and
            ' the plate is built after the beams and the optional bracket.
            Case Norvolio_Enums.mwPostType.mwPostType_Top
                Dim PrevPoint As Point3d = GeometryFunctions.GetPointInDirection(m_ptOrigin, m_vZAxis, m_dThickness)

                For i As Integer = 0 To m_lstSpherePoints.Count - 1 Step 1
                    Dim ptTemp As Point3d = Nothing
                    If i = 0 Then
                        ptTemp = GeometryFunctions.GetPointInDirection(m_lstSpherePoints(i), Vector3d.kZAxis, -Adjustment)
                    Else
                        ptTemp = GeometryFunctions.GetPointInDirection(m_lstSpherePoints(i), Vector3d.kZAxis, -Adjustment)
                        PrevPoint = GeometryFunctions.GetPointInDirection(PrevPoint, Vector3d.kZAxis, Adjustment * 2)
                    End If

                    Dim sbPostPartial As StraightBeam = New StraightBeam(m_sProfileName, PrevPoint, ptTemp, m_vYAxis)
                    sbPostPartial.Role = c_Post_Role
                    sbPostPartial.Material = m_sMaterial
                    sbPostPartial.MainPartUsedForNumbering = False
                    sbPostPartial.SinglePartUsedForNumbering = False
                    sbPostPartial.MainPartUsedForBOM = False
                    sbPostPartial.SinglePartUsedForBOM = False
                    sbPostPartial.WriteToDb()
                    MyEntObjectIDs.Add(Common.GetAutoCADOID(sbPostPartial))
                    PrevPoint = ptTemp
                Next
                If m_bCreateKP Then
                    Dim ListOfIds As New List(Of ObjectId)
                    If CreateKPBracket(ListOfIds) Then
                        MyEntObjectIDs.AddRange(ListOfIds)

                    End If
                End If
                ' Base Plate
                Dim pPlateOrigin As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(m_ptOrigin, m_vXAxis, m_dXOffset), m_vYAxis, m_dYOffset), m_vZAxis, m_dZOffset)
                ' The plate normal here is the reverse of the one passed in through PlatePlane.
                ' PlatePlane must be set before this call because its normal is read.
                m_pPlatePlane = New Plane(pPlateOrigin, GeometryFunctions.GetVectorInverse(m_pPlatePlane.Normal, False))
                Dim BasePlate As Plate = New Plate(m_pPlatePlane, pPlateOrigin, m_dLength, m_dWidth)
                BasePlate.Thickness = m_dThickness
                BasePlate.Portioning = 0
                BasePlate.Material = m_sMaterial
                BasePlate.Role = c_Post_Role
                BasePlate.MainPartUsedForNumbering = False
                BasePlate.SinglePartUsedForNumbering = False
                BasePlate.MainPartUsedForBOM = False
                BasePlate.SinglePartUsedForBOM = False
                BasePlate.WriteToDb()
                ' Unlike the AngleBase plate, spacings and counts are passed X-first.
                MyEntObjectIDs.Add(CreateHolesInPlate(BasePlate, m_dDia, m_dDX, m_dDY, m_iNX, m_iNY))
                MyEntObjectIDs.Add(Common.GetAutoCADOID(BasePlate))
            ' A plate is added only when its Length is positive. It uses the incoming normal
            ' unchanged and gets no holes.
            Case Norvolio_Enums.mwPostType.mwPostType_Through
                Dim prevPoint As Point3d = GeometryFunctions.GetPointInDirection(m_ptOrigin, m_vZAxis, StartValue)
                For i As Integer = 0 To m_lstSpherePoints.Count - 1 Step 1
                    Dim ptTemp As Point3d = Nothing
                    If i = 0 Then
                        ptTemp = GeometryFunctions.GetPointInDirection(m_lstSpherePoints(i), Vector3d.kZAxis, -Adjustment)
                    Else
                        ptTemp = GeometryFunctions.GetPointInDirection(m_lstSpherePoints(i), Vector3d.kZAxis, -Adjustment)
                        prevPoint = GeometryFunctions.GetPointInDirection(prevPoint, Vector3d.kZAxis, Adjustment * 2)
                    End If

                    Dim sbPostPartial As StraightBeam = New StraightBeam(m_sProfileName, prevPoint, ptTemp, m_vYAxis)

                    sbPostPartial.Role = c_Post_Role
                    sbPostPartial.Material = m_sMaterial
                    sbPostPartial.MainPartUsedForNumbering = False
                    sbPostPartial.SinglePartUsedForNumbering = False
                    sbPostPartial.MainPartUsedForBOM = False
                    sbPostPartial.SinglePartUsedForBOM = False
                    sbPostPartial.WriteToDb()
                    MyEntObjectIDs.Add(Common.GetAutoCADOID(sbPostPartial))
                    prevPoint = ptTemp
                Next
                If m_bCreateKP Then
                    Dim ListOfIds As New List(Of ObjectId)
                    If CreateKPBracket(ListOfIds) Then
                        MyEntObjectIDs.AddRange(ListOfIds)

                    End If
                End If
                If m_dLength > 0 Then
                    Dim pPlateOrigin As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(m_ptOrigin, m_vXAxis, m_dXOffset), m_vYAxis, m_dYOffset), m_vZAxis, m_dZOffset)
                    m_pPlatePlane = New Plane(pPlateOrigin, m_pPlatePlane.Normal)
                    Dim BasePlate As Plate = New Plate(m_pPlatePlane, pPlateOrigin, m_dLength, m_dWidth)
                    BasePlate.Thickness = m_dThickness
                    BasePlate.Portioning = 1
                    BasePlate.Material = m_sMaterial
                    BasePlate.Role = c_Post_Role
                    BasePlate.MainPartUsedForNumbering = False
                    BasePlate.SinglePartUsedForNumbering = False
                    BasePlate.MainPartUsedForBOM = False
                    BasePlate.SinglePartUsedForBOM = False
                    BasePlate.WriteToDb()
                    MyEntObjectIDs.Add(Common.GetAutoCADOID(BasePlate))
                End If

            ' The first segment starts half the plate width below StartValue.
            Case Norvolio_Enums.mwPostType.mwPostType_Side
                Dim ptProfileOrigin As Point3d = GeometryFunctions.GetPointInDirection(m_ptOrigin, m_vZAxis, StartValue - m_dWidth / 2)
                Dim SideBeam As StraightBeam = Nothing
                For i As Integer = 0 To m_lstSpherePoints.Count - 1 Step 1
                    Dim ptTemp As Point3d = Nothing
                    If i = 0 Then
                        ptTemp = GeometryFunctions.GetPointInDirection(m_lstSpherePoints(i), Vector3d.kZAxis, -Adjustment)
                    Else
                        ptTemp = GeometryFunctions.GetPointInDirection(m_lstSpherePoints(i), Vector3d.kZAxis, -Adjustment)
                        ptProfileOrigin = GeometryFunctions.GetPointInDirection(ptProfileOrigin, Vector3d.kZAxis, Adjustment * 2)
                    End If


                    Dim sbPostPartial As StraightBeam = New StraightBeam(m_sProfileName, ptProfileOrigin, ptTemp, m_vYAxis)
                    sbPostPartial.Role = c_Post_Role
                    sbPostPartial.Material = m_sMaterial
                    sbPostPartial.MainPartUsedForNumbering = False
                    sbPostPartial.SinglePartUsedForNumbering = False
                    sbPostPartial.MainPartUsedForBOM = False
                    sbPostPartial.SinglePartUsedForBOM = False
                    sbPostPartial.WriteToDb()
                    MyEntObjectIDs.Add(Common.GetAutoCADOID(sbPostPartial))
                    ptProfileOrigin = ptTemp
                    If i = 0 Then
                        ' The first segment's profile depth places the plate below. With no sphere
                        ' points, SideBeam stays Nothing and that placement throws a
                        ' NullReferenceException.
                        SideBeam = sbPostPartial
                    End If
                Next
                If m_bCreateKP Then
                    Dim ListOfIds As New List(Of ObjectId)
                    If CreateKPBracketSO(ListOfIds) Then
                        MyEntObjectIDs.AddRange(ListOfIds)

                    End If
                End If
                ' The plate is pushed a further half profile depth along Y, so it sits against the
                ' post face.
                Dim pPlateOrigin As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(m_ptOrigin, m_vXAxis, m_dXOffset), m_vYAxis, m_dYOffset + SideBeam.GetProfType().GetDSTVValues().H1 / 2), m_vZAxis, m_dZOffset)
                m_pPlatePlane = New Plane(pPlateOrigin, m_pPlatePlane.Normal)
                Dim BasePlate As Plate = New Plate(m_pPlatePlane, pPlateOrigin, m_dLength, m_dWidth)
                ' Recorded so CreatePostBlockDatabase can mark the plate origin.
                m_ptExtraOrigin = pPlateOrigin
                BasePlate.Thickness = m_dThickness
                BasePlate.Portioning = 0
                BasePlate.Material = m_sMaterial
                BasePlate.Role = c_Post_Role
                BasePlate.MainPartUsedForNumbering = False
                BasePlate.SinglePartUsedForNumbering = False
                BasePlate.MainPartUsedForBOM = False
                BasePlate.SinglePartUsedForBOM = False
                BasePlate.WriteToDb()
                MyEntObjectIDs.Add(CreateHolesInPlate(BasePlate, m_dDia, m_dDX, m_dDY, m_iNX, m_iNY))
                MyEntObjectIDs.Add(Common.GetAutoCADOID(BasePlate))
            ' One bent PolyBeam runs from the plate up to just below the first sphere, and
            ' straight segments follow for the later spheres. Index 0 is read directly, so an
            ' empty sphere list throws.
            Case Norvolio_Enums.mwPostType.mwPostType_SideOffset
                Dim PolyBeam As PolyBeam = New PolyBeam(m_sProfileName, GetPostPolyLine(GeometryFunctions.GetPointInDirection(m_lstSpherePoints(0), Vector3d.kZAxis, -Adjustment)), m_vXAxis) 'm_vXAxis is X
                PolyBeam.Role = c_Post_Role
                PolyBeam.Material = m_sMaterial
                PolyBeam.MainPartUsedForNumbering = False
                PolyBeam.SinglePartUsedForNumbering = False
                PolyBeam.MainPartUsedForBOM = False
                PolyBeam.SinglePartUsedForBOM = False
                PolyBeam.WriteToDb()
                MyEntObjectIDs.Add(Common.GetAutoCADOID(PolyBeam))
                ' Starts at the PolyBeam's end. The first pass through the loop lifts it 2 ×
                ' Adjustment to just above the first sphere.
                Dim BallPoints As Point3d = GeometryFunctions.GetPointInDirection(m_lstSpherePoints(0), Vector3d.kZAxis, -Adjustment)
                For i As Integer = 1 To m_lstSpherePoints.Count - 1 Step 1
                    Dim ptTemp As Point3d = Nothing
                    If i = 0 Then
                        ptTemp = GeometryFunctions.GetPointInDirection(m_lstSpherePoints(i), Vector3d.kZAxis, -Adjustment)
                    Else
                        ptTemp = GeometryFunctions.GetPointInDirection(m_lstSpherePoints(i), Vector3d.kZAxis, -Adjustment)
                        BallPoints = GeometryFunctions.GetPointInDirection(BallPoints, Vector3d.kZAxis, Adjustment * 2)
                    End If


                    Dim sbPostPartial As StraightBeam = New StraightBeam(m_sProfileName, BallPoints, ptTemp, m_vYAxis)
                    sbPostPartial.Role = c_Post_Role
                    sbPostPartial.Material = m_sMaterial
                    sbPostPartial.MainPartUsedForNumbering = False
                    sbPostPartial.SinglePartUsedForNumbering = False
                    sbPostPartial.MainPartUsedForBOM = False
                    sbPostPartial.SinglePartUsedForBOM = False
                    sbPostPartial.WriteToDb()
                    MyEntObjectIDs.Add(Common.GetAutoCADOID(sbPostPartial))
                    BallPoints = ptTemp

                Next
                If m_bCreateKP Then
                    Dim ListOfIds As New List(Of ObjectId)
                    If CreateKPBracketSO(ListOfIds) Then
                        MyEntObjectIDs.AddRange(ListOfIds)

                    End If
                End If
                Dim pPlateOrigin As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(m_ptOrigin, m_vXAxis, m_dXOffset), m_vYAxis, m_dYOffset), m_vZAxis, m_dZOffset)
                m_pPlatePlane = New Plane(pPlateOrigin, m_pPlatePlane.Normal)
                Dim BasePlate As Plate = New Plate(m_pPlatePlane, pPlateOrigin, m_dLength, m_dWidth)
                m_ptExtraOrigin = pPlateOrigin
                BasePlate.Thickness = m_dThickness
                BasePlate.Portioning = 0
                BasePlate.Material = m_sMaterial
                BasePlate.Role = c_Post_Role
                BasePlate.MainPartUsedForNumbering = False
                BasePlate.SinglePartUsedForNumbering = False
                BasePlate.MainPartUsedForBOM = False
                BasePlate.SinglePartUsedForBOM = False
                BasePlate.WriteToDb()
                MyEntObjectIDs.Add(CreateHolesInPlate(BasePlate, m_dDia, m_dDX, m_dDY, m_iNX, m_iNY))
                MyEntObjectIDs.Add(Common.GetAutoCADOID(BasePlate))
            Case Else

        End Select
    End Sub

    ''' <summary>
    ''' This is the side-mounted bracket. It is mirrored from CreateKPBracket: the Side value maps
    ''' to the opposite X direction, it moves along +Y, the top plate faces +Y, and the holes start
    ''' at m_dKPHoleXOffset. Returns True only when the top plate and its holes were created.
    ''' </summary>
    Private Function CreateKPBracketSO(ByRef CreatedObjectIDs As List(Of ObjectId)) As Boolean
        Dim ProfType As ProfileType = ProfilesManager.GetProfileType(New ProfileName(m_sProfileName))
        ' Half the profile depth, so the bracket is placed on the post surface along vDir.
        Dim OffsetY As Double = ProfType.GetDSTVValues.H1 / 2
        Dim bIsCreated As Boolean = False
        Dim ptDummy As Point3d = Nothing
        Dim ptDummy2 As Point3d = Nothing
        Dim vDir As Vector3d = If(m_iKPSide > 1, Vector3d.kXAxis, GeometryFunctions.GetVectorInverse(Vector3d.kXAxis, False))
        Dim PointAtZ As Point3d = GeometryFunctions.GetPointInDirection(m_ptOrigin, Vector3d.kZAxis, m_iVertOffset)
        PointAtZ = GeometryFunctions.GetPointInDirection(PointAtZ, vDir, OffsetY)
        ' The bracket centre moves OffsetFront − Thickness − LongLeg/2 along Y. Example: 100 − 10
        ' − 60 = 30.
        PointAtZ = GeometryFunctions.GetPointInDirection(PointAtZ, Vector3d.kYAxis, m_dKPOffsetFront - m_dKPThickness - m_dKPLongLeg / 2)
        ' Create Bracket
        Dim Bracket As Plate = New Plate(New Plane(PointAtZ, vDir), GetPointsFromLengthWidthAtPoint(PointAtZ, m_dKPLongLeg, m_dKPwidth, Vector3d.kYAxis, Vector3d.kZAxis, ptDummy), m_dKPThickness)
        If Not IsNothing(Bracket) Then
            Bracket.Role = c_Post_Role
            Bracket.Material = m_sMaterial
            Bracket.Portioning = 1
            Bracket.MainPartUsedForNumbering = False
            Bracket.SinglePartUsedForNumbering = False
            Bracket.MainPartUsedForBOM = False
            Bracket.SinglePartUsedForBOM = False
            Bracket.WriteToDb()

            CreatedObjectIDs.Add(Common.GetAutoCADOID(Bracket))
            ' Create Top Plate
            Dim PointAtXSide As Point3d = GeometryFunctions.GetPointInDirection(PointAtZ, vDir, m_dKPShortLeg / 2)
            Dim OriginHoles As Point3d = GeometryFunctions.GetPointInDirection(PointAtZ, vDir, m_dKPHoleXOffset)
            PointAtXSide = GeometryFunctions.GetPointInDirection(PointAtXSide, Vector3d.kYAxis, m_dKPLongLeg / 2)
            Dim TopPlate As Plate = New Plate(New Plane(PointAtXSide, Vector3d.kYAxis), GetPointsFromLengthWidthAtPoint(PointAtXSide, m_dKPShortLeg, m_dKPwidth, vDir, Vector3d.kZAxis, ptDummy2), m_dKPThickness)
            If Not IsNothing(TopPlate) Then
                TopPlate.Role = c_Post_Role ' There is only one final object
                TopPlate.Material = m_sMaterial
                TopPlate.Portioning = 1
                TopPlate.MainPartUsedForNumbering = False
                TopPlate.SinglePartUsedForNumbering = False
                TopPlate.MainPartUsedForBOM = False
                TopPlate.SinglePartUsedForBOM = False
                TopPlate.WriteToDb()
                Dim CSH As Matrix3d = New Matrix3d
                ' The hole origin is projected onto the top plate's plane. X is vDir, Y is Z, and
                ' the normal is vDir × Z, so the hole column runs vertically.
                CSH.SetCoordSystem(OriginHoles.OrthoProject(New Plane(PointAtXSide, Vector3d.kYAxis)), vDir, Vector3d.kZAxis, vDir.CrossProduct(Vector3d.kZAxis))
                ' A single column of m_iKPYCount slotted holes spaced m_dKPYSpace apart. The X
                ' spacing of 1 separates nothing, since there is only one column.
                CreatedObjectIDs.Add(CreateHolesInPlate(TopPlate, CSH, m_dKPDia, 1, m_dKPYSpace, 1, m_iKPYCount))
                CreatedObjectIDs.Add(Common.GetAutoCADOID(TopPlate))
                bIsCreated = True
            End If
        End If
        Return bIsCreated
    End Function

    ''' <summary>
    ''' This is the post-mounted bracket. Side values greater than 1 map to −X, and the bracket is
    ''' moved along −Y. Returns True only after the top plate and its holes are written.
    ''' </summary>
    Private Function CreateKPBracket(ByRef CreatedObjectIDs As List(Of ObjectId)) As Boolean
        Dim ProfType As ProfileType = ProfilesManager.GetProfileType(New ProfileName(m_sProfileName))
        Dim OffsetY As Double = ProfType.GetDSTVValues.H1 / 2
        Dim bIsCreated As Boolean = False
        Dim ptDummy As Point3d = Nothing
        Dim ptDummy2 As Point3d = Nothing
        Dim vDir As Vector3d = If(m_iKPSide > 1, GeometryFunctions.GetVectorInverse(Vector3d.kXAxis, False), Vector3d.kXAxis)
        Dim PointAtZ As Point3d = GeometryFunctions.GetPointInDirection(m_ptOrigin, Vector3d.kZAxis, m_iVertOffset)
        PointAtZ = GeometryFunctions.GetPointInDirection(PointAtZ, vDir, OffsetY)
        ' Same offset as the side-mounted version, but along −Y.
        PointAtZ = GeometryFunctions.GetPointInDirection(PointAtZ, GeometryFunctions.GetVectorInverse(Vector3d.kYAxis, False), m_dKPOffsetFront - m_dKPThickness - m_dKPLongLeg / 2)
        ' Create Bracket
        Dim Bracket As Plate = New Plate(New Plane(PointAtZ, vDir), GetPointsFromLengthWidthAtPoint(PointAtZ, m_dKPLongLeg, m_dKPwidth, Vector3d.kYAxis, Vector3d.kZAxis, ptDummy), m_dKPThickness)
        If Not IsNothing(Bracket) Then
            Bracket.Role = c_Post_Role
            Bracket.Portioning = 1
            Bracket.Material = m_sMaterial
            Bracket.MainPartUsedForNumbering = False
            Bracket.SinglePartUsedForNumbering = False
            Bracket.MainPartUsedForBOM = False
            Bracket.SinglePartUsedForBOM = False
            Bracket.WriteToDb()

            CreatedObjectIDs.Add(Common.GetAutoCADOID(Bracket))
            ' Create Top Plate
            Dim PointAtXSide As Point3d = GeometryFunctions.GetPointInDirection(PointAtZ, vDir, m_dKPShortLeg / 2)
            Dim OriginHoles As Point3d = GeometryFunctions.GetPointInDirection(PointAtZ, vDir, m_dKPHoleXOffset)
            PointAtXSide = GeometryFunctions.GetPointInDirection(PointAtXSide, GeometryFunctions.GetVectorInverse(Vector3d.kYAxis, False), m_dKPLongLeg / 2)
            Dim TopPlate As Plate = New Plate(New Plane(PointAtXSide, GeometryFunctions.GetVectorInverse(Vector3d.kYAxis, False)), GetPointsFromLengthWidthAtPoint(PointAtXSide, m_dKPShortLeg, m_dKPwidth, vDir, Vector3d.kZAxis, ptDummy2), m_dKPThickness)
            If Not IsNothing(TopPlate) Then
                TopPlate.Role = c_Post_Role ' There is only one final object
                TopPlate.Material = m_sMaterial
                TopPlate.Portioning = 1
                TopPlate.MainPartUsedForNumbering = False
                TopPlate.SinglePartUsedForNumbering = False
                TopPlate.MainPartUsedForBOM = False
                TopPlate.SinglePartUsedForBOM = False
                TopPlate.WriteToDb()
                Dim CSH As Matrix3d = New Matrix3d
                ' The hole origin is the top plate centre moved one bracket thickness along vDir.
                ' m_dKPHoleXOffset is not used here.
                CSH.SetCoordSystem(GeometryFunctions.GetPointInDirection(PointAtXSide, vDir, m_dKPThickness), vDir, Vector3d.kZAxis, vDir.CrossProduct(Vector3d.kZAxis))
                CreatedObjectIDs.Add(CreateHolesInPlate(TopPlate, CSH, m_dKPDia, 1, m_dKPYSpace, 1, m_iKPYCount))
                CreatedObjectIDs.Add(Common.GetAutoCADOID(TopPlate))
                bIsCreated = True
            End If
        End If
        Return bIsCreated
    End Function

    ''' <summary>
    ''' Returns the four corners of a Length × Width rectangle centred on StartPoint, in the order
    ''' (+L/2,+W/2), (−L/2,+W/2), (−L/2,−W/2), (+L/2,−W/2). RelationShipPoint is the midpoint of the
    ''' last two corners. Example: L 120 and W 80 give (0,−40).
    ''' </summary>
    Private Function GetPointsFromLengthWidthAtPoint(ByVal StartPoint As Point3d, ByVal Length As Double, ByVal Width As Double, ByVal XVec As Vector3d, ByVal YVec As Vector3d, ByRef RelationShipPoint As Point3d) As Point3d()
        Dim lstPoints As New List(Of Point3d)
        lstPoints.Add(GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(StartPoint, XVec, Length / 2), YVec, Width / 2))
        lstPoints.Add(GeometryFunctions.GetPointInDirection(lstPoints(0), XVec, -Length))
        lstPoints.Add(GeometryFunctions.GetPointInDirection(lstPoints(1), YVec, -Width))
        lstPoints.Add(GeometryFunctions.GetPointInDirection(lstPoints(2), XVec, Length))
        RelationShipPoint = GeometryFunctions.GetMidPointBetween(lstPoints.Last, lstPoints(lstPoints.Count - 2))
        Return lstPoints.ToArray
    End Function

    ''' <summary>
    ''' Adds a hole feature in the plate's definition plane, arranged as an NX × NY rectangular grid
    ''' of round holes. Returns the hole feature's ID, not the plate's.
    ''' </summary>
    Private Function CreateHolesInPlate(ByRef ConPlate As Plate, ByVal Dia As Double, ByVal DX As Double, ByVal DY As Double, ByVal NX As Integer, ByVal NY As Integer) As ObjectId
        Dim ConnBase As New ConnectionHolePlate(ConPlate, ConPlate.GetDefinitionPlaneCS)
        ConPlate.AddFeature(ConnBase)
        Dim arranger As New RectangularArranger(New Matrix2d, DX, DY, NX, NY)
        ConnBase.Arranger = arranger
        Dim MyHole As New Hole(Dia)
        ConnBase.Hole = MyHole
        Return Common.GetAutoCADOID(ConnBase)
    End Function

    ''' <summary>
    ''' Like the other overload, but CSH replaces the coordinate system. The holes are slotted by
    ''' m_dKPSlotSize along the hole system's Y axis.
    ''' </summary>
    Private Function CreateHolesInPlate(ByRef ConPlate As Plate, ByVal CSH As Matrix3d, ByVal Dia As Double, ByVal DX As Double, ByVal DY As Double, ByVal NX As Integer, ByVal NY As Integer) As ObjectId
        Dim ConnBase As New ConnectionHolePlate(ConPlate, ConPlate.GetDefinitionPlaneCS)
        ConPlate.AddFeature(ConnBase)
        Dim arranger As New RectangularArranger(New Matrix2d, DX, DY, NX, NY)
        ConnBase.Arranger = arranger
        ConnBase.CS = CSH
        Dim MyHole As New SlottedHole(Dia, m_dKPSlotSize, SlottedHole.eDirection.kYAxis)
        ConnBase.Hole = MyHole
        Return Common.GetAutoCADOID(ConnBase)
    End Function

    ''' <summary>
    ''' The path is: the plate point at (Y offset, Z offset), then Y = 100 at the same height, then
    ''' 100 higher at Y = 0, then LastPoint. Example: YOffset 250 and ZOffset −50 give (0,250,−50),
    ''' (0,100,−50), (0,0,50). The fixed 100 offsets always bring vertex 2 onto the origin's Y line,
    ''' where the straight segments above stand.
    ''' </summary>
    Private Function GetPostPolyLine(ByVal LastPoint As Point3d) As Polyline3d
        Dim lstVertices As Point3d() = New Point3d(3) {}
        lstVertices(0) = New Point3d(GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(m_ptOrigin, m_vZAxis, m_dZOffset), m_vYAxis, m_dYOffset))
        lstVertices(1) = New Point3d(GeometryFunctions.GetPointInDirection(lstVertices(0), m_vYAxis, -m_dYOffset + 100))
        Dim ptVertexThree As Point3d = New Point3d(GeometryFunctions.GetPointInDirection(lstVertices(1), m_vZAxis, 100))
        lstVertices(2) = New Point3d(GeometryFunctions.GetPointInDirection(ptVertexThree, m_vYAxis, -100))
        lstVertices(3) = LastPoint

        Dim vi As VertexInfo() = New VertexInfo(3) {}
        For i As Integer = 0 To vi.Count - 1
            vi(i) = New VertexInfo()
        Next

        ' ptVertexThree lies exactly 100 from both vertex 1 and vertex 2, matching the 100 passed
        ' with it for the segment that leaves vertex 1. −X is passed as the vector.
        vi(1).Set(ptVertexThree, -m_vXAxis, 100, 0.0001)
        Return New Polyline3d(lstVertices, vi, False, True)
    End Function
End Class
