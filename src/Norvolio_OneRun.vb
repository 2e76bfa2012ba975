' Builds a handrail run along a chain of selected beams and kick plates, as an Advance Steel joint
' rule. Query takes the selected supports and two picked points, groups consecutive supports into
' line segments in m_objLineSegs, and registers the supports plus two user-defined points as the
' joint's inputs. Save and Load store the rule values and the per-segment data under key names
' with a version number, and Load rebuilds the segments from the joint inputs in the same order.
' GetRulePages shows the same keys as dialog fields, with one post page per segment. CreateObjects
' makes the posts, kick plates and rails from this state, so Query or Load must fill m_objLineSegs
' first.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.CADLink
Imports Autodesk.AdvanceSteel.ConstructionTypes

Imports Autodesk.AdvanceSteel.DotNetRoots.Units
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.NetworkUtility
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.Services

Imports Norvolio.DebugUtilities
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess
Imports Autodesk.AdvanceSteel.DotNetRoots.Utility

''' <summary>
''' The interface methods are called separately, so every value they share lives in the public
''' fields below and is not passed between calls.
''' </summary>
Public Class Norvolio_OneRun
    Implements IRule


#Region "JOINT"
    ' Identifier for user optional object parameter passing
    Private mJointID As ObjectId = Nothing

    ' Define the joint id for the linear hand rail
    Public Property JointId() As ObjectId Implements IRule.JointId
        Get
            ' Query reads this id to set the joint inputs, and Load and CreateObjects open the
            ' joint through it, so it must be assigned before any of those calls.
            Return mJointID
        End Get
        Set(value As ObjectId)
            mJointID = value
        End Set
    End Property
#End Region


#Region "Variables"

    'Hand Rail Standard Values
    Public m_iHandrailType As Integer
    ''' <summary>
    ''' In GetRailPoints, connection type 1 subtracts this length from the start and end offsets on
    ''' every level except the top one. With an offset of 300 and an insert length of 100, the lower
    ''' rails end 200 from the segment ends. Saved data older than version 3 loads it as 100.
    ''' </summary>
    Public m_dRailInsertLength As Double                    'Additional_RailInsertLength
    ''' <summary>
    ''' After the segments are built, Query overwrites this with the first segment's start point and
    ''' writes it to the model as the next-to-last joint input.
    ''' </summary>
    Public m_ptStartPoint As Point3d                        'Additional_StartPoint
    ''' <summary>
    ''' After the segments are built, Query overwrites this with the last segment's end point,
    ''' projected onto the beam work plane, and writes it as the last joint input.
    ''' </summary>
    Public m_ptEndPoint As Point3d                          'Additional_EndPoint

    'Hand Rail UI Values
    'Standard Page 1
    Public m_iRailConType As Integer                        'Standard_Pg1_RailConType
    ''' <summary>
    ''' Passed to the template segment in Query, so every new segment starts with this post spacing.
    ''' </summary>
    Public m_dMaxSpacing As Double                          'Standard_Pg1_MaxSpacing
    ''' <summary>
    ''' Load never lets this fall below the StandardRadius of the chosen handrail type row.
    ''' CreateObjects passes it to every rail.
    ''' </summary>
    Public m_dStandardBendRadius As Double                  'Standard_Pg1_BendRadius
    Public m_dOffsetStart As Double                         'Standard_Pg1_StartOffset
    ''' <summary>
    ''' GetRailPoints reads 0 and 1 as "use the start offset" and 2 as "no offset". Any other value
    ''' leaves the offset at zero.
    ''' </summary>
    Public m_iStartConType As Integer                       'Standard_Pg1_StartConType
    Public m_dOffsetEnd As Double                           'Standard_Pg1_EndOffset
    Public m_iEndConType As Integer                         'Standard_Pg1_EndConType
    ''' <summary>
    ''' The fallback default is 3. The value is handed to the kick plate and rail helpers together
    ''' with m_dWeldSize.
    ''' </summary>
    Public m_iWeld As Integer                               'Standard_Pg1_Weld
    Public m_dWeldSize As Double                            'Standard_Pg1_WeldSize
    'Standard Page 2
    Public m_sBoltType As String                            'Standard_Pg2_Type
    Public m_sBoltGrade As String                           'Standard_Pg2_Assembly
    Public m_sBoltSet As String                             'Standard_Pg2_Material
    Public m_dBoltDiam As Double                            'Standard_Pg2_Diameter
    Public m_dBoltHoleTol As Double                         'Standard_Pg2_Tol
    ''' <summary>
    ''' The _KP bolt set is the one CreateObjects passes to CreateBoltAt for kick plates. Data saved
    ''' before version 3 lacks these keys, so Load fills them from the same C401 settings defaults
    ''' that loadDefaultValues uses.
    ''' </summary>
    Public m_sBoltTypeKP As String                          'Standard_Pg2_Type_KP
    Public m_sBoltGradeKP As String                         'Standard_Pg2_Assembly_KP
    Public m_sBoltSetKP As String                           'Standard_Pg2_Material_KP
    Public m_dBoltDiamKP As Double                          'Standard_Pg2_Diameter_KP
    Public m_dBoltHoleTolKP As Double                       'Standard_Pg2_Tol_KP
    ''' <summary>
    ''' Passed to the bolt pattern's Connect call as its fixing argument. The fallback default is 2.
    ''' </summary>
    Public m_iKPBoltFix As Integer                          'Standard_Pg2_BoltFix
    'Post Pages
    Public m_iCurrentLineSegmentIndex As Integer
    'Hand Rail UI Calculated Values
    Public m_objLineSegs As New List(Of HandRail_linear_SegmentData)
    'Rule UI Values
    Public m_iNoOfBeams As Integer
    ''' <summary>
    ''' Load fills this and the next list with one entry per segment, taken from the running post
    ''' totals that Save writes. Segments with 3 and 4 posts give the start/end pairs 0/3 and 3/7.
    ''' </summary>
    Public m_lstPostIndexStart As New List(Of Integer)
    Public m_lstPostIndexEnd As New List(Of Integer)

