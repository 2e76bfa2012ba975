' Records objects created by a steel joint so the host application can track them, and supplies
' point, vector, plane and matrix helpers for joint geometry. The caller builds each object and
' passes it, with one shared CreatedObjectInformation list and one RoleIndex counter, to the
' matching FinalizeObjectAsCreatedObjectInformation overload. That overload stamps the role,
' writes most object types to the database, appends a record keyed "Role#index" and advances the
' counter. The bisector routine relies on GetPointInDirection and GetMidPointBetween.
' GetPlaneFromBeam decomposes a beam's CS matrix through GetMatrixOrigin and GetMatrixComponent.
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Steel
Imports DotNetRoots

Public Module FinaliseObjects
#Region "FinalizeObject"

    ''' <summary>
    ''' Every overload in this region follows the same contract: a Nothing object returns False and
    ''' leaves both arrCOI and RoleIndex untouched. Otherwise it sets Role, builds one record,
    ''' appends it and increments RoleIndex. This overload sends a single attribute id for beam
    ''' shortenings.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As BeamShortening, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        ' Stays False only on the Nothing path, so a False result means nothing was recorded and
        ' the counter was not consumed.
        Dim RetVal As Boolean = False
        If Not IsNothing(FinalObject) Then
            ' Change Role
            FinalObject.Role = Role

            ' Role is assigned before WriteToDb, so the database copy carries the new role rather
            ' than whatever the object had before.
            FinalObject.WriteToDb()

            ' The transfer id joins the role and the current counter value, e.g. Role "Shortening"
            ' with RoleIndex 2 gives "Shortening#2".
            Dim FinalCOI As CreatedObjectInformation = New CreatedObjectInformation With {
                .CreatedObject = FinalObject,
                .JointTransferId = Role & "#" & RoleIndex.ToString,
                .Attributes = {CType(63, eObjectsAttribute)}
            }
            ' arrCOI must already exist, since Add is called on it directly. Records are appended
            ' in call order, so the list order matches the order in which objects were finalised.
            arrCOI.Add(FinalCOI)
            ' RoleIndex is ByRef, so the caller's counter moves on. If one counter is shared
            ' across every call, no two records from the same run get the same suffix, even when
            ' they share a role.
            RoleIndex += 1

            RetVal = True
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Straight-beam overload. It follows the same steps as the shortening one but sends a list of
    ''' 42 attribute ids.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As StraightBeam, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim RetVal As Boolean = False
        If Not IsNothing(FinalObject) Then
            ' Change Role
            FinalObject.Role = Role

            ' Role is already set here, so the write stores the beam under its joint role before
            ' it is recorded.
            FinalObject.WriteToDb()

            ' The attribute array on the next lines is identical for StraightBeam and PolyBeam, so
            ' a change to one may need mirroring in the other.
            Dim FinalCOI As CreatedObjectInformation = New CreatedObjectInformation With {
                .CreatedObject = FinalObject,
                .JointTransferId = Role & "#" & RoleIndex.ToString,
                .Attributes = {CType(17, eObjectsAttribute), CType(81, eObjectsAttribute), CType(16, eObjectsAttribute), CType(80, eObjectsAttribute), CType(402, eObjectsAttribute), CType(400, eObjectsAttribute), CType(15, eObjectsAttribute), CType(10, eObjectsAttribute), CType(717, eObjectsAttribute), CType(716, eObjectsAttribute), CType(82, eObjectsAttribute), CType(18, eObjectsAttribute), CType(989, eObjectsAttribute), CType(987, eObjectsAttribute), CType(988, eObjectsAttribute), CType(600, eObjectsAttribute), CType(601, eObjectsAttribute), CType(603, eObjectsAttribute), CType(602, eObjectsAttribute), CType(606, eObjectsAttribute), CType(607, eObjectsAttribute), CType(604, eObjectsAttribute), CType(605, eObjectsAttribute), CType(351, eObjectsAttribute), CType(352, eObjectsAttribute), CType(353, eObjectsAttribute), CType(354, eObjectsAttribute), CType(355, eObjectsAttribute), CType(356, eObjectsAttribute), CType(357, eObjectsAttribute), CType(358, eObjectsAttribute), CType(359, eObjectsAttribute), CType(360, eObjectsAttribute), CType(708, eObjectsAttribute), CType(980, eObjectsAttribute), CType(982, eObjectsAttribute), CType(981, eObjectsAttribute), CType(983, eObjectsAttribute), CType(984, eObjectsAttribute), CType(985, eObjectsAttribute), CType(986, eObjectsAttribute), CType(401, eObjectsAttribute)}
            }
            ' Appended only after WriteToDb has returned, so an exception from the write leaves
            ' the list and the counter unchanged.
            arrCOI.Add(FinalCOI)
            RoleIndex += 1

            RetVal = True
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Bent-beam overload. Its attribute list is the straight-beam list of 42 ids with id 14 added
    ''' in front, 43 in total.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As BentBeam, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim RetVal As Boolean = False
        If Not IsNothing(FinalObject) Then
            ' Change Role
            FinalObject.Role = Role

            ' As in the other beam overloads, the role must be set before this write for the
            ' stored object to carry it.
            FinalObject.WriteToDb()

            ' Only the leading 14 differs from the straight-beam record, so keep the remaining ids
            ' in step with the StraightBeam overload when editing either.
            Dim FinalCOI As CreatedObjectInformation = New CreatedObjectInformation With {
                .CreatedObject = FinalObject,
                .JointTransferId = Role & "#" & RoleIndex.ToString,
                .Attributes = {CType(14, eObjectsAttribute), CType(17, eObjectsAttribute), CType(81, eObjectsAttribute), CType(16, eObjectsAttribute), CType(80, eObjectsAttribute), CType(402, eObjectsAttribute), CType(400, eObjectsAttribute), CType(15, eObjectsAttribute), CType(10, eObjectsAttribute), CType(717, eObjectsAttribute), CType(716, eObjectsAttribute), CType(82, eObjectsAttribute), CType(18, eObjectsAttribute), CType(989, eObjectsAttribute), CType(987, eObjectsAttribute), CType(988, eObjectsAttribute), CType(600, eObjectsAttribute), CType(601, eObjectsAttribute), CType(603, eObjectsAttribute), CType(602, eObjectsAttribute), CType(606, eObjectsAttribute), CType(607, eObjectsAttribute), CType(604, eObjectsAttribute), CType(605, eObjectsAttribute), CType(351, eObjectsAttribute), CType(352, eObjectsAttribute), CType(353, eObjectsAttribute), CType(354, eObjectsAttribute), CType(355, eObjectsAttribute), CType(356, eObjectsAttribute), CType(357, eObjectsAttribute), CType(358, eObjectsAttribute), CType(359, eObjectsAttribute), CType(360, eObjectsAttribute), CType(708, eObjectsAttribute), CType(980, eObjectsAttribute), CType(982, eObjectsAttribute), CType(981, eObjectsAttribute), CType(983, eObjectsAttribute), CType(984, eObjectsAttribute), CType(985, eObjectsAttribute), CType(986, eObjectsAttribute), CType(401, eObjectsAttribute)}
            }
            arrCOI.Add(FinalCOI)
            ' The counter advances once per recorded object regardless of type, so numbering runs
            ' across beams, plates and welds alike.
            RoleIndex += 1

            RetVal = True
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Poly-beam overload. It uses exactly the same 42 attribute ids, in the same order, as the
    ''' straight-beam overload.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As PolyBeam, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim RetVal As Boolean = False
        If Not IsNothing(FinalObject) Then
            ' Change Role
            FinalObject.Role = Role

            FinalObject.WriteToDb()

            ' The identifier format is shared with every overload, so ids from different object
            ' types never collide when one counter is used.
            Dim FinalCOI As CreatedObjectInformation = New CreatedObjectInformation With {
                .CreatedObject = FinalObject,
                .JointTransferId = Role & "#" & RoleIndex.ToString,
                .Attributes = {CType(17, eObjectsAttribute), CType(81, eObjectsAttribute), CType(16, eObjectsAttribute), CType(80, eObjectsAttribute), CType(402, eObjectsAttribute), CType(400, eObjectsAttribute), CType(15, eObjectsAttribute), CType(10, eObjectsAttribute), CType(717, eObjectsAttribute), CType(716, eObjectsAttribute), CType(82, eObjectsAttribute), CType(18, eObjectsAttribute), CType(989, eObjectsAttribute), CType(987, eObjectsAttribute), CType(988, eObjectsAttribute), CType(600, eObjectsAttribute), CType(601, eObjectsAttribute), CType(603, eObjectsAttribute), CType(602, eObjectsAttribute), CType(606, eObjectsAttribute), CType(607, eObjectsAttribute), CType(604, eObjectsAttribute), CType(605, eObjectsAttribute), CType(351, eObjectsAttribute), CType(352, eObjectsAttribute), CType(353, eObjectsAttribute), CType(354, eObjectsAttribute), CType(355, eObjectsAttribute), CType(356, eObjectsAttribute), CType(357, eObjectsAttribute), CType(358, eObjectsAttribute), CType(359, eObjectsAttribute), CType(360, eObjectsAttribute), CType(708, eObjectsAttribute), CType(980, eObjectsAttribute), CType(982, eObjectsAttribute), CType(981, eObjectsAttribute), CType(983, eObjectsAttribute), CType(984, eObjectsAttribute), CType(985, eObjectsAttribute), CType(986, eObjectsAttribute), CType(401, eObjectsAttribute)}
            }
            arrCOI.Add(FinalCOI)
            RoleIndex += 1

            RetVal = True
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Special-part overload. It sets Role but makes no WriteToDb call, so writing the object is
    ''' left entirely to the caller.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As SpecialPart, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim RetVal As Boolean = False
        If Not IsNothing(FinalObject) Then
            ' Change Role
            FinalObject.Role = Role

            ' This list of 35 ids contains 412 and 608, which appear in no other overload here,
            ' and omits the 717/716/989–987 group sent for beams.
            Dim FinalCOI As CreatedObjectInformation = New CreatedObjectInformation With {
                .CreatedObject = FinalObject,
                .JointTransferId = Role & "#" & RoleIndex.ToString,
                .Attributes = {CType(400, eObjectsAttribute), CType(15, eObjectsAttribute), CType(17, eObjectsAttribute), CType(81, eObjectsAttribute), CType(606, eObjectsAttribute), CType(607, eObjectsAttribute), CType(604, eObjectsAttribute), CType(605, eObjectsAttribute), CType(401, eObjectsAttribute), CType(412, eObjectsAttribute), CType(16, eObjectsAttribute), CType(80, eObjectsAttribute), CType(602, eObjectsAttribute), CType(603, eObjectsAttribute), CType(600, eObjectsAttribute), CType(601, eObjectsAttribute), CType(608, eObjectsAttribute), CType(351, eObjectsAttribute), CType(352, eObjectsAttribute), CType(353, eObjectsAttribute), CType(354, eObjectsAttribute), CType(355, eObjectsAttribute), CType(356, eObjectsAttribute), CType(357, eObjectsAttribute), CType(358, eObjectsAttribute), CType(359, eObjectsAttribute), CType(360, eObjectsAttribute), CType(708, eObjectsAttribute), CType(980, eObjectsAttribute), CType(982, eObjectsAttribute), CType(981, eObjectsAttribute), CType(983, eObjectsAttribute), CType(984, eObjectsAttribute), CType(985, eObjectsAttribute), CType(986, eObjectsAttribute)}
            }
            arrCOI.Add(FinalCOI)
            ' The counter is consumed even though nothing was written to the database in this
            ' overload.
            RoleIndex += 1

            RetVal = True
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Weld overload. It takes an extra MyFilerList holding the objects the weld is attached to.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As WeldPoint, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer, ByVal MyFilerList As FilerObject()) As Boolean
        Dim RetVal As Boolean = False
        If Not IsNothing(FinalObject) Then
            ' Change Role
            FinalObject.Role = Role

            ' The weld is written before Connect runs, so it already exists in the database when
            ' it is linked to MyFilerList.
            FinalObject.WriteToDb()
            ' Connects the weld to every object in MyFilerList using assembly location value 2 of
            ' AtomicElement.eAssemblyLocation. The code does not check whether the list is empty
            ' or Nothing.
            FinalObject.Connect(MyFilerList, CType(2, AtomicElement.eAssemblyLocation))

            ' Weld records use their own set of 26 ids, drawn mostly from the 200–254 and 380–383
            ' ranges, and share none with the beam lists.
            Dim FinalCOI As CreatedObjectInformation = New CreatedObjectInformation With {
                .CreatedObject = FinalObject,
                .JointTransferId = Role & "#" & RoleIndex.ToString,
                .Attributes = {CType(208, eObjectsAttribute), CType(207, eObjectsAttribute), CType(380, eObjectsAttribute), CType(381, eObjectsAttribute), CType(382, eObjectsAttribute), CType(383, eObjectsAttribute), CType(200, eObjectsAttribute), CType(206, eObjectsAttribute), CType(202, eObjectsAttribute), CType(247, eObjectsAttribute), CType(249, eObjectsAttribute), CType(245, eObjectsAttribute), CType(210, eObjectsAttribute), CType(252, eObjectsAttribute), CType(253, eObjectsAttribute), CType(251, eObjectsAttribute), CType(243, eObjectsAttribute), CType(254, eObjectsAttribute), CType(241, eObjectsAttribute), CType(250, eObjectsAttribute), CType(204, eObjectsAttribute), CType(205, eObjectsAttribute), CType(246, eObjectsAttribute), CType(248, eObjectsAttribute), CType(244, eObjectsAttribute), CType(242, eObjectsAttribute)}
            }
            arrCOI.Add(FinalCOI)
            RoleIndex += 1

            RetVal = True
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Bolt-pattern overload. Like the special-part one it sets Role without calling WriteToDb, and
    ''' it sends 22 attribute ids.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As InfinitMidScrewBoltPattern, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim RetVal As Boolean = False
        If Not IsNothing(FinalObject) Then
            ' Change Role
            FinalObject.Role = Role

            ' The transfer id still follows the "Role#index" pattern, so bolts are numbered in the
            ' same sequence as the other objects.
            Dim FinalCOI As CreatedObjectInformation = New CreatedObjectInformation With {
                .CreatedObject = FinalObject,
                .JointTransferId = Role & "#" & RoleIndex.ToString,
                .Attributes = {CType(20, eObjectsAttribute), CType(400, eObjectsAttribute), CType(402, eObjectsAttribute), CType(10, eObjectsAttribute), CType(401, eObjectsAttribute), CType(15, eObjectsAttribute), CType(600, eObjectsAttribute), CType(603, eObjectsAttribute), CType(602, eObjectsAttribute), CType(601, eObjectsAttribute), CType(90, eObjectsAttribute), CType(223, eObjectsAttribute), CType(351, eObjectsAttribute), CType(352, eObjectsAttribute), CType(353, eObjectsAttribute), CType(354, eObjectsAttribute), CType(355, eObjectsAttribute), CType(356, eObjectsAttribute), CType(357, eObjectsAttribute), CType(358, eObjectsAttribute), CType(359, eObjectsAttribute), CType(360, eObjectsAttribute)}
            }
            arrCOI.Add(FinalCOI)
            RoleIndex += 1

            RetVal = True
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Anchor-pattern overload. It writes the object and records a single attribute id, 851.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As AnchorPattern, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim RetVal As Boolean = False
        If Not IsNothing(FinalObject) Then
            ' Change Role
            FinalObject.Role = Role

            FinalObject.WriteToDb()

            ' Only one id is sent, so the record covers far fewer attributes than the beam or
            ' plate records.
            Dim FinalCOI As CreatedObjectInformation = New CreatedObjectInformation With {
                .CreatedObject = FinalObject,
                .JointTransferId = Role & "#" & RoleIndex.ToString,
                .Attributes = {CType(851, eObjectsAttribute)}
            }
            arrCOI.Add(FinalCOI)
            RoleIndex += 1

            RetVal = True
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Vertex-fillet feature overload. The feature is written and recorded with ids 1 and 2 only.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As PlateFeatVertFillet, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim RetVal As Boolean = False
        If Not IsNothing(FinalObject) Then
            ' Change Role
            FinalObject.Role = Role

            ' As with the other written objects, the role is applied before this write so the
            ' stored feature keeps it.
            FinalObject.WriteToDb()

            Dim FinalCOI As CreatedObjectInformation = New CreatedObjectInformation With {
                .CreatedObject = FinalObject,
                .JointTransferId = Role & "#" & RoleIndex.ToString,
                .Attributes = {CType(1, eObjectsAttribute), CType(2, eObjectsAttribute)}
            }
            arrCOI.Add(FinalCOI)
            RoleIndex += 1

            RetVal = True
        End If
        Return RetVal
    End Function

    ''' <summary>
    ''' Plate overload. It writes the plate and sends 47 attribute ids, including the plate-only
    ''' group 320–324, 700 and 720.
    ''' </summary>
    Public Function FinalizeObjectAsCreatedObjectInformation(ByRef FinalObject As Plate, ByRef arrCOI As List(Of CreatedObjectInformation), Role As String, ByRef RoleIndex As Integer) As Boolean
        Dim RetVal As Boolean = False
        If Not IsNothing(FinalObject) Then
            ' Change Role
            FinalObject.Role = Role

            FinalObject.WriteToDb()

            ' Shares the 351–360 and 980–986 blocks with the beam and special-part records, so
            ' edits to those blocks may apply across several overloads.
            Dim FinalCOI As CreatedObjectInformation = New CreatedObjectInformation With {
                .CreatedObject = FinalObject,
                .JointTransferId = Role & "#" & RoleIndex.ToString,
                .Attributes = {CType(324, eObjectsAttribute), CType(320, eObjectsAttribute), CType(400, eObjectsAttribute), CType(717, eObjectsAttribute), CType(15, eObjectsAttribute), CType(10, eObjectsAttribute), CType(323, eObjectsAttribute), CType(402, eObjectsAttribute), CType(17, eObjectsAttribute), CType(81, eObjectsAttribute), CType(14, eObjectsAttribute), CType(606, eObjectsAttribute), CType(607, eObjectsAttribute), CType(604, eObjectsAttribute), CType(605, eObjectsAttribute), CType(700, eObjectsAttribute), CType(401, eObjectsAttribute), CType(19, eObjectsAttribute), CType(82, eObjectsAttribute), CType(720, eObjectsAttribute), CType(16, eObjectsAttribute), CType(80, eObjectsAttribute), CType(602, eObjectsAttribute), CType(603, eObjectsAttribute), CType(600, eObjectsAttribute), CType(601, eObjectsAttribute), CType(28, eObjectsAttribute), CType(8, eObjectsAttribute), CType(322, eObjectsAttribute), CType(351, eObjectsAttribute), CType(352, eObjectsAttribute), CType(353, eObjectsAttribute), CType(354, eObjectsAttribute), CType(355, eObjectsAttribute), CType(356, eObjectsAttribute), CType(357, eObjectsAttribute), CType(358, eObjectsAttribute), CType(359, eObjectsAttribute), CType(360, eObjectsAttribute), CType(708, eObjectsAttribute), CType(980, eObjectsAttribute), CType(982, eObjectsAttribute), CType(981, eObjectsAttribute), CType(983, eObjectsAttribute), CType(984, eObjectsAttribute), CType(985, eObjectsAttribute), CType(986, eObjectsAttribute)}
            }
            arrCOI.Add(FinalCOI)
            RoleIndex += 1

            RetVal = True
        End If
        Return RetVal
    End Function

