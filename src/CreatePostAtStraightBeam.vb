' Builds handrail posts along an Advance Steel straight beam and places each one as a special
' part. The constructor opens the beam and checks its profile to find working planes, and
' FoundData reports whether that worked. PostData then loads the post, base plate, hole,
' kick-plate bracket and sphere settings from data rows into fields. Create reads those fields,
' passes them to CreatePostBase to build or reuse a post block, and inserts that block with
' CreateSpecialPart. Material, BallDiameter, RailDiameters and the optional SetPostPerpToBeam must
' be set before Create, because Create copies them at that point.
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DocumentManagement
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AutoCAD.DatabaseServices

Public Class CreatePostAtStraightBeam
	Private m_FoundData As Boolean
	Private m_ErrorMessageDataFind As String = "Yeah"
	Private m_SelectedObjectFiler As CADAccess.FilerObject
	''' <summary>
	''' Filled by GetPlanes in GetData.
	''' </summary>
	Private m_WorkingPlanes As New List(Of Plane)
	Private m_drPostDataRw As DataRow
	Private m_AMData As DataTable
	Private m_drKPData As DataRow = Nothing
	Private m_drKPGrtOffsetData As DataRow = Nothing
	''' <summary>
	''' Decided by KickPlateCreationData each time either kick-plate row is assigned, and read by
	''' Create to add the bracket data.
	''' </summary>
	Private m_bAddKickPlateBracket As Boolean = False
	Private m_bPostPerpToBeam As Boolean = False
	Private m_vOverridePostVector As Vector3d
	Private m_PostType As mwPostType
	Private m_PostName As String
	Private m_ProfileName As String = "AS-NZS Circular Hollow Section - CF C350L0#@§@#CHS 42.4x2.0"
	Private m_sMaterial As String
	Private m_ManualGauge As Double
	Private m_dThickness As Double
	Private m_dLength As Double
	Private m_dWidth As Double
	Private m_dXOffset As Double
	Private m_dYOffset As Double
	Private m_dZOffset As Double
	Private m_HalfOffset As Double
	''' <summary>
	''' Sideways shift of the insert point in Create; SetPostProperties sets it only for Side and
	''' SideOffset posts, so other post types keep zero.
	''' </summary>
	Private m_dOffset As Double
	Private m_dStartValue As Double
	Private m_dEndValue As Double
	Private m_dBallDiameter As Double
	Private m_dHRDia As Double
	Private m_dMRDia As Double
	Private m_dDia As Double
	Private m_iNX As Integer
	Private m_iNY As Integer
	Private m_dDX As Double
	Private m_dDY As Double
	''' <summary>
	''' Spacings parsed from column 17 of the post row; Create turns them into running sphere
	''' positions.
	''' </summary>
	Private m_listSphereLocations As New List(Of Double)

	''' <summary>
	''' Only a straight beam is read. A path beam, a plate or an id that fails to open leaves
	''' m_FoundData False.
	''' </summary>
	Sub New(ByVal BeamOID As CADLink.Database.ObjectId, Optional ByVal ManualGauge As Double = 0)
		m_SelectedObjectFiler = DatabaseManager.Open(BeamOID)
		m_ManualGauge = ManualGauge
		If Not IsNothing(m_SelectedObjectFiler) Then
			If m_SelectedObjectFiler.IsKindOf(FilerObject.eObjectType.kStraightBeam) Then
				Dim MyBeam As StraightBeam = m_SelectedObjectFiler
				GetData(MyBeam)
			ElseIf m_SelectedObjectFiler.IsKindOf(FilerObject.eObjectType.kPathBeam) Then
			ElseIf m_SelectedObjectFiler.IsKindOf(FilerObject.eObjectType.kPlate) Then
			End If
		End If
	End Sub

	Public WriteOnly Property Material As String
		Set(value As String)
			m_sMaterial = value
		End Set
	End Property

	''' <summary>
	''' Makes CreateSpecialPart orient the post from the beam direction instead of world Z.
	''' </summary>
	Public Sub SetPostPerpToBeam(ByVal vOverridePostVector As Vector3d)
		m_vOverridePostVector = vOverridePostVector
		m_bPostPerpToBeam = True
	End Sub

	''' <summary>
	''' Adds the accumulated status text and a line break to the caller's Message, then returns
	''' whether working planes were found.
	''' </summary>
	Public Function FoundData(ByRef Message As String) As Boolean
		Message += m_ErrorMessageDataFind + vbCrLf
		Return m_FoundData
	End Function

	Public WriteOnly Property BallDiameter As Double
		Set(value As Double)
			m_dBallDiameter = value
		End Set
	End Property

	Public Sub RailDiameters(ByVal HRDiameter As Double, ByVal MRDiameter As Double)
		m_dHRDia = HRDiameter
		m_dMRDia = MRDiameter
	End Sub

	Public Function PostData(ByVal DataRw As DataRow, ByVal PostProfile As String, ByVal AMPostData As DataTable, Optional ByVal KPPostData As DataRow = Nothing, Optional ByVal KPBGratingOffsetData As DataRow = Nothing) As List(Of Double)
		' The post row is assigned first because the two kick-plate setters below check it. KPData
		' is assigned last, so its call to KickPlateCreationData makes the final bracket decision.
		PostDataRw = DataRw
		KPGrtOffsetData = KPBGratingOffsetData
		KPData = KPPostData
		AMData = AMPostData
		' PlateDetails must run before SetPostProperties, because a SideOffset post takes its
		' offset from m_dYOffset.
		PlateDetails(DataRw(8), DataRw(6), DataRw(7), DataRw(9), DataRw(10), DataRw(11))
		HoleData(DataRw(12), DataRw(13), DataRw(14), DataRw(15), DataRw(16))
		SetPostProperties(DataRw(3), DataRw(2), PostProfile)
		StartValue = DataRw(4)
		EndValue = DataRw(5)
		' Entries that are not numbers are skipped. For example, "100,,abc,250" adds 100 and 250.
		' The list is not cleared here, so a second call appends to the values already stored.
		Dim splitValues() As String = Split(DataRw(17), ",")
		For Each i As String In splitValues
			Dim value As Double = 0
			If Double.TryParse(i, value) Then AddSphereLocation(value)
		Next
		Return m_listSphereLocations
	End Function

	Private WriteOnly Property AMData As DataTable
		Set(value As DataTable)
			m_AMData = value
		End Set
	End Property

	Private WriteOnly Property PostDataRw As DataRow
		Set(value As DataRow)
			m_drPostDataRw = value
		End Set
	End Property

	Private WriteOnly Property KPGrtOffsetData As DataRow
		Set(value As DataRow)
			m_drKPGrtOffsetData = value
			KickPlateCreationData()
		End Set
	End Property

	Private WriteOnly Property KPData As DataRow
		Set(value As DataRow)
			m_drKPData = value
			KickPlateCreationData()
		End Set
	End Property

	''' <summary>
	''' A bracket is added only when all of these hold: a post row exists, its PostToKPBack is -1 or
	''' more, both kick-plate rows exist, and the kick-plate Key is non-zero. If any of them fails,
	''' the flag is reset to False.
	''' </summary>
	Private Sub KickPlateCreationData()
		If Not IsNothing(m_drPostDataRw) Then
			If m_drPostDataRw.Item("PostToKPBack") > -1 Then
				If Not IsNothing(m_drKPGrtOffsetData) Then
					If Not IsNothing(m_drKPData) Then
						If m_drKPData.Item("Key") <> 0 Then
							m_bAddKickPlateBracket = True
						Else
							m_bAddKickPlateBracket = False
						End If
					Else
						m_bAddKickPlateBracket = False
					End If
				Else
					m_bAddKickPlateBracket = False
				End If
			Else
				m_bAddKickPlateBracket = False
			End If
		Else
			m_bAddKickPlateBracket = False
		End If
	End Sub

	Private Sub PlateDetails(ByVal Thickness As Double, ByVal Length As Double, ByVal Width As Double, ByVal XOffset As Double, ByVal YOffset As Double, ByVal ZOffset As Double)
		m_dThickness = Thickness
		m_dLength = Length
		m_dWidth = Width
		m_dXOffset = XOffset
		m_dYOffset = YOffset
		m_dZOffset = ZOffset
	End Sub

	Private Sub HoleData(ByVal Dia As Double, ByVal NX As Integer, ByVal NY As Integer, ByVal DX As Double, ByVal DY As Double)
		m_dDia = Dia
		m_iNX = NX
		m_iNY = NY
		m_dDX = DX
		m_dDY = DY
	End Sub

	Private Sub SetPostProperties(ByVal PostType As mwPostType, ByVal PostName As String, ByVal ProfileName As String)
		m_PostType = PostType
		m_PostName = PostName
		m_ProfileName = ProfileName
		' Get Pipe Offsets
		Dim pipeProfileType As ProfileType = ProfilesManager.GetProfileType(New ProfileName(m_ProfileName))
		' Half the profile's DSTV H1 value. A Side post is shifted by this amount.
		m_HalfOffset = pipeProfileType.GetDSTVValues.H1 / 2
		Select Case m_PostType
			Case mwPostType.mwPostType_Side
				m_dOffset = m_HalfOffset
			Case mwPostType.mwPostType_SideOffset
				m_dOffset = m_dYOffset
		End Select
	End Sub

	Public Property StartValue As Double
		Get
			Return m_dStartValue
		End Get
		Set(value As Double)
			m_dStartValue = value
		End Set
	End Property

	Private Property EndValue As Double
		Get
			Return m_dEndValue
		End Get
		Set(value As Double)
			m_dEndValue = value
		End Set
	End Property

	Private Sub AddSphereLocation(ByVal SphereLocation As Double)
		m_listSphereLocations.Add(SphereLocation)
	End Sub

	Public Function Create(ByVal InsertPoint As Point3d, ByVal DirectionReference As Vector3d, ByVal AMRefPlane As Plane, ByRef PostNumber As Integer, ByRef SP As SpecialPart, ByRef Created As Boolean) As CreatedObjectInformation
		Dim PostCreatedInformation As New CreatedObjectInformation
		Dim dAngleCorrection As Double = 0
		Dim dPostOffset As Double = 0
		' Without a reference plane, the angle correction and the post offset both stay 0 and
		' %ANGLE stays in the name.
		If Not IsNothing(AMRefPlane) Then
			Dim dAngleToPlane As Double = AMRefPlane.Normal.GetAngleTo(Plane.kXYPlane)
			Dim dAngleToPlane2 As Double = Math.PI / 2
			' This reduces to π/2 minus the angle between the plane and XY. For example, an angle
			' of π/6 gives a correction of π/3.
			dAngleCorrection = Math.PI - (dAngleToPlane + dAngleToPlane2)
			Dim dAngle As Double = Math.Round(ToDegrees(dAngleCorrection), 1)
			Dim sAngle As String = dAngle.ToString
			m_PostName = m_PostName.Replace("%ANGLE", sAngle)
			Dim SelectedPosts As New List(Of DataRow)
			' Rows whose AngleMin to AngleMax range contains the rounded angle and whose PostKeys
			' list holds this post's key are candidates.
			For Each posrw As DataRow In m_AMData.AsEnumerable
				If posrw.Item("AngleMin") <= sAngle And posrw.Item("AngleMax") > sAngle Then
					Dim s As String = posrw.Item("PostKeys").ToString
					' The trailing comma means every key in PostKeys, the last one included, must
					' be followed by a comma to be matched; the leading one keeps key 1 from
					' matching 11.
					Dim key As String = "," & m_drPostDataRw.Item("Key") & ","
					If ("," & s).Contains(key) Then
						SelectedPosts.Add(posrw)
					End If
				End If
			Next
			' The Offset of the first matching row is used; if no row matches, the offset stays 0.
			If SelectedPosts.Count > 0 Then
				dPostOffset = SelectedPosts.First.Item("Offset")
			End If
		End If
		Dim cp As New CreatePostBase(m_PostName)
		cp.Material = m_sMaterial
		cp(m_ProfileName) = m_PostType
		Select Case m_PostType
			Case mwPostType.mwPostType_Top, mwPostType.mwPostType_Through
				cp.PlatePlane = New Plane(New Point3d(0, 0, 0), Vector3d.kZAxis)
			Case mwPostType.mwPostType_SideOffset
				cp.PlatePlane = New Plane(New Point3d(0, 0, 0), Vector3d.kYAxis)
			Case mwPostType.mwPostType_Side
				cp.PlatePlane = New Plane(New Point3d(0, 0, 0), Vector3d.kYAxis)
			Case mwPostType.mwPostType_AngleBase
				' An AngleBase post needs a non-null AMRefPlane, because its plate lies on that
				' plane's normal.
				cp.PlatePlane = New Plane(New Point3d(0, 0, 0), AMRefPlane.Normal)
		End Select
		cp.StartValue = StartValue
		cp.EndValue = EndValue
		cp.PlateDetails(m_dThickness, m_dLength, m_dWidth, m_dXOffset, m_dYOffset, m_dZOffset, dPostOffset, dAngleCorrection)
		cp.HoleData(m_dDia, m_iNX, m_iNY, m_dDX, m_dDY)
		cp.CreateKP = m_bAddKickPlateBracket
		cp.BallDiameter = m_dBallDiameter
		cp.RailDiameters(m_dHRDia, m_dMRDia)
		' The three calls below read columns from both kick-plate rows. KickPlateCreationData sets
		' the flag only after checking that both rows are present.
		If m_bAddKickPlateBracket Then
			cp.KPData(m_drKPData.Item("LongLeg"), m_drKPData.Item("ShortLeg"), m_drPostDataRw.Item("PostToKPBack"), m_drPostDataRw.Item("PostToKPBrktToe"), m_drKPData.Item("Width"), m_drKPData.Item("Thickness"))
			cp.KPHoleData(m_drKPData.Item("HoleDia"), m_drKPData.Item("HoleSlotSize"), m_drKPData.Item("HealToHole"), m_drKPData.Item("DYDirection"), m_drKPData.Item("NYDirection"))
			cp.KPLocationData(m_drKPData.Item("Direction"), m_drKPGrtOffsetData.Item("OffsetToCentre"), m_drKPData.Item("BracketCode"), m_drKPGrtOffsetData.Item("OffsetCode"))
		End If
		' Each sphere point is a stored value plus the sum of all earlier values. For example,
		' [100, 250] gives 100 and then 350.
		Dim dOffset As Double = 0
		For Each sloc As Double In m_listSphereLocations
			cp.SpherePoint = sloc + dOffset
			dOffset += sloc
		Next
		' The insert point moves sideways by m_dOffset. For a direction along X, X cross Z is -Y,
		' so the negated vector shifts the point toward +Y.
		InsertPoint = GetPointInDirection(InsertPoint, DirectionReference.CrossProduct(Vector3d.kZAxis).Negate, m_dOffset)
		Dim BlockID As ObjectId = ObjectId.Null
		Dim AsDb As OpenDatabase = Nothing
		' An existing block is reused by its id. Otherwise a block database is built, and
		' CreateSpecialPart uses whichever of the two is set.
		If Not cp.BlockExist Then
			AsDb = cp.CreatePostBlockDatabase(DirectionReference)
		Else
			BlockID = cp.BlockID
		End If

		Created = CreateSpecialPart(BlockID, AsDb, cp.GetBlockName, InsertPoint, DirectionReference, cp.FinalPartBlockName.Replace("_", " "), PostNumber, m_sMaterial, m_drPostDataRw.Item("PostMass"), SP, PostCreatedInformation)
		If Created Then
			' PostNumber advances only when a part was created, so numbering stays continuous
			' across calls.
			PostNumber += 1
		End If
		Return PostCreatedInformation
	End Function

	''' <summary>
	''' Builds a coordinate system at the insert point, writes a special part with that system,
	''' attaches the block and fills in the part and joint information. It returns True whenever it
	''' returns normally.
	''' </summary>
	Private Function CreateSpecialPart(ByVal BlockID As ObjectId, ByVal AsDb As OpenDatabase, ByVal BlockName As String, ByVal OriginPoint As Point3d, ByVal XVector As Vector3d, ByVal ItemNumber As String, ByVal PostNumber As Integer, ByVal Mat As String, ByVal Mass As Double, ByRef SpecialPart As SpecialPart, ByRef PostInformation As CreatedObjectInformation) As Boolean
		Dim OriginalHorizontalPartVector As Vector3d = Vector3d.kZAxis
		' Set coordinate system.
		Dim Mat3D As New Matrix3d
		' By default the three axes are the post axis, the horizontal axis and world Z. For
		' XVector (1,0,0), the horizontal axis is (0,-1,0) and the post axis is (-1,0,0).
		Dim WantedHorizontalPartVector As Vector3d = XVector.CrossProduct(OriginalHorizontalPartVector)
		Dim WantedPostVector As Vector3d
		' In this mode the beam direction first serves as the post axis to derive a replacement
		' third axis. The post axis is then recomputed from that axis, so all three axes follow
		' the beam instead of world Z.
		If m_bPostPerpToBeam Then
			WantedPostVector = New Vector3d(XVector)
			OriginalHorizontalPartVector = GetVectorInverse(WantedPostVector.CrossProduct(WantedHorizontalPartVector), False).Normalize
			WantedPostVector = WantedHorizontalPartVector.CrossProduct(OriginalHorizontalPartVector)
		Else
			WantedPostVector = WantedHorizontalPartVector.CrossProduct(OriginalHorizontalPartVector)
		End If
		Mat3D.SetCoordSystem(OriginPoint, WantedPostVector.Normalize(), WantedHorizontalPartVector.Normalize(), OriginalHorizontalPartVector)
		SpecialPart = New SpecialPart(Mat3D)
		SpecialPart.WriteToDb()
		' BlockID is valid only when Create found an existing block; otherwise the block comes
		' from the newly built database by name.
		If BlockID.IsValid Then
			SpecialPart.SetBlock(New CADLink.Database.ObjectId(BlockID.OldId), 1)
		Else
			SpecialPart.SetFrom(AsDb, BlockName, False, 1)
		End If
		SpecialPart.ItemNumber = ItemNumber
		SpecialPart.Material = Mat
		SpecialPart.Scale = 1
		SpecialPart.Weight = Mass
		SpecialPart.Role = c_Post_Role

		PostInformation.CreatedObject = SpecialPart
		' For example, post number 5 gives c_Post_Role followed by "#5".
		PostInformation.JointTransferId = c_Post_Role & "#" & PostNumber.ToString
		' The fixed set of attribute ids recorded with the created object.
		PostInformation.Attributes = New eObjectsAttribute() {400, 15, 401, 17, 81, 606, 607, 604, 605, 412,
									  16, 80, 602, 603, 600, 601, 608, 351, 352, 353,
									  354, 355, 356, 357, 358, 359, 360, 708, 980, 982,
									  981, 983, 984, 985, 986}
		Return True

	End Function

	''' <summary>
	''' The gauge passed to GetPlanes depends on the profile type: a single angle uses half of W1
	''' (or half the manual gauge), an uneven angle uses W2, a T uses W1, and an I-beam uses half of
	''' B1. A positive manual gauge replaces the profile value. For example, an I-beam with B1 200
	''' and no manual gauge uses 100.
	''' </summary>
	Private Sub GetData(ByVal MyBeam As StraightBeam)
		Dim profType As ProfileDSTVValues = MyBeam.GetProfType.GetDSTVValues
		Select Case profType.DSTVType
			Case ProfileDSTVValues.eDSTVType.kAngle
				If GetPlanes(MyBeam, m_WorkingPlanes, 0, If(m_ManualGauge > 0, m_ManualGauge / 2, profType.W1 / 2), Nothing) Then
					m_ErrorMessageDataFind += "WorkingPlanes Found" + vbCrLf
					m_FoundData = True
				Else
					m_ErrorMessageDataFind += "Error in GetPlanes" + vbCrLf
				End If
			Case ProfileDSTVValues.eDSTVType.kUnevenAngle
				If GetPlanes(MyBeam, m_WorkingPlanes, 0, If(m_ManualGauge > 0, m_ManualGauge, profType.W2), Nothing) Then
					m_ErrorMessageDataFind += "WorkingPlanes Found" + vbCrLf
					m_FoundData = True
				Else
					m_ErrorMessageDataFind = "Error in GetPlanes" + vbCrLf
				End If
			Case ProfileDSTVValues.eDSTVType.kTSeries
				If GetPlanes(MyBeam, m_WorkingPlanes, 0, If(m_ManualGauge > 0, m_ManualGauge, profType.W1), Nothing) Then
					m_ErrorMessageDataFind += "WorkingPlanes Found" + vbCrLf
					m_FoundData = True
				Else
					m_ErrorMessageDataFind = "Error in GetPlanes" + vbCrLf
				End If
			Case ProfileDSTVValues.eDSTVType.kIBeam
				If GetPlanes(MyBeam, m_WorkingPlanes, 0, If(m_ManualGauge > 0, m_ManualGauge, profType.B1 / 2), Nothing) Then
					m_ErrorMessageDataFind += "WorkingPlanes Found" + vbCrLf
					m_FoundData = True
				Else
					m_ErrorMessageDataFind = "Error in GetPlanes" + vbCrLf
				End If
			' Any other profile type leaves m_FoundData False.
			Case Else
				m_ErrorMessageDataFind = "Profile Type Not Supported" + vbCrLf
		End Select

	End Sub


End Class