#End Region
#Region "Rule"
    'The method defines the object insertiion input 
    Public Sub Query(UI As IUI) Implements IRule.Query


        Dim sFilter As New ClassTypeFilter
        sFilter.AppendAcceptedClass(FilerObject.eObjectType.kBeam)


        ' Selection, the two point picks and the zero-length check all run before any segment
        ' exists, so a cancelled or invalid input stops the rule by an exception, and nothing has
        ' been written to the model at that point.
        Dim OpError As eUIErrorCodes = eUIErrorCodes.kUINoError
        ' The order of the returned collection drives the segment grouping below and later the
        ' slicing of the joint inputs in Load. A no-selection, cancel or abort code aborts the
        ' rule.
        Dim colObjects As IEnumerable(Of FilerObject) = UI.SelectObjects(190040, OpError)
        If OpError = eUIErrorCodes.kNoObjectSelected OrElse OpError = eUIErrorCodes.kUserCancelled OrElse OpError = eUIErrorCodes.kUIAborted Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190041))
        End If

        Dim ptStart As Point3d
        ' A Nothing result ends the rule. Otherwise the point is kept as the run start, and the
        ' first segment uses it.
        ptStart = UI.AcquirePoint(False, New Point3d(0.0, 0.0, 0.0), True, True, 190042, OpError)
        If ptStart Is Nothing Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190044))
        Else
            m_ptStartPoint = ptStart
        End If

        Dim ptEnd As Point3d
        ptEnd = UI.AcquirePoint(False, New Point3d(0.0, 0.0, 0.0), True, True, 190043, OpError)
        If ptEnd Is Nothing Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190044))
        Else
            m_ptEndPoint = ptEnd
        End If

        ' A start point equal to the end point gives a zero vector and is rejected.
        Dim vVector As Vector3d = ptEnd.Subtract(ptStart)
        If vVector.IsZeroLength Then
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190045))
        End If

        ' The defaults must be loaded before the template segment is built, because the template
        ' reads m_dMaxSpacing and m_dStandardBendRadius.
        loadDefaultValues()


        ' Every segment made by CreateNewSegment is constructed from this template, so every
        ' segment gets the same initial spacing and bend radius.
        Dim DefaultSeg As New HandRail_linear_SegmentData(300.0, 300.0, m_dMaxSpacing, m_dStandardBendRadius)
        ' -1 means no segment exists yet. CreateNewSegment then skips linking a previous segment
        ' and moves the index to 0.
        Dim iSegNum As Integer = -1

        ' This counts every selected object, kick plates included, not only beams.
        m_iNoOfBeams = colObjects.Count

        Dim udpStart As UserDefinedPoint
        Dim udpEnd As UserDefinedPoint
        Dim allObjects As IEnumerable(Of FilerObject)

        ' The first object always opens segment 0, with the picked start point and the start
        ' offset. A contour plate always opens a new segment. A beam opens a new segment when the
        ' current one holds exactly one bent beam, or when it holds straight beams and the new
        ' beam does not pass the axis check against the last one. Otherwise the beam joins the
        ' current segment.
        For i = 0 To colObjects.Count - 1 'Loop All Selected Beams

            If i = 0 Then
                CreateNewSegment(DefaultSeg, iSegNum)
                m_objLineSegs(iSegNum).HRPostType = Norvolio_Enums.mwPostType.mwPostType_Top
                m_objLineSegs(iSegNum).StartPoint_Seg = m_ptStartPoint
                m_objLineSegs(iSegNum).StartOffset = m_dOffsetStart
                m_objLineSegs(iSegNum).ManualGauge = GetOffsetBasedOnObjectType(colObjects(i))

                'Add all the selected beams
                m_objLineSegs(iSegNum).AddSupportBeam = colObjects(i)
            Else
                Dim objCurrent As FilerObject = colObjects(i)
                If objCurrent.IsKindOf(FilerObject.eObjectType.kContourPlate) = True Then    'Add Kick plate (knocks colObjects)
                    ' The last segment is initialised here only once two or more segments exist.
                    If m_objLineSegs.Count > 1 Then
                        'Run initalisation (set previous end point and start point) on the previous segment
                        m_objLineSegs(m_objLineSegs.Count - 1).InitialiseStartPreviousEndPoints(False)
                    End If
                    CreateNewSegment(DefaultSeg, iSegNum)
                    m_objLineSegs(iSegNum).HRPostType = Norvolio_Enums.mwPostType.mwPostType_Top
                    m_objLineSegs(iSegNum).ManualGauge = GetOffsetBasedOnObjectType(objCurrent)
                    m_objLineSegs(iSegNum).AddSupportBeam = objCurrent
                ElseIf objCurrent.IsKindOf(FilerObject.eObjectType.kBeam) = True Then 'New Beam Startpoint is based on end point
                    ' A segment holding exactly one bent beam is closed, so the next beam always
                    ' starts a new segment.
                    If m_objLineSegs(iSegNum).SupportBeamCount(Norvolio_Enums.eMW_SupportBeamCountType.BentBeamCount) = 1 Then
                        If m_objLineSegs.Count > 1 Then
                            'Run initalisation (set previous end point and start point) on the previous segment
                            m_objLineSegs(m_objLineSegs.Count - 1).InitialiseStartPreviousEndPoints(False)
                        End If

                        ''End Point of the New Segment is start point of the start of the beam prerequisite to next point to the following beam
                        CreateNewSegment(DefaultSeg, iSegNum)
                        m_objLineSegs(iSegNum).HRPostType = Norvolio_Enums.mwPostType.mwPostType_Top
                        m_objLineSegs(iSegNum).ManualGauge = GetOffsetBasedOnObjectType(objCurrent)
                        m_objLineSegs(iSegNum).AddSupportBeam = objCurrent

                    ElseIf m_objLineSegs(iSegNum).SupportBeamCount(Norvolio_Enums.eMW_SupportBeamCountType.StraightBeamCount) > 0 Then
                        ' An aligned straight beam extends the current segment. A misaligned one
                        ' starts a new segment from the next branch.
                        If GeometryFunctions.CheckBeamAlignByAxis(CType(objCurrent, Beam), m_objLineSegs(iSegNum).LastSupportBeam) Then
                            m_objLineSegs(iSegNum).AddSupportBeam = objCurrent
                        Else 'Add new Segment for new Line
                            'Run initalisation (set previous end point and start point) on the previous segment
                            If m_objLineSegs.Count() >= 1 Then
                                m_objLineSegs.Last.InitialiseStartPreviousEndPoints(False)
                            End If

                            'End Point of the New Segment is start point of the start of the beam prerequisite to next point to the following beam
                            CreateNewSegment(DefaultSeg, iSegNum)
                            m_objLineSegs(iSegNum).HRPostType = Norvolio_Enums.mwPostType.mwPostType_Top
                            m_objLineSegs(iSegNum).ManualGauge = GetOffsetBasedOnObjectType(objCurrent)
                            m_objLineSegs(iSegNum).AddSupportBeam = objCurrent
                        End If
                    Else   'For First Bent beam
                        ' Any other combination of beam counts adds the beam to the current
                        ' segment without opening a new one.
                        m_objLineSegs(iSegNum).AddSupportBeam = objCurrent
                    End If
                End If
            End If
        Next

        ''Gets the final End point 
        m_objLineSegs(iSegNum).EndOffset = m_dOffsetEnd

        ' Only the last segment gets the end offset and an end point. That end point is projected
        ' onto the segment's beam work plane before its final initialisation with True.
        m_objLineSegs(iSegNum).EndPoint_Seg = m_objLineSegs(iSegNum).GetPointOnBeamWorkPlane(m_ptEndPoint)
        m_objLineSegs(iSegNum).InitialiseStartPreviousEndPoints(True)

        ' Each segment's PreviousSegmentLength ends up equal to its own SegmentLength.
        m_objLineSegs.ForEach(Sub(x) x.PreviousSegmentLength = x.SegmentLength)

        ' The stored points are replaced by the segment points, so the user-defined points written
        ' below sit where the run actually starts and ends.
        m_ptStartPoint = m_objLineSegs(0).StartPoint_Seg

        'Gets the final End point 
        m_ptEndPoint = m_objLineSegs(m_objLineSegs.Count - 1).EndPoint_Seg

        'Creates a UDP
        udpStart = New UserDefinedPoint(m_ptStartPoint)
        ' Each point is written to the database so that it can be a joint input. Load reads these
        ' points back as the last two inputs.
        udpStart.WriteToDb()

        udpEnd = New UserDefinedPoint(m_ptEndPoint)
        udpEnd.WriteToDb()


        ' The order is all supports in selection order, then the start point, then the end point.
        ' Load slices the supports by index and takes the points from the end, so this order must
        ' be kept.
        allObjects = colObjects.Concat(New FilerObject() {udpStart, udpEnd})

        ' More than two inputs means at least one support besides the two points. Otherwise the
        ' rule fails.
        If allObjects.Count > 2 Then
            Dim joint As IJoint = CType(DatabaseManager.Open(JointId), IJoint)
            If Not IsNothing(joint) Then
                ' Enumerable.Repeat gives every input object the same flag value 1.
                joint.SetInputObjects(allObjects, Enumerable.Repeat(1, allObjects.Count).ToArray())
            End If
        Else
            Throw New InvalidOperationException(AstCrtlDb.Instance.readGUI_PRP(190046))
        End If

    End Sub

    Public Sub Save(Filer As IFiler) Implements IRule.Save

        ' Load gates keys on this number: below 2 there is no SegManualGauge, below 3 there are no
        ' rail-insert, KP bolt or KPBoltFix keys, and below 4 there is no PostPerp. Adding keys
        ' needs a higher number and a matching branch in Load.
        Filer.WriteVersion(4)

        'HandRail values
        Filer.WriteItem(m_iHandrailType, "HandRailType")
        Filer.WriteItem(m_iNoOfBeams, "BeamCount")
        Filer.WriteItem(m_iStartConType, "StartConType")
        Filer.WriteItem(m_dOffsetStart, "StartOff")
        Filer.WriteItem(m_iEndConType, "EndConType")
        Filer.WriteItem(m_dOffsetEnd, "EndOff")
        Filer.WriteItem(m_dRailInsertLength, "RailInsertLength")
        Filer.WriteItem(m_iKPBoltFix, "KPBoltFix")
        Filer.WriteItem(m_iRailConType, "RailConType")
        Filer.WriteItem(m_dMaxSpacing, "MaxSpacing")
        Filer.WriteItem(m_dStandardBendRadius, "BendRadius")
        Filer.WriteItem(m_iWeld, "Weld")
        Filer.WriteItem(m_dWeldSize, "WeldSize")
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

        ' Per-segment keys carry a "Seg_<index>_" prefix, so segment 0's panel name is stored
        ' under "Seg_0_PanelName". GetRulePages binds its fields to the same names.
        Filer.WriteItem(m_objLineSegs.Count, "SegmentCount")


        ' This is a running post total across all segments, not a count that restarts per segment.
        Dim iTempLineCount As Integer = 0

        For JCounter As Integer = 0 To m_objLineSegs.Count - 1
            Dim sPrefixJ = "Seg_" & JCounter.ToString() & "_"

            Filer.WriteItem(m_objLineSegs(JCounter).PanelName, sPrefixJ & "PanelName")

            Filer.WriteItem(m_objLineSegs(JCounter).ManualGauge, sPrefixJ & "SegManualGauge")

            Filer.WriteItem(m_objLineSegs(JCounter).SegmentLength, sPrefixJ & "SegmentLength")
            Filer.WriteItem(m_objLineSegs(JCounter).PreviousSegmentLength, sPrefixJ & "PrevSegmentLength")


            Filer.WriteItem(m_objLineSegs(JCounter).StartOffset, sPrefixJ & "StartOffset")
            Filer.WriteItem(m_objLineSegs(JCounter).EndOffset, sPrefixJ & "EndOffset")

            Filer.WriteItem(m_objLineSegs(JCounter).BendRadius, sPrefixJ & "BendRadius")
            Filer.WriteItem(m_objLineSegs(JCounter).MaxSpacing, sPrefixJ & "MaxSpace")

            Filer.WriteItem(m_objLineSegs(JCounter).BendLengthPrevious, sPrefixJ & "BendLength1")
            Filer.WriteItem(m_objLineSegs(JCounter).BendLengthNext, sPrefixJ & "BendLength2")

            Filer.WriteItem(m_objLineSegs(JCounter).PostHaveBeenMoved, sPrefixJ & "ManualMoved")
            Filer.WriteItem(m_objLineSegs(JCounter).WhichBeam, sPrefixJ & "WhichBeam")
            Filer.WriteItem(m_objLineSegs(JCounter).HRLocation, sPrefixJ & "HRLocation")
            Filer.WriteItem(m_objLineSegs(JCounter).HRPostType, sPrefixJ & "HRPostType")
            Filer.WriteItem(m_objLineSegs(JCounter).HRKPType, sPrefixJ & "HRKPType")

            Filer.WriteItem(m_objLineSegs(JCounter).PostsPerpendicular, sPrefixJ & "PostPerp")

            Filer.WriteItem(m_objLineSegs(JCounter).KPStartOffset, sPrefixJ & "KPStOffset")
            Filer.WriteItem(m_objLineSegs(JCounter).KPEndOffset, sPrefixJ & "KPEdOffset")
            Filer.WriteItem(m_objLineSegs(JCounter).KPVertOffset, sPrefixJ & "KPVertOffset")
            Filer.WriteItem(m_objLineSegs(JCounter).KPFlip, sPrefixJ & "KPFlip")
            Filer.WriteItem(m_objLineSegs(JCounter).KPWeld, sPrefixJ & "KPWeld")

            Filer.WriteItem(m_objLineSegs(JCounter).HRKPProfile, sPrefixJ & "KPProfile")

            ''Post length Values
            Filer.WriteItem(m_objLineSegs(JCounter).PostCount, sPrefixJ & "PostCount")
            ' The start index is written before the segment's posts are counted and the end index
            ' after. This gives the half-open range of this segment's posts in the overall
            ' sequence.
            Filer.WriteItem(iTempLineCount, sPrefixJ & "PostIndexStart")
            For JPostLength = 0 To m_objLineSegs(JCounter).PostCount - 1
                Dim dPostDistance As Double = 0
                Dim sPrefixD As String = sPrefixJ & "Post-" & JPostLength.ToString() & "_"
                ' GetPostData returns the distance through its second argument. Each distance goes
                ' under a key such as "Seg_0_Post-2_Distance".
                m_objLineSegs(JCounter).GetPostData(JPostLength, dPostDistance)

                Filer.WriteItem(dPostDistance, sPrefixD & "Distance")
                iTempLineCount += 1
            Next
            Filer.WriteItem(iTempLineCount, sPrefixJ & "PostIndexEnd")

            ' Load uses these counts to take consecutive runs of supports from the joint inputs.
            ' The sum over all segments must therefore match the number of supports placed before
            ' the two points.
            Filer.WriteItem(m_objLineSegs(JCounter).SupportBeamCount(Norvolio_Enums.eMW_SupportBeamCountType.AllBeamCount), sPrefixJ & "SupportBeamCount")
        Next
    End Sub

    Public Sub Load(Filer As IFiler) Implements IRule.Load

        'Loads all the connected Beams
        Dim colInObjs As IEnumerable(Of FilerObject) = (TryCast(DatabaseManager.Open(JointId), IJoint)).InputObjects
        'Load Start and End point definition
        Dim StartPNT As UserDefinedPoint = TryCast(colInObjs.ElementAt(colInObjs.Count - 2), UserDefinedPoint)
        ' Query appended the start and end points last, so they are read from the end of the input
        ' list, and the supports are the entries before them.
        Dim EndPNT As UserDefinedPoint = TryCast(colInObjs.ElementAt(colInObjs.Count - 1), UserDefinedPoint)


        ' The version must be read before any item, because it decides which keys exist below.
        Dim iVersion As Integer = Filer.ReadVersion()

        'HandRail values
        m_iHandrailType = Convert.ToInt32(Filer.ReadItem("HandRailType"))
        ' The handrail type row supplies the minimum bend radius and the bend offset.
        ' GetHandRailType returns Nothing when the table or the key is missing.
        Dim DefaultDATA As DataRow = GetHandRailType(m_iHandrailType)

        m_iNoOfBeams = Convert.ToInt32(Filer.ReadItem("BeamCount"))
        m_iStartConType = Convert.ToInt32(Filer.ReadItem("StartConType"))
        m_dOffsetStart = Convert.ToDouble(Filer.ReadItem("StartOff"))
        m_iEndConType = Convert.ToInt32(Filer.ReadItem("EndConType"))
        m_dOffsetEnd = Convert.ToDouble(Filer.ReadItem("EndOff"))
        ' Data older than version 3 gets the same fallback values as loadDefaultValues.
        If iVersion >= 3 Then
            m_dRailInsertLength = Convert.ToDouble(Filer.ReadItem("RailInsertLength"))
            m_iKPBoltFix = Convert.ToInt32(Filer.ReadItem("KPBoltFix"))
        Else
            m_dRailInsertLength = 100
            m_iKPBoltFix = 2
        End If
        m_iRailConType = Convert.ToInt32(Filer.ReadItem("RailConType"))
        m_dMaxSpacing = Convert.ToDouble(Filer.ReadItem("MaxSpacing"))
        Dim tmpBend As Double = Convert.ToDouble(Filer.ReadItem("BendRadius"))
        Dim minBendRadius As Double = CDbl(DefaultDATA("StandardRadius"))
        ' The saved radius is clamped up to the type's standard radius. A saved 100 against a
        ' standard 140 becomes 140, and a saved 200 stays 200.
        m_dStandardBendRadius = If(tmpBend <= minBendRadius, minBendRadius, tmpBend)

        m_iWeld = Convert.ToInt32(Filer.ReadItem("Weld"))
        m_dWeldSize = Convert.ToDouble(Filer.ReadItem("WeldSize"))
        m_sBoltType = CStr(Filer.ReadItem("BoltType"))
        m_sBoltSet = CStr(Filer.ReadItem("BoltSetName"))
        m_sBoltGrade = CStr(Filer.ReadItem("BoltGrade"))
        m_dBoltDiam = Convert.ToDouble(Filer.ReadItem("BoltDiameter"))
        m_dBoltHoleTol = Convert.ToDouble(Filer.ReadItem("BoltTol"))

        If iVersion >= 3 Then
            m_sBoltTypeKP = CStr(Filer.ReadItem("BoltTypeKP"))
            m_sBoltSetKP = CStr(Filer.ReadItem("BoltSetNameKP"))
            m_sBoltGradeKP = CStr(Filer.ReadItem("BoltGradeKP"))
            m_dBoltDiamKP = Convert.ToDouble(Filer.ReadItem("BoltDiameterKP"))
            m_dBoltHoleTolKP = Convert.ToDouble(Filer.ReadItem("BoltTolKP"))
        Else
            m_sBoltTypeKP = AstorSettings.Instance.GetDefaultString("C401_Norm")
            m_sBoltSetKP = AstorSettings.Instance.GetDefaultString("C401_Garnitur")
            m_sBoltGradeKP = AstorSettings.Instance.GetDefaultString("C401_Material")
            m_dBoltDiamKP = AstorSettings.Instance.GetDefaultDouble("C401_Diameter")
            m_dBoltHoleTolKP = AstorSettings.Instance.GetDefaultDouble("C401_HoleTolerance")
        End If

        ' This is an offset into the joint inputs that advances by each segment's support count.
        Dim supportBeamCounts = 0
        ' One entry per loaded segment; each Load starts the lists afresh.
        m_lstPostIndexStart.Clear()
        m_lstPostIndexEnd.Clear()
        ' The segments are rebuilt in saved order, because each one after the first links to the
        ' segment loaded just before it.
        Dim iSegCount As Integer = Convert.ToInt32(Filer.ReadItem("SegmentCount"))

        For iCounter As Integer = 0 To iSegCount - 1
            Dim sPrefixCounter As String = "Seg_" & iCounter.ToString() & "_"
            Dim CurSegment As New HandRail_linear_SegmentData()

            ' Only the first segment takes its start from the start point. The later segments are
            ' linked to the previous segment, which is already stored at index iCounter - 1.
            If iCounter = 0 Then
                CurSegment.StartPoint_Seg = StartPNT.Point
            Else
                CurSegment.SetPreviousSegData(m_objLineSegs(iCounter - 1))
            End If
            CurSegment.HandRailType = m_iHandrailType
            CurSegment.PanelName = DirectCast(Filer.ReadItem(sPrefixCounter & "PanelName"), String)

            CurSegment.SegmentLength = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "SegmentLength"))
            CurSegment.PreviousSegmentLength = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "PrevSegmentLength"))

            CurSegment.StartOffset = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "StartOffset"))
            CurSegment.EndOffset = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "EndOffset"))

            CurSegment.BendRadius = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "BendRadius"))
            CurSegment.MaxSpacing = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "MaxSpace"))

            ' Data before version 2 has no manual gauge, so the segment keeps whatever value it
            ' was constructed with.
            If iVersion >= 2 Then
                CurSegment.ManualGauge = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "SegManualGauge"))
            End If

            Dim dBendLength1 As Double = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "BendLength1"))
            Dim dBendLength2 As Double = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "BendLength2"))
            Dim AngleBend As Double = CDbl(DefaultDATA("AngleBendOffset"))

            CurSegment.BendLengthPrevious = dBendLength1
            CurSegment.BendLengthNext = dBendLength2
            CurSegment.WhichBeam = Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "WhichBeam"))

            CurSegment.HRPostType = CType(Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "HRPostType")), Norvolio_Enums.mwPostType)
            CurSegment.HRKPType = Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "HRKPType"))
            CurSegment.HRKPProfile = DirectCast(Filer.ReadItem(sPrefixCounter & "KPProfile"), String)

            CurSegment.KPStartOffset = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "KPStOffset"))
            CurSegment.KPEndOffset = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "KPEdOffset"))

            ' A missing PostPerp counts as 0. GetRailPoints then uses world Z as the up direction
            ' for this segment instead of its perpendicular vector.
            If iVersion >= 4 Then
                CurSegment.PostsPerpendicular = Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "PostPerp"))
            Else
                CurSegment.PostsPerpendicular = 0
            End If

            CurSegment.KPVertOffset = Convert.ToDouble(Filer.ReadItem(sPrefixCounter & "KPVertOffset"))
            CurSegment.KPFlip = Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "KPFlip"))
            CurSegment.KPWeld = Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "KPWeld"))
            CurSegment.HRLocation = CType(Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "HRLocation")), Norvolio_Enums.mwHrLocation)


            ' With saved counts of 2 and 3, segment 0 takes inputs 0-1, segment 1 takes inputs
            ' 2-4, and the offset ends at 5.
            Dim iSupportBeamCount As Integer = Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "SupportBeamCount"))
            Dim SupportBeamIndex As Integer = 0
            For SupportBeamIndex = supportBeamCounts To supportBeamCounts + iSupportBeamCount - 1
                CurSegment.AddSupportBeam = colInObjs(SupportBeamIndex)
            Next
            supportBeamCounts += iSupportBeamCount

            ''Post length Values
            CurSegment.PostHaveBeenMoved = Convert.ToBoolean(Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "ManualMoved")))
            m_lstPostIndexStart.Add(Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "PostIndexStart")))
            m_lstPostIndexEnd.Add(Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "PostIndexEnd")))
            ' Moved posts get their saved distances back one by one. Otherwise the posts are
            ' recomputed from the segment's spacing. In both cases the last segment's end point is
            ' set from the end point input before the posts are placed.
            If CurSegment.PostHaveBeenMoved Then
                'prerequisite Endpoint is the start point of the beam
                If iCounter = iSegCount - 1 Then
                    CurSegment.EndPoint_Seg = CurSegment.GetPointOnBeamWorkPlane(EndPNT.Point)
                End If

                Dim iPostCount As Integer = Convert.ToInt32(Filer.ReadItem(sPrefixCounter & "PostCount"))
                For iPostCounter = 0 To iPostCount - 1
                    Dim sPrefixPostCounter As String = sPrefixCounter & "Post-" & iPostCounter.ToString() & "_"
                    Dim dDistance As Double = Convert.ToDouble(Filer.ReadItem(sPrefixPostCounter & "Distance"))
                    CurSegment.SetPostData(iPostCounter, dDistance)
                Next
            Else
                'prerequisite Endpoint is the start point of the beam
                If iCounter = iSegCount - 1 Then
                    CurSegment.EndPoint_Seg = CurSegment.GetPointOnBeamWorkPlane(EndPNT.Point)
                End If

                CurSegment.CreatePostLocations()
            End If

            ' An existing slot is overwritten at the same index, and new segments are appended
            ' after the current end.
            If iCounter < m_objLineSegs.Count() Then
                m_objLineSegs(iCounter) = CurSegment
            Else
                m_objLineSegs.Add(CurSegment)
            End If

            CurSegment = Nothing
        Next

    End Sub
    Public Sub GetRulePages(Builder As IRuleUIBuilder) Implements IRule.GetRulePages
        ' The sheet and its pages use numeric resource ids for prompts and bitmaps.
        Builder.SheetPromptId = 190074
        Builder.FirstPageBitmapIdx = 190000
        Builder.SheetDimension = IRuleUIBuilder.eSheetDimension.mediumDimension
        Dim page0 As Integer = Builder.BuildRulePage(190075, -1, 190001)

        ' The key strings here are the names Save writes and Load reads, so a renamed key must
        ' change in all three methods.
        Builder.AddSelectorCustom(page0, AstCrtlDb.Instance.readUPS_PRP(190078), "HandRailType", "RULE_Norvolio_HandrailType")
        Builder.AddSelectorCustom(page0, AstCrtlDb.Instance.readUPS_PRP(190079), "StartConType", "RULE_Norvolio_EndConType")
        Builder.AddTextBox(page0, AstCrtlDb.Instance.readUPS_PRP(190080), "StartOff", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddSelectorCustom(page0, AstCrtlDb.Instance.readUPS_PRP(190082), "EndConType", "RULE_Norvolio_EndConType")
        Builder.AddTextBox(page0, AstCrtlDb.Instance.readUPS_PRP(190083), "EndOff", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(page0, AstCrtlDb.Instance.readUPS_PRP(190085), "BendRadius", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddTextBox(page0, AstCrtlDb.Instance.readUPS_PRP(190105), "RailInsertLength", GetType(Double), Unit.eUnitType.kDistance)
        Builder.AddSelectorCustom(page0, AstCrtlDb.Instance.readUPS_PRP(190088), "RailConType", "RULE_Norvolio_RailConType")
        ' The Weld selector is a list built with no preset entries.
        Builder.AddSelector(page0, IRuleUIBuilder.eSelectorType.list, AstCrtlDb.Instance.readUPS_PRP(190086), "Weld", New String() {})
        Builder.AddTextBox(page0, AstCrtlDb.Instance.readUPS_PRP(190087), "WeldSize", GetType(Double), Unit.eUnitType.kDistance)

        Dim page1 As Integer = Builder.BuildRulePage(190077, -1, 190002)
        ' One selector binds the four bolt keys at once: standard, grade, diameter and set name.
        Builder.AddBoltSelector(page1, AstCrtlDb.Instance.readUPS_PRP(190089), "BoltType", "BoltGrade", "BoltDiameter", "BoltSetName")
        Builder.AddTextBox(page1, AstCrtlDb.Instance.readUPS_PRP(190090), "BoltTol", GetType(Double), Unit.eUnitType.kDistance)

        Builder.AddBoltSelector(page1, AstCrtlDb.Instance.readUPS_PRP(190112), "BoltTypeKP", "BoltGradeKP", "BoltDiameterKP", "BoltSetNameKP")
        Builder.AddTextBox(page1, AstCrtlDb.Instance.readUPS_PRP(190113), "BoltTolKP", GetType(Double), Unit.eUnitType.kDistance)

        Builder.AddSelectorCustom(page1, AstCrtlDb.Instance.readUPS_PRP(190114), "KPBoltFix", "RULE_Norvolio_KickPlateBoltAss")


        ' all post pages
        For iCounter As Integer = 0 To m_objLineSegs.Count - 1
            ' One post page per segment. Each field binds to that segment's "Seg_<index>_" keys.
            Dim MPPage1 As Integer = Builder.BuildRulePage(190076, -1, 190003)

            Builder.AddTextBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190091), "Seg_" & iCounter.ToString() & "_StartOffset", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddTextBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190092), "Seg_" & iCounter.ToString() & "_EndOffset", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddTextBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190084), "Seg_" & iCounter.ToString() & "_MaxSpace", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddTextBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190104), "Seg_" & iCounter.ToString() & "_SegManualGauge", GetType(Double), Unit.eUnitType.kDistance)

            Builder.AddCheckBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190126), "Seg_" & iCounter.ToString() & "_PostPerp")


            Builder.AddSelectorCustom(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190093), "Seg_" & iCounter.ToString() & "_HRPostType", "RULE_Norvolio_PostType")
            Builder.AddSelectorCustom(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190094), "Seg_" & iCounter.ToString() & "_HRLocation", "RULE_Norvolio_PostSide")
            Builder.AddSelectorCustom(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190097), "Seg_" & iCounter.ToString() & "_HRKPType", "RULE_Norvolio_KickPlateBracket")
            ' An editable list preset with the single entry "F".
            Builder.AddSelector(MPPage1, IRuleUIBuilder.eSelectorType.editlist, AstCrtlDb.Instance.readUPS_PRP(190098), "Seg_" & iCounter.ToString() & "_KPProfile", New String() {"F"})
            Builder.AddTextBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190099), "Seg_" & iCounter.ToString() & "_KPStOffset", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddTextBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190100), "Seg_" & iCounter.ToString() & "_KPEdOffset", GetType(Double), Unit.eUnitType.kDistance)
            Builder.AddCheckBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190102), "Seg_" & iCounter.ToString() & "_KPFlip")
            Builder.AddCheckBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190103), "Seg_" & iCounter.ToString() & "_KPWeld")

            ' Bend lengths are shown for middle segments, for segment 0 only when more than one
            ' segment exists, and never for the last one. With three segments, pages 0 and 1 show
            ' both fields and page 2 shows none. With one segment, Case 0 matches first and shows
            ' none.
            Select Case iCounter
                Case 0
                    If m_objLineSegs.Count > 1 Then
                        Builder.AddTextBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190095), "Seg_" & iCounter.ToString() & "_BendLength1", GetType(Double), Unit.eUnitType.kDistance)
                        Builder.AddTextBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190096), "Seg_" & iCounter.ToString() & "_BendLength2", GetType(Double), Unit.eUnitType.kDistance)
                    End If
                Case m_objLineSegs.Count - 1

                Case Else
                    Builder.AddTextBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190095), "Seg_" & iCounter.ToString() & "_BendLength1", GetType(Double), Unit.eUnitType.kDistance)
                    Builder.AddTextBox(MPPage1, AstCrtlDb.Instance.readUPS_PRP(190096), "Seg_" & iCounter.ToString() & "_BendLength2", GetType(Double), Unit.eUnitType.kDistance)
            End Select


        Next


    End Sub
    ''' <summary>
    ''' Names the rules table used for this rule.
    ''' </summary>
    Public Function GetTableName() As String Implements IRule.GetTableName
        Return "AstorRules.RULE_Norvolio_Handrail"
    End Function
    ''' <summary>
    ''' Builds the handrail: posts on every segment, one rail per level through all segments and a
    ''' kick plate fixed to the posts of each segment that has a bracket; the records go to the
    ''' joint.
    ''' </summary>
    Public Sub CreateObjects() Implements IRule.CreateObjects
        ' arrCOI collects every created object and goes to the joint in a single SetCreatedObjects
        ' call at the end.
        Dim arrCOI As New List(Of CreatedObjectInformation)
        Dim HandRailType As DataRow = GetHandRailType(m_iHandrailType)
        Dim SegHeights As New ArrayList
        ' Running counters handed to the helper calls, so that numbering continues across segments
        ' and levels.
        Dim PostNo, RailNo, WeldNo, BoltNo, FittingNo, KPNo As Integer
        ' Kick plates are bolted with the kick plate bolt set.
        Dim BoltTo As Action(Of Point3d, Vector3d, Vector3d, Integer, Double, List(Of FilerObject)) =
            Sub(At, XVector, YVector, NY, DY, Objects) CreateBoltAt(arrCOI, At, XVector, YVector, m_sBoltTypeKP, m_sBoltSetKP, m_sBoltGradeKP, m_dBoltDiamKP, m_dBoltHoleTolKP, 1, NY, 0, DY, Objects, m_iKPBoltFix, BoltNo)

        ' Each segment's height list is added to SegHeights at that segment's index. GetRailPoints
        ' depends on this index match.
        For Each Seg As HandRail_linear_SegmentData In m_objLineSegs
            Dim Heights As List(Of Double) = Nothing
            Dim Posts As List(Of SpecialPart) = Common.CreateSegmentPosts(Seg, HandRailType, arrCOI, PostNo, Heights)
            SegHeights.Add(Heights)
            ' A bracket key other than 0 means this segment gets a kick plate, fixed to its posts
            ' at each post's first point.
            If Common.KickPlateBracket(Seg)("Key") <> 0 Then
                Common.CreateKickPlate(Seg, Nothing, Nothing, Posts, Enumerable.Range(0, Seg.PostCount).Select(Function(i) Seg(i).PostPoint(0)).ToList, HandRailType("Material"), m_iWeld, m_dWeldSize, arrCOI, KPNo, WeldNo, BoltTo)
            End If
        Next

        ' The number of levels comes from the first segment. The last level is treated as the top
        ' one in the CreateRail flag and in GetRailPoints.
        For Level As Integer = 0 To SegHeights(0).Count - 1
            Common.CreateRail(GetRailPoints(Level, SegHeights, m_dRailInsertLength), Level = SegHeights(0).Count - 1, m_dStandardBendRadius, m_iRailConType, m_objLineSegs, HandRailType, m_iWeld, m_dWeldSize, arrCOI, RailNo, WeldNo, FittingNo)
        Next

        DirectCast(DatabaseManager.Open(JointId), IJoint).SetCreatedObjects(arrCOI)
    End Sub