#End Region

End Module


''' <summary>
''' Stateless geometry helpers. Each function works only on its arguments and keeps no module-level
''' state.
''' </summary>
Public Module GeometryFunctions

    ''' <summary>
    ''' Returns a unit vector that is perpendicular to the angle bisector at IntersectingPoint and
    ''' lies in the plane of the three points. It steps 10 units along each arm from the
    ''' intersection, so both points are equally far from the vertex and the chord between them is
    ''' at right angles to the bisector.
    ''' </summary>
    Public Function GetBisectingPerpendicularVector(ByVal IntersectingPoint As Point3d, ByVal PointOnCurrentObject As Point3d, ByVal PointOnNextObject As Point3d) As Geometry.Vector3d
        ' Retrieve the perpendicular bisector between three points
        Dim LineVector1 As Vector3d = PointOnCurrentObject.Subtract(IntersectingPoint)
        ' Both arm vectors start at the intersection, so their lengths do not matter; only their
        ' directions reach GetPointInDirection.
        Dim LineVector2 As Vector3d = PointOnNextObject.Subtract(IntersectingPoint)
        ' First retrieve a point on each line direction and the midpoint between the two
        Dim PointOnCurrentVector As Point3d = GetPointInDirection(IntersectingPoint, LineVector1, 10)
        ' Example: with the intersection at (0,0,0), the current point at (5,0,0) and the next
        ' point at (0,7,0), this yields (10,0,0) and (0,10,0).
        Dim PointOnNextVector As Point3d = GetPointInDirection(IntersectingPoint, LineVector2, 10)

        ' For the example, the midpoint is (5,5,0). That point lies on the bisector because both
        ' arm points are 10 units from the vertex.
        Dim NormalMidPoint As Point3d = GetMidPointBetween(PointOnCurrentVector, PointOnNextVector)

        ' For the example, the result is (-5,5,0) normalised to about (-0.707,0.707,0). This
        ' points toward the next object's arm, and reversing the argument order reverses the sign.
        Return (PointOnNextVector.Subtract(NormalMidPoint).Normalize)
    End Function

    ''' <summary>
    ''' Moves OriginPoint by Distance along Direction. Only Direction's orientation counts, because
    ''' it is normalised first. A negative Distance moves backwards.
    ''' </summary>
    Public Function GetPointInDirection(ByVal OriginPoint As Point3d, ByVal Direction As Vector3d, ByVal Distance As Double) As Point3d
        Dim ReturnPoint As Point3d = New Point3d
        ' The result is a new point built from the coordinates, so the caller's OriginPoint is not
        ' shifted by the += below.
        ReturnPoint.Set(OriginPoint.x, OriginPoint.y, OriginPoint.z)

        ' A zero distance skips normalisation altogether and returns a plain copy of the origin,
        ' even when Direction has zero length.
        If Distance <> 0 Then
            Dim DirectionVector As Vector3d = Direction
            DirectionVector.Normalize()
            ' Example: an origin of (1,0,0), a direction of (0,5,0) and a distance of 10 give
            ' (1,10,0).
            ReturnPoint += DirectionVector * Distance
        End If
        Return ReturnPoint
    End Function

    ''' <summary>
    ''' Finds the point with the greatest perpendicular distance from TestPlane. MaxDistance is both
    ''' a threshold and an output: only distances strictly above its incoming value count, and on
    ''' return it holds the best distance found. Starting it at 0 accepts any point off the plane.
    ''' </summary>
    Public Function GetPointFarFromPlane(ByVal TestPoints As List(Of Point3d), ByVal TestPlane As Plane, ByRef MaxDistance As Double) As Point3d
        ' Stays Nothing when the list is empty or when no point beats the incoming MaxDistance, so
        ' callers must test the result.
        Dim RemotestPoint As Point3d = Nothing
        For Each TestPoint As Point3d In TestPoints
            Dim POP As Point3d = TestPoint.OrthoProject(TestPlane)
            ' A point whose projection comes back Nothing is skipped rather than treated as
            ' distance zero.
            If Not IsNothing(POP) Then
                Dim Dist As Double = TestPoint.DistanceTo(POP)
                ' A strict comparison means that on ties the earliest point in the list wins.
                ' Example: distances 3, 5, 5 with MaxDistance starting at 0 return the first point
                ' at 5.
                If Dist > MaxDistance Then
                    MaxDistance = Dist
                    RemotestPoint = New Point3d(TestPoint)
                End If
            End If
        Next
        ' The returned point is a new Point3d built from the list entry, not the entry itself.
        Return RemotestPoint
    End Function

    ''' <summary>
    ''' Mirror of GetPointFarFromPlane. MinDistance must start above the expected distances, e.g.
    ''' Double.MaxValue. If it starts at 0, no point can pass and the result is Nothing.
    ''' </summary>
    Public Function GetPointClosestFromPlane(ByVal TestPoints As List(Of Point3d), ByVal TestPlane As Plane, ByRef MinDistance As Double) As Point3d
        Dim ClosestPoint As Point3d = Nothing
        For Each TestPoint As Point3d In TestPoints
            Dim POP As Point3d = TestPoint.OrthoProject(TestPlane)
            If Not IsNothing(POP) Then
                Dim Dist As Double = TestPoint.DistanceTo(POP)
                ' Strict comparison again keeps the first of equally close points. Example:
                ' distances 4, 2, 2 starting from Double.MaxValue return the second point with
                ' MinDistance set to 2.
                If Dist < MinDistance Then
                    MinDistance = Dist
                    ClosestPoint = New Point3d(TestPoint)
                End If
            End If
        Next
        ' Nothing is returned for an empty list or when nothing undercut the starting MinDistance.
        Return ClosestPoint
    End Function

    ''' <summary>
    ''' Computes the midpoint by walking half the separation from OriginPoint along the unit
    ''' direction toward SecondPoint, rather than by averaging coordinates.
    ''' </summary>
    Public Function GetMidPointBetween(ByVal OriginPoint As Point3d, ByVal SecondPoint As Point3d) As Point3d
        Dim TempDirection As Vector3d = SecondPoint.Subtract(OriginPoint)
        TempDirection.Normalize()
        ' Example: (0,0,0) and (4,2,4) are 6 apart, so the walk is 3 along (2/3,1/3,2/3), giving
        ' (2,1,2).
        Return OriginPoint + OriginPoint.DistanceTo(SecondPoint) / 2 * TempDirection
    End Function

    ''' <summary>
    ''' Splits the matrix into origin and three axes, then returns the axis chosen by
    ''' WhichComponent. The origin is computed but discarded here.
    ''' </summary>
    Public Function GetMatrixComponent(ByVal passedMatrix As Matrix3d, ByVal WhichComponent As Norvolio_Enums.norvalin_eMatrixVectors) As Vector3d
        Dim ReturnComponent As Vector3d
        Dim ReturnOrigin As Point3d = New Point3d
        Dim XVector As Vector3d = New Vector3d
        Dim YVector As Vector3d = New Vector3d
        Dim ZVector As Vector3d = New Vector3d
        ' GetCoordSystem fills all four output arguments in one call, which is why every axis is
        ' created even though only one is returned.
        passedMatrix.GetCoordSystem(ReturnOrigin, XVector, YVector, ZVector)
        Select Case WhichComponent
            Case Norvolio_Enums.norvalin_eMatrixVectors.norvalin_XVector
                ReturnComponent = XVector
            Case Norvolio_Enums.norvalin_eMatrixVectors.norvalin_YVector
                ReturnComponent = YVector
            Case Norvolio_Enums.norvalin_eMatrixVectors.norvalin_ZVector
                ReturnComponent = ZVector
            ' Any enum value other than the three axes returns Nothing, so callers such as
            ' GetPlaneFromBeam pass on a Nothing normal.
            Case Else
                ReturnComponent = Nothing
        End Select
        Return ReturnComponent
    End Function

    ''' <summary>
    ''' Returns only the origin part of the matrix's coordinate system. The three axis outputs exist
    ''' just to satisfy GetCoordSystem.
    ''' </summary>
    Public Function GetMatrixOrigin(ByVal passedMatrix As Matrix3d) As Point3d
        Dim Origin As Point3d = New Point3d
        Dim XVector As Vector3d = New Vector3d
        Dim YVector As Vector3d = New Vector3d
        Dim ZVector As Vector3d = New Vector3d
        passedMatrix.GetCoordSystem(Origin, XVector, YVector, ZVector)
        Return Origin
    End Function

    ''' <summary>
    ''' Compares only the start-to-end directions of the two beams' system lines. Two parallel beams
    ''' that are offset sideways still return True, because position is never compared.
    ''' </summary>
    Public Function CheckBeamAlignByAxis(ByVal PassedBeam As Beam, ByVal SecondBeam As Beam) As Boolean
        Dim RetVal As Boolean = False
        ' Subtracting start from end makes the vector's length equal to the beam's system-line
        ' length, but IsParallelTo depends only on direction.
        Dim BV1 As Vector3d = PassedBeam.GetPointAtEnd.Subtract(PassedBeam.GetPointAtStart)
        Dim BV2 As Vector3d = SecondBeam.GetPointAtEnd.Subtract(SecondBeam.GetPointAtStart)
        ' The result is exactly what IsParallelTo reports for the two direction vectors; no
        ' tolerance is passed explicitly.
        If BV1.IsParallelTo(BV2) Then
            RetVal = True
        End If
        Return RetVal

    End Function
    ''' <summary>
    ''' Returns the opposite of RefVector, normalised to unit length when Normalise is True.
    ''' Example: (0,3,4) gives (0,-3,-4), or (0,-0.6,-0.8) when normalised.
    ''' </summary>
    Public Function GetVectorInverse(ByVal RefVector As Geometry.Vector3d, Optional ByVal Normalise As Boolean = False) As Geometry.Vector3d
        ' A new vector is built from RefVector before Negate, so the negation works on that new
        ' vector rather than the caller's.
        Dim ReturnVector As Geometry.Vector3d = New Vector3d(RefVector).Negate
        If Normalise Then
            ReturnVector.Normalize()
        End If
        Return ReturnVector
    End Function
    ''' <summary>
    ''' Returns the vector from SP to EP, whose length equals the distance between them.
    ''' </summary>
    Public Function GetVectorBetweenPoints(ByVal SP As Geometry.Point3d, ByVal EP As Geometry.Point3d) As Geometry.Vector3d
        'Function requires both start and end points or else will return null
        Dim RetVal As Boolean = True
        Dim ReturnVector As Geometry.Vector3d = Nothing
        ' Either argument comparing equal to Nothing disables the subtraction, and the function
        ' then returns Nothing.
        If SP = Nothing Then RetVal = False
        If EP = Nothing Then RetVal = False

        ' Example: SP (1,1,0) and EP (4,5,0) give (3,4,0), with length 5.
        If RetVal Then
            ReturnVector = EP.Subtract(SP)
        End If

        Return ReturnVector
    End Function
    ''' <summary>
    ''' Builds a plane through the beam's CS origin, using one CS axis as the plane normal.
    ''' </summary>
    Public Function GetPlaneFromBeam(ByVal passedBeam As Beam, ByVal WhichPlane As Norvolio_Enums.norvalin_eBeamPlanes) As Geometry.Plane
        Dim ReturnPlane As Geometry.Plane = Nothing
        Select Case WhichPlane
            Case Norvolio_Enums.norvalin_eBeamPlanes.norvalin_BeamWeb
                ' For the web plane, the beam's local Y axis is the normal.
                ReturnPlane = New Geometry.Plane(GetMatrixOrigin(passedBeam.CS), GetMatrixComponent(passedBeam.CS, Norvolio_Enums.norvalin_eMatrixVectors.norvalin_YVector))
            Case Norvolio_Enums.norvalin_eBeamPlanes.norvalin_BeamFlange
                ' For the flange plane, the local Z axis is the normal. Any other WhichPlane value
                ' leaves the result as Nothing.
                ReturnPlane = New Geometry.Plane(GetMatrixOrigin(passedBeam.CS), GetMatrixComponent(passedBeam.CS, Norvolio_Enums.norvalin_eMatrixVectors.norvalin_ZVector))
        End Select
        ' Callers must handle Nothing for unmatched enum values.
        Return ReturnPlane
    End Function
    ''' <summary>
    ''' Example: Math.PI gives 180 and Math.PI/2 gives 90.
    ''' </summary>
    Public Function ToDegrees(ByVal val As Double) As Double
        Return 180 / Math.PI * val
    End Function
    ''' <summary>
    ''' Example: 90 gives Math.PI/2, about 1.5708, and 180 gives Math.PI.
    ''' </summary>
    Public Function ToRadians(ByVal val As Double) As Double
        Return Math.PI / 180 * val
    End Function
    Public Function GetPointsWithRef(ByVal PassedBeam As StraightBeam, ByVal ReferencePoint As Geometry.Point3d) As List(Of Geometry.Point3d)
        Dim RetVal As New List(Of Geometry.Point3d)


        Return RetVal

    End Function
End Module
