' Builds a paneled handrail as an Advance Steel joint rule along a chain of beams that the user
' picks. Query asks for the beams and for a start and an end point, then groups the beams into
' line segments. A new segment starts at each bent beam, after a bent beam, and wherever straight
' beams stop being aligned. It then writes two user-defined control points and gives the joint the
' beams followed by those two points as its inputs. Save and Load keep the global settings and the
' per-segment data under "Seg_n_" keys, and Load hands the joint inputs back to the segments in
' that same order. CreateObjects pulls each segment back from its corners by CornerTol, then
' creates the posts, one rail per level for each panel and across each corner, and the kick
' plates, and passes all created records to the joint.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.ConstructionTypes
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
''' <summary>
''' The public fields below carry the rule's state between Query, Save, Load, GetRulePages and
''' CreateObjects, so a field that one of them writes is read by another.
''' </summary>
Public Class Norvolio_Paneled
    Implements IRule

#Region "Members"
    ''' <summary>
    ''' Backing field for JointId. Query, Load and CreateObjects open the joint through it with
    ''' DatabaseManager.Open.
    ''' </summary>
    Private mJointID As ObjectId = Nothing
    ''' <summary>
    ''' Key looked up in the RULE_Norvolio_HandrailType table by GetHandRailType. Load also copies
    ''' it onto every segment it rebuilds.
    ''' </summary>
    Public m_iHandrailType As Integer
    ''' <summary>
    ''' Distance subtracted from a rail end's offset by GetRailPoints, on levels below the top, when
    ''' that end's connection type is 1.
    ''' </summary>
    Public m_dRailInsertLength As Double
    ''' <summary>
    ''' Query first stores the raw picked points here, then overwrites them with the first segment's
    ''' start point and the last segment's projected end point.
    ''' </summary>
    Public m_ptStartPoint, m_ptEndPoint As Point3d

    ''' <summary>
    ''' Chooses the branch in both GetRailPoints overloads and is passed to Common.CreateRail. Only
    ''' value 1 adds extra points from GetCBPointsFromEnd at the top level.
    ''' </summary>
    Public m_iRailConType As Integer
    ''' <summary>
    ''' Load sets this to the larger of the saved value and the handrail type's StandardRadius, so
    ''' it never falls below the table value.
    ''' </summary>
    Public m_dStandardBendRadius As Double
    ''' <summary>
    ''' Weld setting that CreateObjects passes to every CreateRail and CreateKickPlate call,
    ''' together with m_dWeldSize.
    ''' </summary>
    Public m_iWeld As Integer
    Public m_dWeldSize As Double
    ''' <summary>
    ''' Main bolt set. It comes from the default table row or AstorSettings, is saved and loaded,
    ''' and is edited on the bolt page through the "BoltType", "BoltGrade", "BoltDiameter" and
    ''' "BoltSetName" keys.
    ''' </summary>
    Public m_sBoltType As String
    Public m_sBoltGrade As String
    Public m_sBoltSet As String
    Public m_dBoltDiam As Double
    Public m_dBoltHoleTol As Double

    ''' <summary>
    ''' Kick plate bolt set. CreateObjects binds these values into the BoltTo action used for kick
    ''' plates.
    ''' </summary>
    Public m_sBoltTypeKP As String
    Public m_sBoltGradeKP As String
    Public m_sBoltSetKP As String
    Public m_dBoltDiamKP As Double
    Public m_dBoltHoleTolKP As Double
    ''' <summary>
    ''' Cast to AtomicElement.eAssemblyLocation when CreateBoltAt connects a kick plate bolt
    ''' pattern.
    ''' </summary>
    Public m_iKPBoltFix As Integer

    ''' <summary>
    ''' Distance each segment stops short of a shared corner. CreateObjects writes it into the
    ''' neighbouring segments' EndOffset and StartOffset. The fixed fallback default is 300.
    ''' </summary>
    Public m_dCornerTol As Double

    Public m_iCurrentLineSegmentIndex As Integer
    ''' <summary>
    ''' Ordered segments of the handrail. Each one holds its own support beams, and every segment
    ''' after the first is linked to the one before it through SetPreviousSegData.
    ''' </summary>
    Public m_objLineSegs As New List(Of HandRail_linear_SegmentData)

    ''' <summary>
    ''' Number of beams picked in Query. It is saved as "BeamCount" and read back by Load.
    ''' </summary>
    Public m_iNoOfBeams As Integer

    ''' <summary>
    ''' Filled by Load with one entry per segment: the post index range that Save wrote from its
    ''' running counter across all segments.
    ''' </summary>
    Public m_lstPostIndexStart As New List(Of Integer)
    Public m_lstPostIndexEnd As New List(Of Integer)

#End Region