#End Region
#Region "Process"
    ''' <summary>
    ''' The first row of the rules table whose Comment is 'Default' or 'DEFAULT' supplies every
    ''' value. Without such a row, or without the table, the hard-coded values below apply. A
    ''' message reports which source was used.
    ''' </summary>
    Private Sub loadDefaultValues()

        Dim CustomValuesLoaded As Boolean = False

        If AstorRules.Instance.TableExist(c_IRULETABLENAME) Then
            ' Only these two spellings match. Other letter cases are not selected.
            Dim DataRows() As DataRow = AstorRules.Instance.ReadTable(c_IRULETABLENAME).Select("Comment = 'Default' OR Comment = 'DEFAULT'")
            If DataRows.Length > 0 Then
                Dim myRow As DataRow = DataRows(0)

                m_iHandrailType = CInt(myRow("HandRailType"))
                m_iRailConType = CInt(myRow("RailConType"))
                m_dOffsetStart = CDbl(myRow("StartOff"))
                m_iStartConType = CInt(myRow("StartConType"))
                m_dOffsetEnd = CDbl(myRow("EndOff"))
                m_iEndConType = CInt(myRow("EndConType"))

                m_dRailInsertLength = CDbl(myRow("RailInsertLength"))
                m_iKPBoltFix = CInt(myRow("KPBoltFix"))

                m_dMaxSpacing = CDbl(myRow("MaxSpacing"))
                m_dStandardBendRadius = CDbl(myRow("BendRadius"))
                m_iWeld = CInt(myRow("Weld"))
                m_dWeldSize = CDbl(myRow("WeldSize"))

                m_dBoltDiam = CDbl(myRow("BoltDiameter"))
                m_dBoltHoleTol = CDbl(myRow("BoltTol"))
                m_sBoltType = CStr(myRow("BoltType"))
                m_sBoltSet = CStr(myRow("BoltSetName"))
                m_sBoltGrade = CStr(myRow("BoltGrade"))

                m_dBoltDiamKP = CDbl(myRow("BoltDiameterKP"))
                m_dBoltHoleTolKP = CDbl(myRow("BoltTolKP"))
                m_sBoltTypeKP = CStr(myRow("BoltTypeKP"))
                m_sBoltSetKP = CStr(myRow("BoltSetNameKP"))
                m_sBoltGradeKP = CStr(myRow("BoltGradeKP"))

                CustomValuesLoaded = True
                PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190047), True)
            End If
        End If


        ' These fallbacks match the values Load uses for keys missing in older data: 100 for the
        ' rail insert length and 2 for KPBoltFix.
        If Not CustomValuesLoaded Then
            m_iHandrailType = 0
            m_iRailConType = 0

            m_dOffsetStart = 300
            m_iStartConType = 1

            m_dOffsetEnd = 300
            m_iEndConType = 1

            m_dRailInsertLength = 100
            m_iKPBoltFix = 2

            m_dMaxSpacing = 2000
            m_dStandardBendRadius = 140
            m_iWeld = 3
            m_dWeldSize = 3

            m_dBoltDiam = AstorSettings.Instance.GetDefaultDouble("C401_Diameter")
            m_dBoltHoleTol = AstorSettings.Instance.GetDefaultDouble("C401_HoleTolerance")
            m_sBoltType = AstorSettings.Instance.GetDefaultString("C401_Norm")
            m_sBoltSet = AstorSettings.Instance.GetDefaultString("C401_Garnitur")
            m_sBoltGrade = AstorSettings.Instance.GetDefaultString("C401_Material")

            m_dBoltDiamKP = AstorSettings.Instance.GetDefaultDouble("C401_Diameter")
            m_dBoltHoleTolKP = AstorSettings.Instance.GetDefaultDouble("C401_HoleTolerance")
            m_sBoltTypeKP = AstorSettings.Instance.GetDefaultString("C401_Norm")
            m_sBoltSetKP = AstorSettings.Instance.GetDefaultString("C401_Garnitur")
            m_sBoltGradeKP = AstorSettings.Instance.GetDefaultString("C401_Material")

            PrintMessage(AstCrtlDb.Instance.readGUI_PRP(190048), True)
        End If

    End Sub
    ''' <summary>
    ''' Builds one bolt pattern through the connection objects, overrides the hole on the first
    ''' plate among them, and adds the pattern to the created-object list under "Bolt".
    ''' </summary>
    Private Sub CreateBoltAt(ByRef CreatedEntityCollection As List(Of CreatedObjectInformation),
                             BoltInsertPoint As Point3d, ByVal BoltXVector As Vector3d, BoltYVector As Vector3d,
                             BoltAssembly As String, BoltSet As String, BoltMaterial As String, Diameter As Double, HoleTolerance As Double, BoltXCount As Integer, BoltYCount As Integer,
                             BoltXCenter As Double, BoltYCenter As Double, ConnectionObjects As List(Of FilerObject), KPBoltFixing As Integer, ByRef BoltNo As Integer)

        ' The pattern is written to the database before its counts, spacing and bolt properties
        ' are set.
        Dim KP_bp As New InfinitMidScrewBoltPattern(BoltInsertPoint, BoltXVector, BoltYVector)
        If Not IsNothing(KP_bp) Then
            KP_bp.WriteToDb()
            KP_bp.Nx = BoltXCount
            KP_bp.Ny = BoltYCount
            KP_bp.Dy = BoltYCenter
            KP_bp.Dx = BoltXCenter
            KP_bp.Standard = BoltAssembly
            KP_bp.BoltAssembly = BoltSet
            KP_bp.Grade = BoltMaterial
            KP_bp.ScrewDiameter = Diameter
            KP_bp.HoleTolerance = HoleTolerance

            ' The hash set drops duplicate objects before they are connected.
            Dim HashSetObjects As New HashSet(Of FilerObject)
            HashSetObjects.UnionWith(ConnectionObjects)

            ' The first plate in the list, by position, is the one whose hole definition is
            ' replaced below.
            Dim PlateIndex As Integer = -1
            For i = 0 To ConnectionObjects.Count - 1
                If ConnectionObjects(i).IsKindOf(FilerObject.eObjectType.kPlate) Then
                    PlateIndex = i
                    Exit For
                End If
            Next

            KP_bp.Connect(HashSetObjects.ToArray(), KPBoltFixing)
            Dim threadElementsTemp As IEnumerable(Of ObjectId) = Enumerable.Empty(Of ObjectId)()
            'Function to get the connected beam on one side 
            KP_bp.GetConnectedElements(threadElementsTemp, 1)

            ' This finds the plate's position among the elements the pattern reports as connected
            ' on side 1, because the hole definition is addressed by that position.
            Dim connElemIdx As Integer = -1
            For idx = 0 To threadElementsTemp.Count - 1
                If (threadElementsTemp(idx).Equals(ConnectionObjects(PlateIndex).GetObjectId())) Then
                    connElemIdx = idx
                    Exit For
                End If
            Next

            ' The hole is forced to a round hole with the bolt diameter and tolerance, and marked
            ' as changed by the user.
            Dim hole_def As HoleDefinition = KP_bp.GetHoleDefinition(connElemIdx)
            hole_def.ChangedByUser = 1
            hole_def.ConnElemIndex = 1
            hole_def.HoleType = Hole.eHoleType.kRound
            hole_def.HoleDiameter = Diameter
            hole_def.Direction = Hole.eSlottedHoleOrientation.kXPos
            hole_def.HoleTolerance = HoleTolerance
            ' set holedefinition for the connected plate
            KP_bp.SetHoleDefinition(connElemIdx, hole_def)

            FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(KP_bp, CreatedEntityCollection, "Bolt", BoltNo)

        End If
    End Sub
    ''' <summary>
    ''' Returns one rail polyline for a level, ordered from run start to run end. The points are
    ''' gathered backwards, starting at the end point, then the corners between segments, then the
    ''' start point, and the list is reversed before it is returned.
    ''' </summary>
    Private Function GetRailPoints(ByVal Level As Integer, ByVal SegHeights As ArrayList, ByVal RailInsertLen As Double) As List(Of Point3d)
        Dim RailpntList As New List(Of Point3d)

        Dim StartOff As Double = 0
        Dim EndOff As Double = 0

        ''Applies a Point based on the Rail Connection Type
        Select Case m_iRailConType
            ' Connection type 0 or 2 and type 1 give the same offsets. Only the top level keeps
            ' the full offsets, and connection type 1 on the ends pulls the lower levels in by
            ' RailInsertLen. Type 2 on an end always gives 0.
            Case 0, 2
                If Level = SegHeights(0).Count - 1 Then
                    'Make adjustment for Start Point
                    Select Case m_iStartConType
                        Case 0
                            StartOff = m_dOffsetStart
                        Case 1
                            StartOff = m_dOffsetStart
                        Case 2
                            StartOff = 0
                    End Select
                    'Make adjustment for End Point
                    Select Case m_iEndConType
                        Case 0
                            EndOff = m_dOffsetEnd
                        Case 1
                            EndOff = m_dOffsetEnd
                        Case 2
                            EndOff = 0
                    End Select
                Else
                    'Make adjustment for Start Point
                    Select Case m_iStartConType
                        Case 0
                            StartOff = m_dOffsetStart
                        Case 1
                            StartOff = m_dOffsetStart - RailInsertLen
                        Case 2
                            StartOff = 0
                    End Select
                    'Make adjustment for End Point
                    Select Case m_iEndConType
                        Case 0
                            EndOff = m_dOffsetEnd
                        Case 1
                            EndOff = m_dOffsetEnd - RailInsertLen
                        Case 2
                            EndOff = 0
                    End Select
                End If
            Case 1
                If Level = SegHeights(0).Count - 1 Then
                    'Make adjustment for Start Point
                    Select Case m_iStartConType
                        Case 0
                            StartOff = m_dOffsetStart
                        Case 1
                            StartOff = m_dOffsetStart
                        Case 2
                            StartOff = 0
                    End Select
                    'Make adjustment for End Point
                    Select Case m_iEndConType
                        Case 0
                            EndOff = m_dOffsetEnd
                        Case 1
                            EndOff = m_dOffsetEnd
                        Case 2
                            EndOff = 0
                    End Select
                Else
                    'Make adjustment for Start Point
                    Select Case m_iStartConType
                        Case 0
                            StartOff = m_dOffsetStart
                        Case 1
                            StartOff = m_dOffsetStart - RailInsertLen
                        Case 2
                            StartOff = 0
                    End Select
                    'Make adjustment for End Point
                    Select Case m_iEndConType
                        Case 0
                            EndOff = m_dOffsetEnd
                        Case 1
                            EndOff = m_dOffsetEnd - RailInsertLen
                        Case 2
                            EndOff = 0
                    End Select
                End If
        End Select
        ''End of Modify by Rail Connection Type

        Dim VectorUp_End As Vector3d = Nothing
        ' Rails are raised along the segment's inverted perpendicular vector when its posts are
        ' perpendicular (1). Otherwise they are raised along world Z.
        If m_objLineSegs.Last.PostsPerpendicular = 1 Then
            VectorUp_End = GeometryFunctions.GetVectorInverse(m_objLineSegs.Last.VectorPerp, False).Normalize
        Else
            VectorUp_End = Vector3d.kZAxis
        End If
        Dim VectorUp_Start As Vector3d = Nothing
        If m_objLineSegs.First.PostsPerpendicular = 1 Then
            VectorUp_Start = GeometryFunctions.GetVectorInverse(m_objLineSegs.First.VectorPerp, False).Normalize
        Else
            VectorUp_Start = Vector3d.kZAxis
        End If


        ' The end point is the last segment's end, raised by the level value from
        ' Common.GetSumAtLevel and then moved back along the segment by EndOff. The start point
        ' uses the first segment's start, moved forward by StartOff.
        Dim pnt_End As Point3d = GeometryFunctions.GetPointInDirection(GeometryFunctions.GetPointInDirection(m_objLineSegs.Last.EndPoint_Seg, VectorUp_End, Common.GetSumAtLevel(SegHeights(m_objLineSegs.Count - 1), Level)), GeometryFunctions.GetVectorInverse(m_objLineSegs.Last.VectorSegLength, False), EndOff)
        Dim pnt_start As Point3d = GeometryFunctions.GetPointInDirection((GeometryFunctions.GetPointInDirection(m_objLineSegs.First.StartPoint_Seg, VectorUp_Start, Common.GetSumAtLevel(SegHeights(0), Level))), m_objLineSegs.First.VectorSegLength, StartOff)

        Dim CBStart As List(Of Point3d) = Nothing
        Dim CBEnd As List(Of Point3d) = Nothing

        ' Only for connection type 1 on the top level with end connection type 1 does the end
        ' become the point list from GetCBPointsFromEnd. It is given the height difference between
        ' this level and the level below.
        If m_iRailConType = 1 AndAlso Level = SegHeights(0).Count - 1 Then 'Very Inconsistency MW
            If m_iEndConType = 1 Then
                CBEnd = NorvolioSTDComponents.GetCBPointsFromEnd(pnt_End, m_objLineSegs.Last.VectorSegLength, Common.GetSumAtLevel(SegHeights(m_objLineSegs.Count - 1), Level) - Common.GetSumAtLevel(SegHeights(m_objLineSegs.Count - 1), Level - 1), True)
                RailpntList.AddRange(CBEnd)
            Else
                RailpntList.Add(pnt_End)
            End If
        Else
            RailpntList.Add(pnt_End)
        End If

        ' Walks from the last segment down to the second and adds the corner where each segment
        ' meets its predecessor. With a single segment the loop does not run, and the rail is just
        ' the start and end points.
        For i As Integer = m_objLineSegs.Count - 1 To 1 Step -1
            'Find the Intersection Point between connecting segments
            Dim CurSegmentData As HandRail_linear_SegmentData = m_objLineSegs(i)
            Dim pnt_Intersection As Point3d = Nothing

            Dim VectorFilletX As Vector3d = Nothing
            If CurSegmentData.PostsPerpendicular = 1 Then
                VectorFilletX = GeometryFunctions.GetVectorInverse(CurSegmentData.VectorPerp, False).Normalize
            Else
                VectorFilletX = Vector3d.kZAxis
            End If

            Dim VectorY_Perp As Vector3d = Nothing
            If CurSegmentData.PreviousSegData.PostsPerpendicular = 1 Then
                VectorY_Perp = GeometryFunctions.GetVectorInverse(CurSegmentData.PreviousSegData.VectorPerp, False).Normalize
            Else
                VectorY_Perp = Vector3d.kZAxis
            End If

            ' For non-parallel perpendiculars, the corner is where the current segment's raised
            ' line meets a plane through the previous segment's raised end point. If that plane
            ' gives no hit, the plane built from the side vector is tried next.
            If Not CurSegmentData.VectorPerp.IsParallelTo(CurSegmentData.PreviousSegData.VectorPerp) Then
                Dim SegStart As Point3d = New Point3d(GeometryFunctions.GetPointInDirection(CurSegmentData.EndPoint_Seg, VectorFilletX, Common.GetSumAtLevel(SegHeights(i), Level)))
                Dim SegEnd As Point3d = New Point3d(GeometryFunctions.GetPointInDirection(CurSegmentData.StartPoint_Seg, VectorFilletX, Common.GetSumAtLevel(SegHeights(i), Level)))
                Dim PreviousPlane As New Plane(GeometryFunctions.GetPointInDirection(CurSegmentData.PreviousSegData.EndPoint_Seg, VectorY_Perp, Common.GetSumAtLevel(SegHeights(i - 1), Level)), CurSegmentData.PreviousSegData.VectorPerp)

                'Construct infinite plane from previous segments outward orthogonal vector & worldvector
                'Intersection of plane and line give point of intersection (side is not important)
                PreviousPlane.IntersectWith(New Line3d(SegStart, SegEnd), pnt_Intersection, New Tol(0.001, 0.001))

                If IsNothing(pnt_Intersection) Then
                    'If not intersection last resort is a new plane using the vector sideview
                    PreviousPlane = New Plane(GeometryFunctions.GetPointInDirection(CurSegmentData.PreviousSegData.EndPoint_Seg, VectorY_Perp, Common.GetSumAtLevel(SegHeights(i - 1), Level)), CurSegmentData.PreviousSegData.VectorSegSide)
                    PreviousPlane.IntersectWith(New Line3d(SegStart, SegEnd), pnt_Intersection, New Tol(0.001, 0.001))
                End If
            Else
                ' Parallel perpendiculars need no intersection. The corner is the current
                ' segment's start point, raised to this level.
                pnt_Intersection = GeometryFunctions.GetPointInDirection(CurSegmentData.StartPoint_Seg, VectorFilletX, Common.GetSumAtLevel(SegHeights(i), Level))
            End If

            ' When neither plane intersects the line, the corner is left out of the rail.
            If Not IsNothing(pnt_Intersection) Then
                RailpntList.Add(pnt_Intersection)
            End If
        Next

        If m_iRailConType = 1 AndAlso Level = SegHeights(0).Count - 1 Then
            If m_iStartConType = 1 Then
                CBStart = NorvolioSTDComponents.GetCBPointsFromEnd(pnt_start, GeometryFunctions.GetVectorInverse(m_objLineSegs.First.VectorSegLength, False), Common.GetSumAtLevel(SegHeights(0), Level) - Common.GetSumAtLevel(SegHeights(0), Level - 1), True)
                ' The start points are reversed here because the whole list is reversed again at
                ' the end, which leaves them in start-to-end order.
                CBStart.Reverse()
                RailpntList.AddRange(CBStart)
            Else
                RailpntList.Add(pnt_start)
            End If
        Else
            RailpntList.Add(pnt_start)
        End If

        'Reverse the Array
        RailpntList.Reverse()

        Return RailpntList
    End Function
    ''' <summary>
    ''' Returns the first row of the handrail type table whose Key equals the given value, or
    ''' Nothing. Load and CreateObjects index the result directly.
    ''' </summary>
    Private Function GetHandRailType(ByVal HandrailKey As Integer) As DataRow
        Dim result As DataRow = Nothing
        Dim currTable As DataTable = Nothing

        If AstorRules.Instance.TableExist("RULE_Norvolio_HandrailType") Then

            currTable = AstorRules.Instance.ReadTable("RULE_Norvolio_HandrailType")

            If Not IsNothing(currTable) Then
                Dim myRows() As DataRow = currTable.Select("Key = " & HandrailKey.ToString())
                If myRows.Length > 0 Then
                    result = myRows(0)
                End If
            End If
        End If
        Return result

    End Function
    ''' <summary>
    ''' Builds a segment from the template, links it to the segment at the current index when one
    ''' exists, appends it, and advances the caller's index by one. This assumes the index always
    ''' points at the last list entry.
    ''' </summary>
    Private Sub CreateNewSegment(ByVal DefaultSeg As HandRail_linear_SegmentData, ByRef SegmentIndex As Integer)
        Dim NewSeg As New HandRail_linear_SegmentData(DefaultSeg)
        If SegmentIndex >= 0 Then
            NewSeg.SetPreviousSegData(m_objLineSegs(SegmentIndex))
        End If
        m_objLineSegs.Add(NewSeg)
        SegmentIndex = SegmentIndex + 1
        ' Panel names are 1-based, so index 0 is named "Handrail Panel 1".
        m_objLineSegs(SegmentIndex).PanelName = "Handrail Panel " & (SegmentIndex + 1).ToString()
    End Sub
#End Region

End Class