#Region "Query"

    ''' <summary>
    ''' Aborts with an InvalidOperationException when the selection or a point pick is cancelled or
    ''' empty, or when the two points coincide. The message text is read through AstCrtlDb.
    ''' </summary>
    Sub Query(UI As IUI) Implements IRule.Query
        Dim orFilterType = New Autodesk.AdvanceSteel.CADAccess.ClassTypeFilter()
        orFilterType.AppendAcceptedClass(FilerObject.eObjectType.kBeam)

        'Winskjett rail selection
        Dim nError As eUIErrorCodes = Nothing

        ' The error code is tested straight after the selection, so a right click, an empty
        ' selection or Escape stops the rule before any point is asked for.
        Dim RailPath As IEnumerable(Of FilerObject) = UI.SelectObjects(190040, nError)
            If nError = eUIErrorCodes.RightMouseClick OrElse nError = eUIErrorCodes.EmptySelection OrElse nError = eUIErrorCodes.Escape Then
                Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190041))
            End If

        'Select start point
        Dim StartPoint As Point3d = UI.AcquirePoint(False, New Point3d(0, 0, 0), True, True, 190042, nError)
        ' AcquirePoint returns Nothing when the pick does not complete, and the rule stops there.
        If StartPoint Is Nothing Then
            ' end sel
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190044))

        End If
        m_ptStartPoint = StartPoint
        Dim EndPoint As Point3d = UI.AcquirePoint(False, New Point3d(0, 0, 0), True, True, 190043, nError)
        If EndPoint Is Nothing Then
            ' end sel
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190044))
        End If
        m_ptEndPoint = EndPoint
        ' A start point equal to the end point would give a zero-length rail, so it is rejected
        ' here before any segment is built.
        If (EndPoint.Subtract(StartPoint)).IsZeroLength Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190045))
        End If

        ' Fills every global setting, from the Default row of the panel table when there is one
        ' and from fixed values otherwise.
        loadDefaultValues()

        ' Template segment. CreateNewSegment builds each segment as a copy of it, so every segment
        ' starts from the same values.
        Dim SegLoc As New HandRail_linear_SegmentData(0, 0, 1)
        ' Starts at -1 so that the first CreateNewSegment call links no previous segment and moves
        ' the index to 0.
        Dim SegIndex As Integer = -1

        m_iNoOfBeams = RailPath.Count
        ' Example of the grouping: beams A (straight), B (straight, aligned with A), C (bent) and
        ' D (straight) give segment 0 = {A, B}, segment 1 = {C} and segment 2 = {D}. B joins A
        ' because the two are aligned. C starts a new segment because it is bent. D starts another
        ' because the current segment's bent-beam count is 1.
        For i As Integer = 0 To RailPath.Count - 1
            If i = 0 Then
                CreateNewSegment(SegLoc, SegIndex)
                ' Only the first segment takes its start point from the user's pick and gets zero
                ' offsets at both ends. Later segments get their start from the link to the
                ' previous segment.
                m_objLineSegs(SegIndex).HRPostType = Norvolio_Enums.mwPostType.mwPostType_Top
                m_objLineSegs(SegIndex).StartPoint_Seg = m_ptStartPoint
                m_objLineSegs(SegIndex).StartOffset = 0
                m_objLineSegs(SegIndex).EndOffset = 0
                m_objLineSegs(SegIndex).ConnType_Start = 1
                m_objLineSegs(SegIndex).ConnType_End = 1

                ' The gauge is derived from the kind of the segment's first beam, using the same
                ' call each time a segment is created.
                m_objLineSegs(SegIndex).ManualGauge = Common.GetOffsetBasedOnObjectType(RailPath(i))
                ' Assigning AddSupportBeam appends the beam to the segment's support beams. It is
                ' used that way throughout this rule.
                m_objLineSegs(SegIndex).AddSupportBeam = RailPath(i)
                Continue For
            End If

            ' Bent beams are tested first. A bent beam is routed to the new-segment branch before
            ' the general kBeam test below can match it.
            Dim curBeam As FilerObject = RailPath.ElementAtOrDefault(i)

            ' CheckBeam is a Arc, we need to add a new segment
            ' else continue and add beams to last segment
            If curBeam.IsKindOf(Autodesk.AdvanceSteel.CADAccess.FilerObject.eObjectType.kBentBeam) Then
                ' new segment
                If m_objLineSegs.Count > 1 Then
                    ' The segment being closed finishes its start, previous and end points with
                    ' False. The last segment gets True after the loop.
                    m_objLineSegs(m_objLineSegs.Count - 1).InitialiseStartPreviousEndPoints(False)
                End If

                ' A bent beam always opens its own segment, with the same post type and connection
                ' types as the first segment.
                CreateNewSegment(SegLoc, SegIndex)
                m_objLineSegs(SegIndex).HRPostType = Norvolio_Enums.mwPostType.mwPostType_Top
                m_objLineSegs(SegIndex).ConnType_Start = 1
                m_objLineSegs(SegIndex).ConnType_End = 1

                m_objLineSegs(SegIndex).ManualGauge = Common.GetOffsetBasedOnObjectType(curBeam)
                m_objLineSegs(SegIndex).AddSupportBeam = curBeam


            ElseIf curBeam.IsKindOf(Autodesk.AdvanceSteel.CADAccess.FilerObject.eObjectType.kBeam) Then
                ' check if the new beam is a bent or straight beam

                If m_objLineSegs(SegIndex).SupportBeamCount(Norvolio_Enums.eMW_SupportBeamCountType.BentBeamCount) = 1 Then
                    'we need to add another segment
                    If m_objLineSegs.Count > 1 Then
                        ' A straight beam after a segment holding one bent beam must start a new
                        ' segment, so a bent beam never shares a segment with the straight beams
                        ' around it.
                        m_objLineSegs(m_objLineSegs.Count - 1).InitialiseStartPreviousEndPoints(False)
                    End If


                    CreateNewSegment(SegLoc, SegIndex)
                    m_objLineSegs(SegIndex).HRPostType = Norvolio_Enums.mwPostType.mwPostType_Top
                    m_objLineSegs(SegIndex).ConnType_Start = 1
                    m_objLineSegs(SegIndex).ConnType_End = 1

                    m_objLineSegs(SegIndex).ManualGauge = Common.GetOffsetBasedOnObjectType(curBeam)
                    m_objLineSegs(SegIndex).AddSupportBeam = curBeam

                ElseIf m_objLineSegs(SegIndex).SupportBeamCount(Norvolio_Enums.eMW_SupportBeamCountType.StraightBeamCount) > 0 Then
                    ' get last straight beam and compare it with new one, if they are not aligned, create a new segment
                    ' else continue and add beams to last segment
                    If GeometryFunctions.CheckBeamAlignByAxis(DirectCast(curBeam, Beam), m_objLineSegs(SegIndex).LastSupportBeam) = True Then
                        ' The new straight beam lies on the same axis as the last support beam, so
                        ' it stays in the current segment.
                        m_objLineSegs(SegIndex).AddSupportBeam = curBeam
                    Else
                        If m_objLineSegs.Count >= 1 Then
                            ' An alignment break closes the current segment and opens a new one
                            ' seeded with this beam.
                            m_objLineSegs.Last.InitialiseStartPreviousEndPoints(False)
                        End If

                        CreateNewSegment(SegLoc, SegIndex)
                        m_objLineSegs(SegIndex).HRPostType = Norvolio_Enums.mwPostType.mwPostType_Top
                        m_objLineSegs(SegIndex).ConnType_Start = 1
                        m_objLineSegs(SegIndex).ConnType_End = 1

                        m_objLineSegs(SegIndex).ManualGauge = Common.GetOffsetBasedOnObjectType(curBeam)
                        m_objLineSegs(SegIndex).AddSupportBeam = curBeam


                    End If
                Else
                    ' Reached when the current segment has no straight beams and its bent-beam
                    ' count is not 1. The beam is appended to that segment.
                    m_objLineSegs(SegIndex).AddSupportBeam = curBeam
                End If

            End If
        Next

        ' The last segment ends exactly at the picked end point, projected onto its beam work
        ' plane, with no offset.
        m_objLineSegs(SegIndex).EndOffset = 0
        m_objLineSegs(SegIndex).EndPoint_Seg = m_objLineSegs(SegIndex).GetPointOnBeamWorkPlane(m_ptEndPoint)

        ' Only the final segment is initialised with True; every earlier one was closed with False
        ' as it ended.
        m_objLineSegs(SegIndex).InitialiseStartPreviousEndPoints(True)
        ' Seeds PreviousSegmentLength with each segment's current length, so both saved length
        ' values start out equal.
        m_objLineSegs.ForEach(Sub(x) x.PreviousSegmentLength = x.SegmentLength)


        ' The control points use the computed segment points rather than the raw picks, so Load
        ' rebuilds from the same positions.
        m_ptStartPoint = m_objLineSegs(0).StartPoint_Seg
        m_ptEndPoint = m_objLineSegs(m_objLineSegs.Count - 1).EndPoint_Seg

        ' The points are written to the database so that they can be passed to the joint as input
        ' objects.
        Dim ctlPntStart As New UserDefinedPoint(m_ptStartPoint)
        ctlPntStart.WriteToDb()
        Dim ctlPntEnd As New UserDefinedPoint(m_ptEndPoint)
        ctlPntEnd.WriteToDb()

        ' Input order is the beams in pick order, then the start point, then the end point. Load
        ' depends on this order: it takes the last two inputs as the control points and hands out
        ' the leading inputs to segments in sequence.
        Dim ObjCollection = RailPath.Concat(New FilerObject() {ctlPntStart, ctlPntEnd})
        ' More than two inputs means at least one beam besides the two control points.
        If ObjCollection.Count > 2 Then
            Dim j As Autodesk.AdvanceSteel.ConstructionTypes.IJoint = CType(DatabaseManager.Open(JointId), IJoint)
            If Not IsNothing(j) Then
                ' Each input object gets the same value 1 in the parallel array.
                j.SetInputObjects(ObjCollection, Enumerable.Repeat(1, ObjCollection.Count).ToArray())
            End If
        Else
            ' With no beams beyond the two control points, no joint inputs are set and the rule
            ' stops with a message.
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190046))
        End If

    End Sub

#End Region

#Region "Save"

    Sub Save(Filer As IFiler) Implements IRule.Save
        ' Version 2 items include "PostPerp". Load reads that item only when the stored version is
        ' at least 2.
        Filer.WriteVersion(2)

        Filer.WriteItem(m_iHandrailType, "HandRailType")
        Filer.WriteItem(m_objLineSegs.Count, "SegmentCount")
        Filer.WriteItem(m_iNoOfBeams, "BeamCount")

        Filer.WriteItem(m_iRailConType, "RailConType")
        Filer.WriteItem(m_iWeld, "Weld")
        Filer.WriteItem(m_dWeldSize, "WeldSize")
        Filer.WriteItem(m_dRailInsertLength, "RailInsertLength")

        Filer.WriteItem(m_iKPBoltFix, "KPBoltFix")
        Filer.WriteItem(m_sBoltType, "BoltType")
        Filer.WriteItem(m_sBoltSet, "BoltSetName")
        Filer.WriteItem(m_sBoltGrade, "BoltGrade")
        Filer.WriteItem(m_dBoltDiam, "BoltDiameter")
        Filer.WriteItem(m_dBoltHoleTol, "BoltTol")

        Filer.WriteItem(m_sBoltTypeKP, "BoltTypeKP")
        Filer.WriteItem(m_sBoltSetKP, "BoltSetNameKP")
        Filer.WriteItem(m_sBoltGradeKP, "BoltGradeKP")
        Filer.WriteItem(m_dBoltDiamKP, "BoltDiameterKP")
        Filer.WriteItem(m_dBoltHoleTolKP, "BoltTolKP")

        Filer.WriteItem(m_dCornerTol, "CornerTol")
        Filer.WriteItem(m_dStandardBendRadius, "BendRadius")

        Filer.WriteItem(m_objLineSegs.Count, "SegmentCount")
            ' Running post index across all segments. For example, segments with 3 and 4 posts
            ' write Start 0 / End 3 for segment 0 and Start 3 / End 7 for segment 1.
            Dim postIndexLast As Integer = 0
            Dim SegmentIndex As Integer = 0
            For Each Seg_Z As HandRail_linear_SegmentData In m_objLineSegs

                ' Per-segment key prefix such as "Seg_0_". Load and GetRulePages build the same
                ' prefix, so the three must stay in step.
                Dim SegName As String = "Seg_" & SegmentIndex.ToString & "_"

                Filer.WriteItem(Seg_Z.PanelName, SegName & "PanelName")
                Filer.WriteItem(Seg_Z.Panelised, SegName & "Panelised")

                Filer.WriteItem(Seg_Z.ConnType_Start, SegName & "StartConType")
                Filer.WriteItem(Seg_Z.ConnType_End, SegName & "EndConType")
                Filer.WriteItem(Seg_Z.MaxPanelLength, SegName & "MaxPanelLength")
                Filer.WriteItem(Seg_Z.PhysicalClear, SegName & "PhysicalClear")
                Filer.WriteItem(Seg_Z.ManualGauge, SegName & "SegManualGauge")
                Filer.WriteItem(Seg_Z.SegmentLength, SegName & "SegmentLength")
                Filer.WriteItem(Seg_Z.PreviousSegmentLength, SegName & "PrevSegmentLength")

                Filer.WriteItem(Seg_Z.StartOffset, SegName & "StartOffset")
                Filer.WriteItem(Seg_Z.EndOffset, SegName & "EndOffset")

                Filer.WriteItem(Seg_Z.BendRadius, SegName & "BendRadius")
                Filer.WriteItem(Seg_Z.MaxSpacing, SegName & "MaxSpace")

                Filer.WriteItem(Seg_Z.BendLengthPrevious, SegName & "BendLength1")
                Filer.WriteItem(Seg_Z.BendLengthNext, SegName & "BendLength2")
                Filer.WriteItem(Seg_Z.PostHaveBeenMoved, SegName & "ManualMoved")

                Filer.WriteItem(Seg_Z.WhichBeam, SegName & "WhichBeam")
                Filer.WriteItem(Seg_Z.HRLocation, SegName & "HRLocation")

                Filer.WriteItem(Seg_Z.HRPostType, SegName & "HRPostType")

                Filer.WriteItem(Seg_Z.HRKPType, SegName & "HRKPType")
                Filer.WriteItem(Seg_Z.PostsPerpendicular, SegName & "PostPerp")
                Filer.WriteItem(Seg_Z.KPStartOffset, SegName & "KPStOffset")
                Filer.WriteItem(Seg_Z.KPEndOffset, SegName & "KPEdOffset")
                Filer.WriteItem(Seg_Z.KPVertOffset, SegName & "KPVertOffset")
                Filer.WriteItem(Seg_Z.KPFlip, SegName & "KPFlip")
                Filer.WriteItem(Seg_Z.KPWeld, SegName & "KPWeld")
                Filer.WriteItem(Seg_Z.HRKPProfile, SegName & "KPProfile")


                Filer.WriteItem(Seg_Z.PostCount, SegName & "PostCount")

                Filer.WriteItem(postIndexLast, SegName & "PostIndexStart")
                ' For each post, the distance returned by GetPostData is written under
                ' "Seg_n_Post-i_Distance". Load reads these back only when the posts were moved by
                ' hand.
                For i As Integer = 0 To Seg_Z.PostCount - 1
                    Dim dPostDistance As Double = 0
                    Dim myName As String = SegName & "Post-" & i.ToString & "_"

                    Seg_Z.GetPostData(i, dPostDistance)
                    Filer.WriteItem(dPostDistance, myName & "Distance")
                    postIndexLast += 1
                Next
                Filer.WriteItem(postIndexLast, SegName & "PostIndexEnd")

                ' The number of support beams per segment lets Load hand out exactly that many
                ' joint inputs to each segment, in order.
                Filer.WriteItem(Seg_Z.SupportBeamCount(Norvolio_Enums.eMW_SupportBeamCountType.AllBeamCount), SegName & "SupportBeamCount")

                SegmentIndex += 1
            Next


        End Sub

#End Region

#Region "Load"
    Sub Load(Filer As IFiler) Implements IRule.Load
        ' Inputs in the order Query set them: all beams, then the start control point, then the
        ' end control point.
        Dim colInObjs = TryCast(DatabaseManager.Open(JointId), IJoint).InputObjects

        ''We can not rely on order of control points when Load() is called; since rules 
        ''which control different joints are loaded async
        Dim StartPNT As UserDefinedPoint = TryCast(colInObjs.ElementAt(colInObjs.Count - 2), Autodesk.AdvanceSteel.Modelling.UserDefinedPoint)
        ' The two control points are taken from the last two input positions. Any other object
        ' there makes TryCast return Nothing.
        Dim EndPNT As UserDefinedPoint = TryCast(colInObjs.ElementAt(colInObjs.Count - 1), Autodesk.AdvanceSteel.Modelling.UserDefinedPoint)


        ' Version decides below whether the per-segment "PostPerp" item exists.
        Dim Version As Integer = Filer.ReadVersion()
        m_iHandrailType = Convert.ToInt32(Filer.ReadItem("HandRailType"))
        ' Handrail type row from the rule table. Its StandardRadius acts as the lower bound for
        ' the bend radius.
        Dim _HandRail As DataRow = GetHandRailType(m_iHandrailType)

        Dim StdRadiusDb As Double = Convert.ToDouble(Filer.ReadItem("BendRadius"))
        Dim StdRadius As Double = CDbl(_HandRail.Item("StandardRadius"))
        ' Example: saved 120 with table 140 gives 140; saved 200 with table 140 gives 200.
        If StdRadiusDb <= StdRadius Then
            m_dStandardBendRadius = StdRadius
        Else
            m_dStandardBendRadius = StdRadiusDb
        End If

        m_iNoOfBeams = Convert.ToInt32(Filer.ReadItem("BeamCount"))

        m_iRailConType = Convert.ToInt32(Filer.ReadItem("RailConType"))
        m_iWeld = Convert.ToInt32(Filer.ReadItem("Weld"))
        m_dWeldSize = Convert.ToDouble(Filer.ReadItem("WeldSize"))

        m_dRailInsertLength = Convert.ToDouble(Filer.ReadItem("RailInsertLength"))


        m_iKPBoltFix = Convert.ToInt32(Filer.ReadItem("KPBoltFix"))
        m_sBoltType = CType(Filer.ReadItem("BoltType"), String)
        m_sBoltSet = CType(Filer.ReadItem("BoltSetName"), String)
        m_sBoltGrade = CType(Filer.ReadItem("BoltGrade"), String)
        m_dBoltDiam = Convert.ToDouble(Filer.ReadItem("BoltDiameter"))
        m_dBoltHoleTol = Convert.ToDouble(Filer.ReadItem("BoltTol"))
        m_dCornerTol = Convert.ToDouble(Filer.ReadItem("CornerTol"))

        m_sBoltTypeKP = CType(Filer.ReadItem("BoltTypeKP"), String)
        m_sBoltSetKP = CType(Filer.ReadItem("BoltSetNameKP"), String)
        m_sBoltGradeKP = CType(Filer.ReadItem("BoltGradeKP"), String)
        m_dBoltDiamKP = Convert.ToDouble(Filer.ReadItem("BoltDiameterKP"))
        m_dBoltHoleTolKP = Convert.ToDouble(Filer.ReadItem("BoltTolKP"))

        ' Cursor into the joint inputs. It advances across segments, so each segment gets the next
        ' run of beams.
        Dim indx As Integer = 0
        ' Cleared so that repeated loads do not pile up entries from earlier loads.
        m_lstPostIndexStart.Clear()
        m_lstPostIndexEnd.Clear()
        ' Segment count written by Save. It drives both how many segments are rebuilt and which
        ' "Seg_n_" keys are read.
        Dim NoOfSegments As Integer = Convert.ToInt32(Filer.ReadItem("SegmentCount"))
        For i As Integer = 0 To NoOfSegments - 1
            Dim SegName As String = "Seg_" & i.ToString & "_"
            Dim Seg_Z As New HandRail_linear_SegmentData

            ' Only segment 0 takes its start from the start control point. Later segments link to
            ' the segment rebuilt in the previous pass, which is already stored in m_objLineSegs(i
            ' - 1).
            If i = 0 Then
                Seg_Z.StartPoint_Seg = StartPNT.Point
            Else
                Seg_Z.SetPreviousSegData(m_objLineSegs(i - 1))
            End If

            ' Every segment carries the global handrail type key.
            Seg_Z.HandRailType = m_iHandrailType

            Seg_Z.PanelName = DirectCast(Filer.ReadItem(SegName & "PanelName"), String)
            Seg_Z.Panelised = Convert.ToInt32(Filer.ReadItem(SegName & "Panelised"))

            Seg_Z.ConnType_Start = Convert.ToInt32(Filer.ReadItem(SegName & "StartConType"))
            Seg_Z.ConnType_End = Convert.ToInt32(Filer.ReadItem(SegName & "EndConType"))
            Seg_Z.PhysicalClear = Convert.ToDouble(Filer.ReadItem(SegName & "PhysicalClear"))
            Seg_Z.MaxPanelLength = Convert.ToDouble(Filer.ReadItem(SegName & "MaxPanelLength"))
            Seg_Z.SegmentLength = Convert.ToDouble(Filer.ReadItem(SegName & "SegmentLength"))
            Seg_Z.PreviousSegmentLength = Convert.ToDouble(Filer.ReadItem(SegName & "PrevSegmentLength"))

            Seg_Z.StartOffset = Convert.ToDouble(Filer.ReadItem(SegName & "StartOffset"))
            Seg_Z.EndOffset = Convert.ToDouble(Filer.ReadItem(SegName & "EndOffset"))

            Seg_Z.BendRadius = Convert.ToDouble(Filer.ReadItem(SegName & "BendRadius"))

            Seg_Z.MaxSpacing = Convert.ToDouble(Filer.ReadItem(SegName & "MaxSpace"))
            Seg_Z.ManualGauge = Convert.ToDouble(Filer.ReadItem(SegName & "SegManualGauge"))

            Dim bLen1 As Double = Convert.ToDouble(Filer.ReadItem(SegName & "BendLength1"))
            Dim bLen2 As Double = Convert.ToDouble(Filer.ReadItem(SegName & "BendLength2"))

            Dim _corner As Double = CDbl(_HandRail.Item("AngleBendOffset"))

            Seg_Z.BendLengthPrevious = bLen1
            Seg_Z.BendLengthNext = bLen2
            Seg_Z.WhichBeam = Convert.ToInt32(Filer.ReadItem(SegName & "WhichBeam"))
            Seg_Z.HRPostType = CType(Convert.ToInt32(Filer.ReadItem(SegName & "HRPostType")), Norvolio_Enums.mwPostType)


            'Post Type 
            Seg_Z.HRKPType = Convert.ToInt32(Filer.ReadItem(SegName & "HRKPType"))
            Seg_Z.HRKPProfile = DirectCast(Filer.ReadItem(SegName & "KPProfile"), String)
            Seg_Z.KPStartOffset = Convert.ToDouble(Filer.ReadItem(SegName & "KPStOffset"))
            Seg_Z.KPEndOffset = Convert.ToDouble(Filer.ReadItem(SegName & "KPEdOffset"))

            ' Data saved as version 1 has no PostPerp item. Those segments get 0, which the
            ' geometry code treats as posts along the Z axis.
            If Version >= 2 Then
                Seg_Z.PostsPerpendicular = Convert.ToInt32(Filer.ReadItem(SegName & "PostPerp"))
            Else
                Seg_Z.PostsPerpendicular = 0
            End If

            Seg_Z.KPVertOffset = Convert.ToDouble(Filer.ReadItem(SegName & "KPVertOffset"))
            Seg_Z.KPFlip = Convert.ToInt32(Filer.ReadItem(SegName & "KPFlip"))
            Seg_Z.KPWeld = Convert.ToInt32(Filer.ReadItem(SegName & "KPWeld"))

            Seg_Z.HRLocation = CType(Convert.ToInt32(Filer.ReadItem(SegName & "HRLocation")), Norvolio_Enums.mwHrLocation)

            ' Add beams to segment
            Dim SegBeamsCount As Integer = Convert.ToInt32(Filer.ReadItem(SegName & "SupportBeamCount"))
            Dim X_cnt As Integer = 0

            ' Example: with saved counts 2 and 1, segment 0 takes inputs 0 and 1 and segment 1
            ' takes input 2. The control points at the end are never reached.
            While X_cnt < SegBeamsCount
                Seg_Z.AddSupportBeam = colInObjs(indx)
                indx += 1
                X_cnt += 1
            End While

            ' The flag is read as an integer and converted, so any nonzero stored value counts as
            ' moved.
            Seg_Z.PostHaveBeenMoved = Convert.ToBoolean(Convert.ToInt32(Filer.ReadItem(SegName & "ManualMoved")))

            ' One entry per loaded segment; each Load starts the lists afresh.
            m_lstPostIndexStart.Add(Convert.ToInt32(Filer.ReadItem(SegName & "PostIndexStart")))
            m_lstPostIndexEnd.Add(Convert.ToInt32(Filer.ReadItem(SegName & "PostIndexEnd")))

            ' Load Posts
            If Seg_Z.PostHaveBeenMoved Then
                ' new Post creation order Seg.EndPoint
                If i = NoOfSegments - 1 Then
                    ' The last segment's end point must be set before its posts are placed, in
                    ' both branches.
                    Seg_Z.EndPoint_Seg = Seg_Z.GetPointOnBeamWorkPlane(EndPNT.Point)
                End If

                ' Hand-moved posts are restored from the saved distances instead of being
                ' regenerated.
                Dim SegPostCnt As Integer = Convert.ToInt32(Filer.ReadItem(SegName & "PostCount"))

                For k As Integer = 0 To SegPostCnt - 1
                    Dim myName As String = SegName & "Post-" & k.ToString & "_"
                    Dim dDistance As Double = Convert.ToDouble(Filer.ReadItem(myName & "Distance"))
                    Seg_Z.SetPostData(k, dDistance)

                Next

            Else
                If i = NoOfSegments - 1 Then
                    Seg_Z.EndPoint_Seg = Seg_Z.GetPointOnBeamWorkPlane(EndPNT.Point)
                End If
                ' Posts that were not moved are recomputed from the segment's current settings, so
                ' the saved distances are ignored in this case.
                Seg_Z.CreatePostLocations()
            End If

            ' An existing entry at this position is replaced and anything beyond the current
            ' length is appended, so a repeat load overwrites in place.
            If i < m_objLineSegs.Count Then
                m_objLineSegs(i) = Seg_Z
            Else
                m_objLineSegs.Add(Seg_Z)
            End If

            Seg_Z = Nothing
        Next


    End Sub

#End Region


    '   [DefaultKey]
    '    ,[BoltDiameter]
    '    ,[BoltDiameterKP]
    '    ,[BoltGrade]
    '    ,[BoltGradeKP]
    '    ,[BoltSetName]
    '    ,[BoltSetNameKP]
    '    ,[BoltTol]
    '    ,[BoltTolKP]
    '    ,[BoltType]
    '    ,[BoltTypeKP]
    '    ,[BendRadius]
    '    ,[CornerTol]
    '    ,[RailConType]
    '    ,[RailInsertLength]
    '    ,[WeldSize]
    '    ,[HandRailType]
    '    ,[Weld]
    '    ,[Comment]
    Private Sub loadDefaultValues()

        ' Records whether a Default row supplied the values, which decides whether the fixed
        ' fallback below runs.
        Dim LoadRuleSet As Boolean = False
        If AstorRules.Instance.TableExist(c_IRULETABLENAME_PANEL) = True Then
            ' The filter accepts either spelling of the Default comment, and only the first
            ' matching row is used.
            Dim _row As DataRow() = AstorRules.Instance.ReadTable(c_IRULETABLENAME_PANEL).Select("Comment = 'Default' OR Comment = 'DEFAULT'")
            If _row.Length > 0 Then
                Dim myRow As DataRow = _row(0)

                m_iHandrailType = CInt(myRow.Item("HandRailType"))
                m_iRailConType = CInt(myRow.Item("RailConType"))

                m_dRailInsertLength = CDbl(myRow.Item("RailInsertLength"))
                m_dStandardBendRadius = CDbl(myRow.Item("BendRadius"))
                m_iWeld = CInt(myRow.Item("Weld"))
                m_dWeldSize = CDbl(myRow.Item("WeldSize"))
                m_dCornerTol = CDbl(myRow.Item("CornerTol"))
                m_dBoltDiam = CDbl(myRow.Item("BoltDiameter"))
                m_dBoltHoleTol = CDbl(myRow.Item("BoltTol"))
                m_sBoltType = CStr(myRow.Item("BoltType"))
                m_sBoltSet = CStr(myRow.Item("BoltSetName"))
                m_sBoltGrade = CStr(myRow.Item("BoltGrade"))

                m_dBoltDiamKP = CDbl(myRow.Item("BoltDiameterKP"))
                m_dBoltHoleTolKP = CDbl(myRow.Item("BoltTolKP"))
                m_sBoltTypeKP = CStr(myRow.Item("BoltTypeKP"))
                m_sBoltSetKP = CStr(myRow.Item("BoltSetNameKP"))
                m_sBoltGradeKP = CStr(myRow.Item("BoltGradeKP"))
                LoadRuleSet = True
                DebugUtilities.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190047), True)
            End If
        End If

        ' Fallback when the table or its Default row is missing: fixed numbers for the rail
        ' settings, and AstorSettings values for bolts. Both bolt sets receive the same settings.
        If Not LoadRuleSet Then
            m_iHandrailType = 0
            m_iRailConType = 0
            m_dStandardBendRadius = 140
            m_dRailInsertLength = 100
            m_iWeld = 3
            m_dWeldSize = 3
            m_dBoltDiam = AstorSettings.Instance.GetDefaultDouble("C401_Diameter")
            m_dBoltHoleTol = AstorSettings.Instance.GetDefaultDouble("C401_HoleTolerance")
            m_dCornerTol = 300
            m_sBoltType = AstorSettings.Instance.GetDefaultString("C401_Norm")
            m_sBoltSet = AstorSettings.Instance.GetDefaultString("C401_Garnitur")
            m_sBoltGrade = AstorSettings.Instance.GetDefaultString("C401_Material")

            m_dBoltDiamKP = AstorSettings.Instance.GetDefaultDouble("C401_Diameter")
            m_dBoltHoleTolKP = AstorSettings.Instance.GetDefaultDouble("C401_HoleTolerance")
            m_sBoltTypeKP = AstorSettings.Instance.GetDefaultString("C401_Norm")
            m_sBoltSetKP = AstorSettings.Instance.GetDefaultString("C401_Garnitur")
            m_sBoltGradeKP = AstorSettings.Instance.GetDefaultString("C401_Material")
            DebugUtilities.PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190048), True)

        End If


    End Sub
    ' Get Point Locations of Rail Levels of a connected segment
    Private Function GetRailPoints(Level As Integer, SegHeights As ArrayList, StartConType As Integer, EndConType As Integer, OffsetStart As Double,
                                   OffsetEnd As Double, Seg_Start As Point3d, Seg_End As Point3d, SegDirection As Vector3d,
                                   RailInsertLen As Double, SegPostVec As Vector3d) As List(Of Point3d)

        ' Returns the points of one rail level between two posts. Both ends are raised along
        ' SegPostVec by the summed height at Level, then moved inward along the segment by the
        ' offsets chosen below. The list comes back with the start side first.
        Dim _ret As New List(Of Point3d)

        Dim OffsetStart_ As Double = 0
        Dim OffsetEnd_ As Double = 0

        'Get the Connection Points


        Select Case m_iRailConType
            ' Both branches hold the same offsets. At the top level, connection types 0 and 1 keep
            ' the given offset and type 2 uses 0. Below the top, type 1 subtracts RailInsertLen.
            ' Any other type leaves the offset at 0.
            Case 0, 2
                ' SegHeights(0) is this segment's list of heights, so its last index is the top
                ' rail level.
                If Level = SegHeights(0).Count - 1 Then
                    Select Case StartConType
                        Case 0
                            ' StartPoint used as is 
                            OffsetStart_ = OffsetStart

                        Case 1
                            ' StartPoint used as is 
                            OffsetStart_ = OffsetStart

                        Case 2
                            ' StartPoint moved offset 
                            OffsetStart_ = 0

                    End Select

                    Select Case EndConType
                        Case 0
                            ' EndPoint used as is
                            OffsetEnd_ = OffsetEnd

                        Case 1
                            ' EndPoint used as is 
                            OffsetEnd_ = OffsetEnd

                        Case 2
                            ' EndPoint moved offset 
                            OffsetEnd_ = 0

                    End Select
                Else
                    Select Case StartConType
                        Case 0
                            ' StartPoint used as is 
                            OffsetStart_ = OffsetStart

                        Case 1
                            ' StartPoint moved back towards the post
                            OffsetStart_ = OffsetStart - RailInsertLen

                        Case 2
                            ' StartPoint moved offset 
                            OffsetStart_ = 0

                    End Select

                    Select Case EndConType
                        Case 0
                            ' EndPoint used as is
                            OffsetEnd_ = OffsetEnd

                        Case 1
                            ' EndPoint moved back towards the post
                            OffsetEnd_ = OffsetEnd - RailInsertLen

                        Case 2
                            ' EndPoint moved offset 
                            OffsetEnd_ = 0

                    End Select
                End If

            Case 1
                If Level = SegHeights(0).Count - 1 Then
                    Select Case StartConType
                        Case 0
                            ' StartPoint used as is 
                            OffsetStart_ = OffsetStart

                        Case 1
                            ' StartPoint used as is 
                            OffsetStart_ = OffsetStart

                        Case 2
                            ' StartPoint moved offset 
                            OffsetStart_ = 0

                    End Select

                    Select Case EndConType
                        Case 0
                            ' EndPoint used as is
                            OffsetEnd_ = OffsetEnd

                        Case 1
                            ' EndPoint used as is 
                            OffsetEnd_ = OffsetEnd

                        Case 2
                            ' EndPoint moved offset 
                            OffsetEnd_ = 0

                    End Select
                Else
                    Select Case StartConType
                        Case 0
                            ' StartPoint used as is 
                            OffsetStart_ = OffsetStart

                        Case 1
                            ' StartPoint moved back towards the post
                            OffsetStart_ = OffsetStart - RailInsertLen

                        Case 2
                            ' StartPoint moved offset 
                            OffsetStart_ = 0

                    End Select

                    Select Case EndConType
                        Case 0
                            ' EndPoint used as is
                            OffsetEnd_ = OffsetEnd

                        Case 1
                            ' EndPoint moved back towards the post
                            OffsetEnd_ = OffsetEnd - RailInsertLen

                        Case 2
                            ' EndPoint moved offset 
                            OffsetEnd_ = 0

                    End Select
                End If

        End Select

        ' Pts1 is the end-side point, moved against the segment direction by OffsetEnd_. Pts2 is
        ' the start-side point, moved along the direction by OffsetStart_.
        Dim Pts1 As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(Seg_End, SegPostVec, Common.GetSumAtLevel(SegHeights(0), Level)), GeometryFunctions.GetVectorInverse(SegDirection, False), OffsetEnd_)
        Dim Pts2 As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(Seg_Start, SegPostVec, Common.GetSumAtLevel(SegHeights(0), Level)), SegDirection, OffsetStart_)

        Dim Pnts1 As List(Of Point3d) = Nothing
        Dim Pnts2 As List(Of Point3d) = Nothing

        ' With rail connection type 1, a type-1 end on the top level is replaced by points from
        ' GetCBPointsFromEnd. These are sized by the height difference between this level and the
        ' one below.
        If m_iRailConType = 1 Then
            If Level = SegHeights(0).Count - 1 Then
                If EndConType = 1 Then
                    Pnts1 = NorvolioSTDComponents.GetCBPointsFromEnd(Pts1, SegDirection, Common.GetSumAtLevel(SegHeights(0), Level) - Common.GetSumAtLevel(SegHeights(0), Level - 1), True)
                    _ret.AddRange(Pnts1)
                Else
                    _ret.Add(Pts1)
                End If
            Else
                _ret.Add(Pts1)
            End If

            If Level = SegHeights(0).Count - 1 Then
                If StartConType = 1 Then
                    Pnts2 = NorvolioSTDComponents.GetCBPointsFromEnd(Pts2, GeometryFunctions.GetVectorInverse(SegDirection, False), Common.GetSumAtLevel(SegHeights(0), Level) - Common.GetSumAtLevel(SegHeights(0), Level - 1), True)
                    ' Reversed to match the end-to-start order in which _ret is built, before the
                    ' final reversal.
                    Pnts2.Reverse()
                    _ret.AddRange(Pnts2)
                Else
                    _ret.Add(Pts2)
                End If
            Else
                _ret.Add(Pts2)
            End If

        Else
            _ret.Add(Pts1)
            _ret.Add(Pts2)
        End If

        ' _ret was built end first, so this reversal returns the points with the start side first.
        _ret.Reverse()

        Return _ret

    End Function
    ''' <summary>
    ''' Corner version of the rail points. It spans from the first segment's panel-end corner post,
    ''' through the corner, to the last segment's panel-start corner post, using each segment's own
    ''' post direction and heights. It uses the same offset table as the single-segment overload.
    ''' </summary>
    Private Function GetRailPoints(Level As Integer, SegHeights As ArrayList, StartCon As Integer, EndCon As Integer, Startoff As Integer, Endoff As Integer, Segs As List(Of HandRail_linear_SegmentData), RailInsertLen As Double) As List(Of Point3d)
        Dim _ret As New List(Of Point3d)

        Dim StartOffset_ As Double = 0
        Dim EndOffset_ As Double = 0

        'Get the Connection Points
        Select Case m_iRailConType
            Case 0, 2
                If Level = SegHeights(0).Count - 1 Then
                    Select Case StartCon
                        Case 0
                            ' StartPoint used as is 
                            StartOffset_ = Startoff

                        Case 1
                            ' StartPoint used as is 
                            StartOffset_ = Startoff

                        Case 2
                            ' StartPoint moved offset 
                            StartOffset_ = 0

                    End Select

                    Select Case EndCon
                        Case 0
                            ' EndPoint used as is
                            EndOffset_ = Endoff

                        Case 1
                            ' EndPoint used as is 
                            EndOffset_ = Endoff

                        Case 2
                            ' EndPoint moved offset 
                            EndOffset_ = 0

                    End Select
                Else
                    Select Case StartCon
                        Case 0
                            ' StartPoint used as is 
                            StartOffset_ = Startoff

                        Case 1
                            ' StartPoint moved back towards the post
                            StartOffset_ = Startoff - RailInsertLen

                        Case 2
                            ' StartPoint moved offset 
                            StartOffset_ = 0

                    End Select

                    Select Case EndCon
                        Case 0
                            ' EndPoint used as is
                            EndOffset_ = Endoff

                        Case 1
                            ' EndPoint moved back towards the post
                            EndOffset_ = Endoff - RailInsertLen

                        Case 2
                            ' EndPoint moved offset 
                            EndOffset_ = 0

                    End Select
                End If

            Case 1
                If Level = SegHeights(0).Count - 1 Then
                    Select Case StartCon
                        Case 0
                            ' StartPoint used as is 
                            StartOffset_ = Startoff

                        Case 1
                            ' StartPoint used as is 
                            StartOffset_ = Startoff

                        Case 2
                            ' StartPoint moved offset 
                            StartOffset_ = 0

                    End Select

                    Select Case EndCon
                        Case 0
                            ' EndPoint used as is
                            EndOffset_ = Endoff

                        Case 1
                            ' EndPoint used as is 
                            EndOffset_ = Endoff

                        Case 2
                            ' EndPoint moved offset 
                            EndOffset_ = 0

                    End Select
                Else
                    Select Case StartCon
                        Case 0
                            ' StartPoint used as is 
                            StartOffset_ = Startoff

                        Case 1
                            ' StartPoint moved back towards the post
                            StartOffset_ = Startoff - RailInsertLen

                        Case 2
                            ' StartPoint moved offset 
                            StartOffset_ = 0

                    End Select

                    Select Case EndCon
                        Case 0
                            ' EndPoint used as is
                            EndOffset_ = Endoff

                        Case 1
                            ' EndPoint moved back towards the post
                            EndOffset_ = Endoff - RailInsertLen

                        Case 2
                            ' EndPoint moved offset 
                            EndOffset_ = 0

                    End Select
                End If

        End Select

        ' Reference points: index 0 is the first segment's panel-end corner post, index 1 is the
        ' first segment's end point, and index 2 is the last segment's panel-start corner post.
        ' CreateObjects must have set the corner post data before this is called.
        Dim EndR As New List(Of Point3d)
        EndR.Add(Segs.First.PostCnrPoints(Norvolio_Enums.mwCnrPostLocation.mw_PanelEnd).First)
        EndR.Add(Segs.First.EndPoint_Seg)
        EndR.Add(Segs.Last.PostCnrPoints(Norvolio_Enums.mwCnrPostLocation.mw_PanelStart).First)

        Dim PostPerpEnd As Vector3d = Nothing
        ' Posts lean along the inverted side vector when PostsPerpendicular is 1, and run along
        ' the Z axis otherwise. Each end uses its own segment's setting.
        If Segs.Last.PostsPerpendicular = 1 Then
            PostPerpEnd = GeometryFunctions.GetVectorInverse(Segs.Last.VectorPerp, False).Normalize
        Else
            PostPerpEnd = Vector3d.kZAxis
        End If

        Dim PostPerpStart As Vector3d = Nothing
        If Segs.First.PostsPerpendicular = 1 Then
            PostPerpStart = GeometryFunctions.GetVectorInverse(Segs.First.VectorPerp, False).Normalize
        Else
            PostPerpStart = Vector3d.kZAxis
        End If

        ' The far end is raised with the last heights list and pulled back along the last segment.
        ' The near end is raised with the first heights list and pushed along the first segment.
        Dim Pts2 As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(EndR.Last, PostPerpEnd, Common.GetSumAtLevel(SegHeights(SegHeights.Count - 1), Level)), GeometryFunctions.GetVectorInverse(Segs.Last.VectorSegLength, False), EndOffset_)
        Dim Pts1 As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(EndR.First, PostPerpStart, Common.GetSumAtLevel(SegHeights(0), Level)), Segs.First.VectorSegLength, StartOffset_)


        Dim Pnts1 As List(Of Point3d) = Nothing
        Dim Pnts2 As List(Of Point3d) = Nothing

        ' The far end is added first, because _ret is built from the last segment back toward the
        ' first.
        If m_iRailConType = 1 Then
            If Level = SegHeights(0).Count - 1 Then
                If EndCon = 1 Then
                    Pnts2 = NorvolioSTDComponents.GetCBPointsFromEnd(Pts2,
                                               Segs.Last.VectorSegLength,
                                               Common.GetSumAtLevel(SegHeights(Segs.Count - 1), Level) - Common.GetSumAtLevel(SegHeights(Segs.Count - 1), Level - 1), True)
                    _ret.AddRange(Pnts2)
                Else
                    _ret.Add(Pts2)
                End If

            Else
                _ret.Add(Pts2)
            End If

        Else
            _ret.Add(Pts2)
        End If

        ' Walks the corners from the last segment down. With the two segments that CreateObjects
        ' passes, this runs once with i = 1.
        For i As Integer = Segs.Count - 1 To 1 Step -1
            Dim Seg_ = Segs(i)
            Dim Pts3 As Point3d = Nothing
            Dim LineDirection As Vector3d = Nothing


            Dim PostPerpR As Vector3d = Nothing
            If Seg_.PostsPerpendicular = 1 Then
                PostPerpR = GeometryFunctions.GetVectorInverse(Seg_.VectorPerp, False).Normalize
            Else
                PostPerpR = Vector3d.kZAxis
            End If

            Dim PostPerpR2 As Vector3d = Nothing
            If Seg_.PreviousSegData.PostsPerpendicular = 1 Then
                PostPerpR2 = GeometryFunctions.GetVectorInverse(Seg_.PreviousSegData.VectorPerp, False).Normalize
            Else
                PostPerpR2 = Vector3d.kZAxis
            End If


            ' Where consecutive segments turn, the corner is the point where the line through the
            ' two raised points, each raised by its own segment's post vector and heights, meets a
            ' plane normal to this segment's VectorPerp. If that misses, a plane from the previous
            ' segment's side vector is tried. A corner with no intersection is left out.
            If Not (Seg_.VectorPerp.IsParallelTo(Seg_.PreviousSegData.VectorPerp)) Then
                ' Each of the two points is raised with its own segment's post direction and
                ' height list, so a corner between differently leaning posts still gets a
                ' consistent line.
                Dim Rpt1 As New Point3d(GeometryFunctions.GetPointInDirection(EndR(i), PostPerpR, Common.GetSumAtLevel(SegHeights(i), Level)))
                Dim Rpt2 As New Point3d(GeometryFunctions.GetPointInDirection(EndR(i - 1), PostPerpR2, Common.GetSumAtLevel(SegHeights(i - 1), Level)))
                LineDirection = GeometryFunctions.GetVectorBetweenPoints(Rpt1, Rpt2)
                ' The plane passes through the corner point EndR(1), raised by the previous
                ' segment's height at this level.
                Dim _plane As New Plane(GeometryFunctions.GetPointInDirection(EndR(1), PostPerpR, Common.GetSumAtLevel(SegHeights(i - 1), Level)), Seg_.VectorPerp)

                ' Pts3 stays Nothing when the line does not meet the plane within the 0.001
                ' tolerance. That triggers the second attempt.
                _plane.IntersectWith(New Line3d(Rpt1, Rpt2), Pts3, New Tol(0.001, 0.001))
                If IsNothing(Pts3) Then
                    _plane = New Plane(GeometryFunctions.GetPointInDirection(EndR(1), PostPerpR, Common.GetSumAtLevel(SegHeights(i - 1), Level)), Seg_.PreviousSegData.VectorSegSide)
                    _plane.IntersectWith(New Line3d(Rpt1, Rpt2), Pts3, New Tol(0.001, 0.001))
                End If
            Else
                ' When the side vectors are parallel there is no turn, so the corner point is
                ' simply EndR(1) raised by this segment's height.
                Pts3 = GeometryFunctions.GetPointInDirection(EndR(1), PostPerpR, Common.GetSumAtLevel(SegHeights(i), Level))
            End If

            If Not (IsNothing(Pts3)) Then
                _ret.Add(Pts3)
            End If

        Next

        ' The near end is added last and gets the same type-1 top-level treatment as the far end,
        ' mirrored.
        If m_iRailConType = 1 Then
            If Level = SegHeights(0).Count - 1 Then
                If StartCon = 1 Then
                    Pnts1 = NorvolioSTDComponents.GetCBPointsFromEnd(Pts1, GeometryFunctions.GetVectorInverse(Segs.First.VectorSegLength, False), Common.GetSumAtLevel(SegHeights(0), Level) - Common.GetSumAtLevel(SegHeights(0), Level - 1), True)
                    Pnts1.Reverse()
                    _ret.AddRange(Pnts1)
                Else
                    _ret.Add(Pts1)
                End If
            Else
                _ret.Add(Pts1)
            End If

        Else
            _ret.Add(Pts1)
        End If

        ' Example with two segments and no type-1 ends: _ret is [far, corner, near] and becomes
        ' [near, corner, far].
        _ret.Reverse()
        Return _ret

    End Function

    ''' <summary>
    ''' Returns the first row whose Key equals HandrailKey. It returns Nothing when the table is
    ''' missing, cannot be read, or has no matching key.
    ''' </summary>
    Private Function GetHandRailType(HandrailKey As Integer) As DataRow
        Dim ret As DataRow = Nothing
        Dim _table As DataTable = Nothing
        If AstorRules.Instance.TableExist("RULE_Norvolio_HandrailType") = True Then
            _table = AstorRules.Instance.ReadTable("RULE_Norvolio_HandrailType")
            If Not IsNothing(_table) Then
                Dim _findRow As DataRow() = _table.Select("Key = " & HandrailKey.ToString)
                If _findRow.Length > 0 Then
                    ret = _findRow(0)
                End If
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Appends a copy of the template and links it to the segment at SegmentIndex when one exists.
    ''' It then moves SegmentIndex to the new entry, which assumes SegmentIndex pointed at the last
    ''' segment. Example: -1 becomes 0, named "Handrail Panel 1".
    ''' </summary>
    Private Sub CreateNewSegment(DefaultSeg As HandRail_linear_SegmentData, ByRef SegmentIndex As Integer)
        Dim newSeg As New HandRail_linear_SegmentData(DefaultSeg)

        If SegmentIndex >= 0 Then
            newSeg.SetPreviousSegData(m_objLineSegs(SegmentIndex))
        End If

        m_objLineSegs.Add(newSeg)
        SegmentIndex += 1
        m_objLineSegs(SegmentIndex).PanelName = "Handrail Panel " & (SegmentIndex + 1).ToString
    End Sub
    ''' <summary>
    ''' Create a Bolted Connection
    ''' </summary>
    Private Sub CreateBoltAt(ByRef CreatedEntityCollection As List(Of CreatedObjectInformation),
                             BoltInsertPoint As Point3d, BoltXVector As Vector3d, BoltYVector As Vector3d,
                             BoltAssembly As String, BoltSet As String, BoltMaterial As String,
                             Diameter As Double, HoleTolerance As Double,
                             BoltXCount As Integer, BoltYCount As Integer, BoltXCenter As Double, BoltYCenter As Double,
                             ConnectionObjects As List(Of FilerObject), KPBoltFixing As Integer, ByRef BoltNo As Integer)


        ' The pattern is written to the database before its counts, spacing, standard, set, grade,
        ' diameter and tolerance are assigned.
        Dim HandRailBolt As New InfinitMidScrewBoltPattern(BoltInsertPoint, BoltXVector, BoltYVector)

        If Not IsNothing(HandRailBolt) Then
            HandRailBolt.WriteToDb()
            HandRailBolt.Nx = BoltXCount
            HandRailBolt.Ny = BoltYCount
            HandRailBolt.Dy = BoltYCenter
            HandRailBolt.Dx = BoltXCenter
            HandRailBolt.Standard = BoltAssembly
            HandRailBolt.BoltAssembly = BoltSet
            HandRailBolt.Grade = BoltMaterial
            HandRailBolt.ScrewDiameter = Diameter
            HandRailBolt.HoleTolerance = HoleTolerance

            ' Collecting the connection objects in a HashSet collapses duplicates to a single
            ' entry before Connect.
            Dim _connectionObjOrder As New HashSet(Of FilerObject)
            _connectionObjOrder.UnionWith(ConnectionObjects)
            Dim KPInputIndex As Integer = -1

            ' Finds the first connection object that is an atomic element. Its hole is adjusted
            ' after connecting.
            For i As Integer = 0 To ConnectionObjects.Count - 1
                If ConnectionObjects(i).IsKindOf(FilerObject.eObjectType.kAtomicElement) Then
                    KPInputIndex = i
                    Exit For
                End If
            Next

            ' KPBoltFixing is passed as the assembly location for the connection.
            HandRailBolt.Connect(_connectionObjOrder.ToArray, CType(KPBoltFixing, AtomicElement.eAssemblyLocation))

            Dim _indxKpPost As Integer = -1
            Dim _connElem = Enumerable.Empty(Of ObjectId)

            ' Locates that element among the bolt's connected elements, so the matching hole
            ' definition index can be used.
            HandRailBolt.GetConnectedElements(_connElem, 1)
            For i As Integer = 0 To _connElem.Count - 1
                If _connElem.ElementAtOrDefault(i).Equals(ConnectionObjects(KPInputIndex).GetObjectId) Then
                    _indxKpPost = i
                    Exit For
                End If
            Next

            ' That element's hole is set to a normal hole with the bolt's diameter and tolerance
            ' and marked as changed by the user.
            Dim _hole As Autodesk.AdvanceSteel.Modelling.HoleDefinition = HandRailBolt.GetHoleDefinition(_indxKpPost)
            _hole.ChangedByUser = 1
            _hole.ConnElemIndex = 1
            _hole.HoleType = Autodesk.AdvanceSteel.Contours.Hole.eHoleType.kNormal
            _hole.HoleDiameter = Diameter
            _hole.Direction = Autodesk.AdvanceSteel.Contours.Hole.eSlottedHoleOrientation.kVertical
            _hole.HoleTolerance = HoleTolerance
            HandRailBolt.SetHoleDefinition(_indxKpPost, _hole)

            ' Adds the bolt to the created-object list under the "Bolt" name, numbered with the
            ' shared BoltNo counter.
            FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(HandRailBolt, CreatedEntityCollection, "Bolt", BoltNo)
        End If

    End Sub

#Region "UI"

    ''' <summary>
    ''' Property pages: a global page, a bolt page, then a handrail page and a kick plate page for
    ''' each segment. The control keys match the names used by Save and Load.
    ''' </summary>
    Sub GetRulePages(Builder As IRuleUIBuilder) Implements IRule.GetRulePages

        Builder.SheetPromptId = 190074
        Builder.FirstPageBitmapIdx = 190037
        Builder.SheetDimension = IRuleUIBuilder.eSheetDimension.kDimSingle
        'Global Data
        Dim iPageIndxGlobal As Integer = Builder.BuildRulePage(190075, -1, 190038)
        Builder.AddSelectorCustom(iPageIndxGlobal, AstCrtlDb.Instance.readUPS_PRP(190078), "HandRailType", "RULE_Norvolio_HandrailType")
        Builder.AddSelectorCustom(iPageIndxGlobal, AstCrtlDb.Instance.readUPS_PRP(190088), "RailConType", "RULE_Norvolio_RailConType")
        Builder.AddTextBox(iPageIndxGlobal, AstCrtlDb.Instance.readUPS_PRP(190125), "RailInsertLength", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddSelector(iPageIndxGlobal, IRuleUIBuilder.eSelectorType.kSingleColumn, AstCrtlDb.Instance.readUPS_PRP(190086), "Weld", New String() {})
        Builder.AddTextBox(iPageIndxGlobal, AstCrtlDb.Instance.readUPS_PRP(190087), "WeldSize", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(iPageIndxGlobal, AstCrtlDb.Instance.readUPS_PRP(190109), "CornerTol", GetType(Double), Unit.eUnitType.kDistance)

        'Bolts 
        Dim _bltPageIndx As Integer = Builder.BuildRulePage(190077, -1, 190002)
        Builder.AddBoltSelector(_bltPageIndx, AstCrtlDb.Instance.readUPS_PRP(190089), "BoltType", "BoltGrade", "BoltDiameter", "BoltSetName")
        Builder.AddTextBox(_bltPageIndx, AstCrtlDb.Instance.readUPS_PRP(190090), "BoltTol", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddBoltSelector(_bltPageIndx, AstCrtlDb.Instance.readUPS_PRP(190112), "BoltTypeKP", "BoltGradeKP", "BoltDiameterKP", "BoltSetNameKP")
        Builder.AddTextBox(_bltPageIndx, AstCrtlDb.Instance.readUPS_PRP(190113), "BoltTolKP", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddSelectorCustom(_bltPageIndx, AstCrtlDb.Instance.readUPS_PRP(190114), "KPBoltFix", "RULE_Norvolio_KickPlateBoltAss")

        ' One pair of pages per current segment, keyed with the same "Seg_n_" prefix that Save
        ' writes.
        For i As Integer = 0 To m_objLineSegs.Count - 1
            Dim _pageIndx As Integer = Builder.BuildRulePage(190106, -1, 190039)
            'Handrail Group

            Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190110), "Seg_" & i.ToString & "_MaxPanelLength", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190111), "Seg_" & i.ToString & "_PhysicalClear", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190116), "Seg_" & i.ToString & "_BendRadius", GetType(Double), Unit.eUnitType.kDistance)

            Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190117), "Seg_" & i.ToString & "_StartOffset", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190118), "Seg_" & i.ToString & "_EndOffset", GetType(Double), Unit.eUnitType.kDistance)

            Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190115), "Seg_" & i.ToString & "_MaxSpace", GetType(Double), Unit.eUnitType.kDistance)

            Builder.AddCheckBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190126), "Seg_" & i.ToString & "_PostPerp")

            Builder.AddSelectorCustom(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190093), "Seg_" & i.ToString & "_HRPostType", "RULE_Norvolio_PostType")
            Builder.AddSelectorCustom(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190094), "Seg_" & i.ToString & "_HRLocation", "RULE_Norvolio_PostSide")
            Builder.AddSelectorCustom(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190079), "Seg_" & i.ToString & "_StartConType", "RULE_Norvolio_EndConType")
            Builder.AddSelectorCustom(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190082), "Seg_" & i.ToString & "_EndConType", "RULE_Norvolio_EndConType")

            ' Kick plate page
            _pageIndx = Builder.BuildRulePage(190107, -1, 190040)
            Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190122), "Seg_" & i.ToString & "_SegManualGauge", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddSelectorCustom(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190097), "Seg_" & i.ToString & "_HRKPType", "RULE_Norvolio_KickPlateBracket")
            Builder.AddSelector(_pageIndx, IRuleUIBuilder.eSelectorType.kComboBox, AstCrtlDb.Instance.readUPS_PRP(190098), "Seg_" & i.ToString & "_KPProfile", New String() {"F"})
            Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190120), "Seg_" & i.ToString & "_KPStOffset", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190121), "Seg_" & i.ToString & "_KPEdOffset", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddCheckBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190102), "Seg_" & i.ToString & "_KPFlip")
            Builder.AddCheckBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190103), "Seg_" & i.ToString & "_KPWeld")

            ' Bend lengths are offered for the first segment only when more than one segment
            ' exists, never for the last, and always for those in between. Example with 3
            ' segments: 0 and 1 get both boxes, 2 gets none.
            Select Case i
                Case 0
                    If m_objLineSegs.Count > 1 Then
                        Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190123), "Seg_" & i.ToString & "_BendLength1", GetType(Double), Unit.eUnitType.kDistance)
                        Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190124), "Seg_" & i.ToString & "_BendLength2", GetType(Double), Unit.eUnitType.kDistance)
                    End If
                ' Case 0 is tested first, so a single segment falls under Case 0 and gets no bend
                ' length boxes.
                Case m_objLineSegs.Count - 1

                Case Else
                    Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190123), "Seg_" & i.ToString & "_BendLength1", GetType(Double), Unit.eUnitType.kDistance)
                    Builder.AddTextBox(_pageIndx, AstCrtlDb.Instance.readUPS_PRP(190124), "Seg_" & i.ToString & "_BendLength2", GetType(Double), Unit.eUnitType.kDistance)
            End Select
        Next

    End Sub

#End Region

    ''' <summary>
    ''' Builds the paneled handrail: the panels stop CornerTol short of each corner, where the
    ''' last post before it and the first after it become corner posts; posts on every segment;
    ''' rails per level for each panel between neighbouring posts and for each corner panel; kick
    ''' plates per panel. The records go to the joint.
    ''' </summary>
    Public Sub CreateObjects() Implements IRule.CreateObjects
        ' Every creation call adds its records to arrCOI, and the counters number posts, rails,
        ' welds, bolts, fittings and kick plates across the whole handrail.
        Dim arrCOI As New List(Of CreatedObjectInformation)
        Dim HandRailType As DataRow = GetHandRailType(m_iHandrailType)
        Dim PostNo, RailNo, WeldNo, BoltNo, FittingNo, KPNo As Integer
        ' Kick plates are bolted with the kick plate bolt set.
        Dim BoltTo As Action(Of Point3d, Vector3d, Vector3d, Integer, Double, List(Of FilerObject)) =
            Sub(At, XVector, YVector, NY, DY, Objects) CreateBoltAt(arrCOI, At, XVector, YVector, m_sBoltTypeKP, m_sBoltSetKP, m_sBoltGradeKP, m_dBoltDiamKP, m_dBoltHoleTolKP, 1, NY, 0, DY, Objects, m_iKPBoltFix, BoltNo)

        ' Example with CornerTol 300 and three segments: segment 0 gets EndOffset 300, segment 1
        ' gets 300 at both ends, and segment 2 gets StartOffset 300. The outer ends keep the zeros
        ' that Query set.
        For i As Integer = 1 To m_objLineSegs.Count - 1
            m_objLineSegs(i - 1).EndOffset = m_dCornerTol
            m_objLineSegs(i).StartOffset = m_dCornerTol
        Next
        ' Post locations are recomputed after the offsets change. This must run before the corner
        ' post data below, which reads the resulting first and last posts.
        m_objLineSegs.ForEach(Sub(x) x.ReSpacePostLocations())
        For i As Integer = 1 To m_objLineSegs.Count - 1
            Dim A As HandRail_linear_SegmentData = m_objLineSegs(i - 1), B As HandRail_linear_SegmentData = m_objLineSegs(i)
            ' The last post of A becomes its panel-end corner post and the first post of B its
            ' panel-start corner post. The corner overload of GetRailPoints reads both through
            ' PostCnrPoints.
            A.SetCnrPostData(A.PostCount, Norvolio_Enums.mwCnrPostLocation.mw_PanelEnd, A(A.PostCount - 1).PostPoint(0), A(A.PostCount - 1).PostDistance)
            B.SetCnrPostData(1, Norvolio_Enums.mwCnrPostLocation.mw_PanelStart, B(0).PostPoint(0), B(0).PostDistance)
        Next

        Dim AllHeights As New ArrayList
        For Each Seg As HandRail_linear_SegmentData In m_objLineSegs
            Dim Heights As List(Of Double) = Nothing
            ' Creates the segment's posts and returns its rail heights. The heights are kept per
            ' segment in AllHeights for the corner rails.
            Dim Posts As List(Of SpecialPart) = Common.CreateSegmentPosts(Seg, HandRailType, arrCOI, PostNo, Heights)
            AllHeights.Add(Heights)
            ' Wraps the heights in a one-item list, so SegHeights(0) in GetRailPoints is this
            ' segment's heights.
            Dim SegHeights As New ArrayList From {Heights}
            ' Posts lean along the inverted side vector when PostsPerpendicular is 1, and stand
            ' along the Z axis otherwise.
            Dim PostVector As Vector3d = If(Seg.PostsPerpendicular = 1, GeometryFunctions.GetVectorInverse(Seg.VectorPerp, True), Vector3d.kZAxis)
            ' A bracket key other than 0 means the segment gets kick plates.
            Dim HasKickPlate As Boolean = Common.KickPlateBracket(Seg)("Key") <> 0
            ' Each pair of neighbouring posts forms a panel. Example: 5 posts give 4 panels, each
            ' with one rail per height.
            For i As Integer = 0 To Seg.PostCount - 2
                Dim PanelStart As Point3d = Seg(i).PostPoint(0), PanelEnd As Point3d = Seg(i + 1).PostPoint(0)
                For Level As Integer = 0 To Heights.Count - 1
                    ' Panel rails use zero offsets, and the top level is flagged so that
                    ' CreateRail can treat it differently.
                    Common.CreateRail(GetRailPoints(Level, SegHeights, Seg.ConnType_Start, Seg.ConnType_End, 0, 0, PanelStart, PanelEnd, Seg.VectorSegLength, m_dRailInsertLength, PostVector),
                                      Level = Heights.Count - 1, Seg.BendRadius, m_iRailConType, New List(Of HandRail_linear_SegmentData) From {Seg}, HandRailType, m_iWeld, m_dWeldSize, arrCOI, RailNo, WeldNo, FittingNo)
                Next
                ' Checks that a second post exists for this panel before using it as a kick plate
                ' end.
                If HasKickPlate AndAlso i + 1 < Posts.Count Then
                    Common.CreateKickPlate(Seg, PanelStart, PanelEnd, New List(Of SpecialPart) From {Posts(i), Posts(i + 1)}, New List(Of Point3d) From {PanelStart, PanelEnd}, HandRailType("Material"), m_iWeld, m_dWeldSize, arrCOI, KPNo, WeldNo, BoltTo)
                End If
            Next
        Next

        ' One corner rail per level for each pair of neighbouring segments. The level count comes
        ' from the first segment of the pair.
        For i As Integer = 1 To m_objLineSegs.Count - 1
            Dim Corner As New List(Of HandRail_linear_SegmentData) From {m_objLineSegs(i - 1), m_objLineSegs(i)}
            Dim CornerHeights As New ArrayList From {AllHeights(i - 1), AllHeights(i)}
            For Level As Integer = 0 To CornerHeights(0).Count - 1
                Common.CreateRail(GetRailPoints(Level, CornerHeights, Corner(0).ConnType_Start, Corner(1).ConnType_End, 0, 0, Corner, m_dRailInsertLength),
                                  Level = CornerHeights(0).Count - 1, Corner(0).BendRadius, m_iRailConType, Corner, HandRailType, m_iWeld, m_dWeldSize, arrCOI, RailNo, WeldNo, FittingNo)
            Next
        Next

        ' Every post, rail, weld, fitting, bolt and kick plate record gathered above is handed to
        ' the joint in one call.
        DirectCast(DatabaseManager.Open(JointId), IJoint).SetCreatedObjects(arrCOI)
    End Sub

    Public Function GetTableName() As String Implements IRule.GetTableName
        ' Name of the rule's parameter table.
        GetTableName = "AstorRules.RULE_Norvolio_Handrail_P"
    End Function
    ''' <summary>
    ''' Read by Query, Load and CreateObjects to open the joint.
    ''' </summary>
    Public Property JointId() As ObjectId Implements IRule.JointId
        Get
            Return mJointID
        End Get
        Set(value As ObjectId)
            mJointID = value
        End Set
    End Property

End Class
