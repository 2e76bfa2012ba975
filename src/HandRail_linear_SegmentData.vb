Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.Geometry


Public Class HandRail_linear_SegmentData

    Private m_sPanelName As String

    '**************************************************************************************************
    '   these are variables meant to be accessible directly in and out of the lib
    '   ANY other added to keep track of things should be coded a Public PROPERITY to ensure this
    '***************************************************************************************************

    Private m_dPhysicalClear As Double = 60  'This is the minimum clearence between hand rail and face of beam or element being fixed to
    Private m_iPanelised As Integer = 0
    Private m_iConTypeStart As Integer = 0  'checking if we use this anywhere
    Private m_iConTypeEnd As Integer = 0  'not currently checking for connection congfig
    '********************************************************************************************
    ' New Stuff
    Private m_vPanelSeg_XVec As Geometry.Vector3d
    Private m_vPanelSeg_PerpVec As Geometry.Vector3d
    Private m_vPanelSeg_SideVec As Geometry.Vector3d
    ''' <summary>
    ''' Nothing means not yet set; AddStraightBeam uses this to tell the first segment from later
    ''' ones.
    ''' </summary>
    Private m_ptStartPoint_Seg As Point3d = Nothing
    Private m_ptEndPoint_Seg As Point3d = Nothing
    Private m_dStartOffset As Double = 0
    Private m_dEndOffset As Double = 0
    Private m_dBendRadius As Double = 140
    Private m_dMaxSpacing As Double = 2000
    Private m_dManualGauge As Double
    Private m_dMaxPanelLength As Double = 3000

    Private m_AngleToWorld As Double

    Private m_dDistanceSmallest As Double = 1000000
    Private m_dDistanceLargest As Double = 0

    Private m_iPostsPerpendicularToBeam As Integer = 0

    Private m_dSegmentLength As Double = 0
    Private m_dSegmentLengthPrevious As Double = 0

    Private m_iHRLocation As Integer = 1 'ONLY REQUIRED FOR GOOSENECK RAILS
    Private m_SegPostAdjustment As Double
    Private m_iHandrailType As Integer = 0

    Private m_iHRPostType As Integer
    Private m_iHRKpType As Integer = 0
    Private m_sHRKpProfile As String = "AS-NZS Flat - CF#@§@#CF 100x6.0"
    Private m_dKPStartOffset As Double = 0
    Private m_dKPEndOffset As Double = 0
    Private m_dKPVertOffset As Double = 0
    Private m_iKPFlip As Integer = 0
    Private m_iKPWeld As Integer = 0

    Private m_MyPostDataRow As DataRow
    Private m_bTakeOffsetFromGaugeOfBeam As Boolean = True
    Private m_bPostHaveBeenMoved As Boolean
    ''' <summary>
    ''' List position is 0-based, while the PostIndex stored in each post is 1-based.
    ''' </summary>
    Private m_lstPost As New List(Of Post_Point_Data)
    Private m_lstCnrPost As New List(Of Post_Point_Data)
    Private m_lstStraightBeams As New List(Of CADAccess.FilerObject)
    Private m_lstStraightBeamVectors As New List(Of Geometry.Vector3d)
    Private m_lstBentBeams As New List(Of CADAccess.FilerObject)
    Private m_lstBentBeamVectors As New List(Of Geometry.Vector3d)
    Private m_iWhichBeam As Integer = 0
    ''' <summary>
    ''' The enum value is used directly as an index into a beam's plane list.
    ''' </summary>
    Private m_iWhichPlane As Norvolio_Enums.eMW_HandRailPlane = Norvolio_Enums.eMW_HandRailPlane.RightOffsetFromInsert
    ''' <summary>
    ''' Holds one List(Of Plane) per straight beam, in the order added. Reads index each list at 5,
    ''' 6 and WhichPlane, so every list needs at least seven planes and one at the WhichPlane index.
    ''' </summary>
    Private m_lstWorkingPlanes As New ArrayList
    Private m_bFoundWebPlanes As Boolean = False

    Private m_dBendLengthPrevious As Double = 300
    Private m_dBendLengthNext As Double = 300

    Private m_PreviousSegData As HandRail_linear_SegmentData

    '****************************************************************
    'FUNCTION OVERLOADING FOR DIFFERENT HANDRAIL TYPES
    Public Sub New()
        '****************************************************************************
        'Create Empty object
        '****************************************************************************

    End Sub

    ''' <summary>
    ''' Copies only the offsets, end points, MaxSpacing, BendRadius, Panelised and connection types.
    ''' Beams, working planes, posts, MaxPanelLength, kick plate data and the previous-segment link
    ''' are not copied, so EndPoint_Seg stores Nothing here.
    ''' </summary>
    Public Sub New(ByVal PreviousClassObject As HandRail_linear_SegmentData)
        '****************************************************************************
        'COPY Previous object content into new object
        '****************************************************************************

        Me.StartOffset = PreviousClassObject.StartOffset
        Me.EndOffset = PreviousClassObject.EndOffset
        Me.StartPoint_Seg = PreviousClassObject.StartPoint_Seg
        Me.EndPoint_Seg = PreviousClassObject.EndPoint_Seg
        Me.MaxSpacing = PreviousClassObject.MaxSpacing
        Me.BendRadius = PreviousClassObject.BendRadius
        Me.Panelised = PreviousClassObject.Panelised
        Me.ConnType_Start = PreviousClassObject.ConnType_Start
        Me.ConnType_End = PreviousClassObject.ConnType_End

    End Sub

    ''' <summary>
    ''' MaxSpacing and BendRadius keep their defaults of 2000 and 140; Panelised 1 selects the panel
    ''' layout.
    ''' </summary>
    Public Sub New(ByVal StOffset As Double, ByVal EdOffset As Double, ByVal SetAsPanelised As Integer)
        '****************************************************************************
        ' Typically used to setup a new Segment Data record for panelisation
        ' fills in the MAIN class objects in the correct order for panelisation
        '****************************************************************************

        Me.StartOffset = StOffset
        Me.EndOffset = EdOffset
        Me.Panelised = SetAsPanelised
    End Sub
    Public Sub New(ByVal StOffset As Double, ByVal EdOffset As Double, ByVal PanelMaxSpacing As Double, ByVal PanelBendRadius As Double)
        '****************************************************************************
        ' Typically used to create segment locations based upon distances.
        ' fills in the MAIN class objects in the correct order for 
        '****************************************************************************

        Me.StartOffset = StOffset
        Me.EndOffset = EdOffset
        Me.MaxSpacing = PanelMaxSpacing
        Me.BendRadius = PanelBendRadius
    End Sub

    Public Sub New(ByVal PanelMaxSpacing As Double, ByVal PanelBendRadius As Double)
        '****************************************************************************
        ' Typically used to create the setup the defaults for a Segment that will
        ' then have dimentions and locations applied lates with the AddSegment function
        '****************************************************************************

        Me.MaxSpacing = PanelMaxSpacing
        Me.BendRadius = PanelBendRadius

    End Sub

    Public Sub New(ByVal StPt As Geometry.Point3d, ByVal StOffset As Double,
                   ByVal PanelMaxSpacing As Double, ByVal PanelBendRadius As Double,
                   ByVal EdPt As Geometry.Point3d, ByVal EdOffset As Double)
        '****************************************************************************
        ' Used to create segment locations/posts based upon two points and distances.
        ' fills in the MAIN class objects in the correct order
        '****************************************************************************

        Me.StartOffset = StOffset
        Me.EndOffset = EdOffset
        ' The start is set before the end because only the end setter rebuilds vectors and length.
        Me.StartPoint_Seg = StPt
        Me.EndPoint_Seg = EdPt
        Me.MaxSpacing = PanelMaxSpacing
        Me.BendRadius = PanelBendRadius
        ' With no beam added yet the end point stays Nothing, and no posts can be placed.
        If Not IsNothing(Me.EndPoint_Seg) Then Me.CreatePostLocations()

    End Sub

    ''' <summary>
    ''' Panelised 0 spaces posts by MaxSpacing and 1 by MaxPanelLength; any other value creates
    ''' nothing.
    ''' </summary>
    Public Sub CreatePostLocations()
        Select Case Me.Panelised
            Case 0
                Me.CreatePostLocationsNormal()
            Case 1
                Me.CreatePanelSegments()
        End Select

    End Sub

    ''' <summary>
    ''' Lays out panel posts at most MaxPanelLength apart, with a post at each end. Does nothing
    ''' once PostHaveBeenMoved is True, so moved posts are kept.
    ''' </summary>
    Private Sub CreatePanelSegments()
        ' CREATES SEGMENT LOCATIONS BASED ON 2 POINTS ON A GIVEN WAX_X ANGLE

        'Find length of segment
        'get length of segment, get number of segments, get spacing between segments
        'create posts

        If Not m_bPostHaveBeenMoved Then

            Dim PanelMaxLength As Double = Me.MaxPanelLength

            Dim HRLength As Double = Me.StartPoint_Seg.DistanceTo(Me.EndPoint_Seg) - StartOffset - EndOffset

            ' A segment whose start offset lies past its length gets no posts.
            If HRLength <= 0 AndAlso StartOffset > SegmentLength Then  'meaning in this situation that this hand rail segment has been completly consumed by a joned becoming part of the other segment
                Exit Sub  'ok if the hand rail manages to get here tests need to be done but i dont think this should happen
            End If

            Dim A As Integer

            ' The number of panels rounds up. HRLength 7000 with MaxPanelLength 3000 gives 7000 \
            ' 3000 = 2 plus 1 for the remainder, so A = 3 panels of 2333.33 and 4 posts. A length
            ' of 6000 gives exactly 2 panels of 3000.
            If HRLength > PanelMaxLength Then
                'SPACE IT
                A = HRLength \ PanelMaxLength + If(HRLength Mod PanelMaxLength > 0, 1, 0)
            Else
                'SPACE IT AT POST MAX SPACING
                A = 1
            End If

            Dim dblPostSpacing As Double = HRLength / A

            ' Runs A + 1 times, so the first post sits at StartOffset and the last at StartOffset
            ' + HRLength.
            For I = 0 To A  'iterated through no. of posts
                ' Posts are matched by list position. Reused posts keep their PostIndex, and new
                ' ones get I + 1.
                If I <= m_lstPost.Count - 1 Then
                    'UPDATE EXISTING POST Distance
                    m_lstPost(I).PostDistance = (I * dblPostSpacing) + Me.StartOffset  'POST LOCATION OFFSET FROM 0,0
                    'get location on beam workplane
                    m_lstPost(I).PostPoint = GetPointOnBeamWorkPlane(GeometryFunctions.GetPointInDirection(Me.StartPoint_Seg, m_vPanelSeg_XVec, (I * dblPostSpacing) + Me.StartOffset))
                Else
                    'ADD NEW POST
                    SetPostData(I + 1, (I * dblPostSpacing) + Me.StartOffset)
                End If
            Next I

        End If

    End Sub

    ''' <summary>
    ''' Lays out posts no more than MaxSpacing apart. Skipped once PostHaveBeenMoved is True.
    ''' </summary>
    Private Sub CreatePostLocationsNormal()
        ' CREATES SEGMENT LOCATIONS BASED ON 2 POINTS ON A GIVEN WAX_X ANGLE

        '1. Find length of segment
        '2. Get length of segment, get number of segments, get spacing between segments
        '3. Create posts

        If Not m_bPostHaveBeenMoved Then

            Dim HRLength As Double = Me.StartPoint_Seg.DistanceTo(Me.EndPoint_Seg) - StartOffset - EndOffset

            ' When the offsets use up the whole length but the start offset still lies on the
            ' segment, a single post at StartOffset is kept or created.
            If HRLength <= 0 AndAlso Me.StartOffset <= Me.SegmentLength Then
                If m_lstPost.Count = 0 Then
                    'ADD NEW POST
                    SetPostData(1, Me.StartOffset)
                Else
                    'UPDATE EXISTING POST POST DISTANCE
                    m_lstPost(0).PostDistance = Me.StartOffset 'POST LOCATION OFFSET FROM 0,0
                    'Get location on beam workplane
                    m_lstPost(0).PostPoint = GetPointOnBeamWorkPlane(GeometryFunctions.GetPointInDirection(Me.StartPoint_Seg, m_vPanelSeg_XVec, Me.StartOffset))
                End If

                Exit Sub
            ElseIf HRLength <= 0 AndAlso StartOffset > SegmentLength Then  'meaning in this situation that this hand rail segment has been
                Exit Sub  'i dont thingk this should happen    
            End If

            Dim dblPostSpacing As Double
            Dim A As Integer

            ' The bay count is HRLength \ MaxSpacing + 1, so 5000 with MaxSpacing 2000 gives 3
            ' bays. A length not over MaxSpacing gives one bay, with posts at both ends.
            If HRLength > Me.MaxSpacing Then
                'SPACE IT
                A = HRLength \ Me.MaxSpacing + 1
            Else
                'SPACE IT AT POST MAX SPACING
                A = 1
            End If

            dblPostSpacing = HRLength / A
            For I = 0 To A  'iterated through no. of posts

                If I <= m_lstPost.Count - 1 Then
                    'UPDATE EXISTING POST POST DISTANCE
                    m_lstPost(I).PostDistance = I * dblPostSpacing + Me.StartOffset  'POST LOCATION OFFSET FROM 0,0
                    'Get location on beam workplane
                    m_lstPost(I).PostPoint = GetPointOnBeamWorkPlane(GeometryFunctions.GetPointInDirection(Me.StartPoint_Seg, m_vPanelSeg_XVec, I * dblPostSpacing + Me.StartOffset))
                Else
                    'ADD NEW POST
                    SetPostData(I + 1, I * dblPostSpacing + Me.StartOffset)
                End If

            Next I

        End If
    End Sub

    ''' <summary>
    ''' Uses the same Panelised values as CreatePostLocations, but ignores PostHaveBeenMoved.
    ''' </summary>
    Public Sub ReSpacePostLocations()
        'sub gets called after a post data has been moved or something like that and the segement needs rechecking for new spacing and post counts
        Select Case Me.Panelised
            Case 0
                Me.ReSpacePostLocationsNormal()
            Case 1
                Me.ReSpacePanelSegments()
        End Select
    End Sub
    ''' <summary>
    ''' Uses SegmentLength rather than the point distance, so EndPoint_Seg must already have set it.
    ''' Posts beyond the A + 1 laid out are removed at the end.
    ''' </summary>
    Private Sub ReSpacePanelSegments()

        Dim HRLength As Double = SegmentLength - StartOffset - EndOffset

        ' In the panelised layout an overlapping segment keeps no posts, while the normal layout
        ' keeps one at StartOffset.
        If HRLength <= 0 AndAlso Me.StartOffset <= Me.SegmentLength Then  'meaning in this situation that there is only and can only be one post.

            'reset post count
            m_lstPost.Clear()

            'so far i dont believe there is anything else required here as the current Cnr Post and end post should already be actual post points as its currently set up.
            Exit Sub
        ElseIf HRLength <= 0 AndAlso StartOffset > SegmentLength Then  'meaning in this situation that this hand rail segment has been completly consumed by a joned becoming part of the other segment

            'remove all posts
            m_lstPost.Clear()

            'a hand rail segment does not take into account a corner post at and end...... so all this work needs to be done at a higher level
            'to correctly work out the lenght of segments when one is fully consumed.

            Exit Sub  'ok if the hand rail manages to get here tests need to be done but i dont think this should happen
        End If

        Dim A As Integer

        ' Rounds up as in CreatePanelSegments: 7000 over 3000 gives 3 panels.
        If HRLength > Me.MaxPanelLength Then
            'SPACE IT
            A = HRLength \ MaxPanelLength + If(HRLength Mod MaxPanelLength > 0, 1, 0)
        Else
            'SPACE IT AT POST MAX SPACING
            A = 1
        End If

        Dim dblPostSpacing As Double = HRLength / A

        For I = 0 To A  'iterated through no. of posts

            'Use the index to find the correct post

            Dim PostDistance = (I * dblPostSpacing) + Me.StartOffset  'POST LOCATION OFFSET FROM 0,0

            If I <= m_lstPost.Count - 1 Then
                'UPDATE EXISTING POST INDEX & Distance
                m_lstPost(I).PostDistance = PostDistance
                'GET WORKING PLANE POINT
                m_lstPost(I).PostPoint = GetPointOnBeamWorkPlane(GeometryFunctions.GetPointInDirection(Me.StartPoint_Seg, m_vPanelSeg_XVec, PostDistance))
            Else
                'ADD NEW POST
                SetPostData(I + 1, PostDistance)
            End If

        Next I

        'clean up anything past the last post
        'since panelised I think i should use the currently recorded EndPos and a simple post count.

        If m_lstPost.Count > A + 1 Then m_lstPost.RemoveRange(A + 1, m_lstPost.Count - (A + 1))

    End Sub

    ''' <summary>
    ''' Posts beyond the A + 1 laid out are removed at the end, and the overlap case keeps exactly
    ''' one post.
    ''' </summary>
    Private Sub ReSpacePostLocationsNormal()

        Dim HRLength As Double = SegmentLength - StartOffset - EndOffset


        If HRLength <= 0 AndAlso Me.StartOffset <= Me.SegmentLength Then  'meaning in this situation that there is only and can only be one post.

            'if there can only be one post then Post Index1 will always be used to store the start post.
            If m_lstPost.Count = 0 Then
                'ADD NEW POST
                SetPostData(1, Me.StartOffset)
            Else
                'UPDATE EXISTING POST INDEX & Distance
                m_lstPost(0).PostDistance = Me.StartOffset
                'GET WORKING PLANE POINT
                m_lstPost(0).PostPoint = GetPointOnBeamWorkPlane(GeometryFunctions.GetPointInDirection(Me.StartPoint_Seg, m_vPanelSeg_XVec, Me.StartOffset))
            End If

            'clean up any extra post
            If m_lstPost.Count > 1 Then m_lstPost.RemoveRange(1, m_lstPost.Count - 1)

            'so far i dont believe there is anything else required here as the current Cnr Post and end post should already be actual post points as its currently set up.
            Exit Sub
        ElseIf HRLength <= 0 AndAlso StartOffset > SegmentLength Then  'meaning in this situation that this hand rail segment has been completly consumed by a joned becoming part of the other segment

            'remove all posts
            m_lstPost.Clear()

            'a hand rail segment does not take into account a corner post at and end...... so all this work needs to be done at a higher level
            'to correctly work out the lenght of segments when one is fully consumed.

            Exit Sub  'ok if the hand rail manages to get here tests need to be done but i dont think this should happen
        End If

        Dim A As Integer

        ' 1 is always added, so 5000 with MaxSpacing 2000 gives A = 3, spacing 1666.67 and posts
        ' at StartOffset + 0, 1666.67, 3333.33 and 5000. A length of 4000 also gives 3 bays, of
        ' 1333.33.
        If HRLength > Me.MaxSpacing Then
            'SPACE IT
            A = HRLength \ Me.MaxSpacing + 1
        Else
            'SPACE IT AT POST MAX SPACING
            A = 1
        End If

        Dim dblPostSpacing As Double = HRLength / A

        ' Post distances are measured along the segment from StartPoint_Seg.
        For I = 0 To A  'iterated through no. of posts

            'Use the index to find the correct post

            Dim PostDistance = (I * dblPostSpacing) + Me.StartOffset  'POST LOCATION OFFSET FROM 0,0

            If I <= m_lstPost.Count - 1 Then
                'UPDATE EXISTING POST INDEX & Distance
                m_lstPost(I).PostDistance = PostDistance
                'GET WORKING PLANE POINT
                m_lstPost(I).PostPoint = GetPointOnBeamWorkPlane(GeometryFunctions.GetPointInDirection(Me.StartPoint_Seg, m_vPanelSeg_XVec, PostDistance))
            Else
                'ADD NEW POST
                SetPostData(I + 1, PostDistance)
            End If

        Next I
        'clean up anythign past the last post
        If m_lstPost.Count > A + 1 Then m_lstPost.RemoveRange(A + 1, m_lstPost.Count - (A + 1))
    End Sub

    ''' <summary>
    ''' Moves the joint between this segment and the previous one to where this segment's plane
    ''' meets the previous rail line. If no intersection is found, both segments keep their points.
    ''' The previous segment's posts are rebuilt here; this segment's are rebuilt only when
    ''' IsLastSegment is True.
    ''' </summary>
    Public Sub InitialiseStartPreviousEndPoints(ByVal IsLastSegment As Boolean)


        'this sub trys to sort out a lot of endless issues with start and finish points on the the previous and current Segment Data objects

        Dim IntersectionPoint As Geometry.Point3d = Nothing
        Dim ToleranceToUse As New Geometry.Tol(0.0001, 0.0001)

        If Not IsNothing(Me.m_PreviousSegData) Then
            ' The previous segment's plane list is read with this segment's WhichBeam index.
            Dim ThisPlanes As List(Of Geometry.Plane) = m_lstWorkingPlanes(m_iWhichBeam)
            Dim PreviousPlanes As List(Of Geometry.Plane) = Me.m_PreviousSegData.m_lstWorkingPlanes(m_iWhichBeam)

            ' When plane 5 of both segments is parallel within 0.0001, this segment's selected
            ' plane is cut with the previous rail line. Otherwise the test plane built from this
            ' segment's direction is used.
            If ThisPlanes(5).IsParallel(PreviousPlanes(5), New Geometry.Tol(0.0001, 0.0001)) Then
                'check if intersects... if it does we have two good points set it as the start and previous end of the segment
                If ThisPlanes(Me.m_iWhichPlane).IntersectWith(Me.m_PreviousSegData.RailLine, IntersectionPoint, ToleranceToUse) Then
                    ' Written straight to the field, so this segment's vectors and length are not
                    ' recomputed. The previous segment's end goes through its setter and is
                    ' re-spaced there.
                    Me.m_ptStartPoint_Seg = IntersectionPoint
                    Me.m_PreviousSegData.EndPoint_Seg = IntersectionPoint
                    ' Rebuilds the previous segment's posts after its setter re-spaced them,
                    ' unless its posts have been moved.
                    Me.m_PreviousSegData.CreatePostLocations()
                End If
            Else
                If GetTestPlane(m_ptEndPoint_Seg.Subtract(m_ptStartPoint_Seg)).IntersectWith(Me.m_PreviousSegData.RailLine, IntersectionPoint, ToleranceToUse) Then
                    Me.m_ptStartPoint_Seg = IntersectionPoint
                    Me.m_PreviousSegData.EndPoint_Seg = IntersectionPoint
                    Me.m_PreviousSegData.CreatePostLocations()
                End If
            End If
        End If

        If IsLastSegment Then
            Me.CreatePostLocations()
        End If

    End Sub
    Public Property HRKPType() As Integer
        Get
            Return Me.m_iHRKpType
        End Get
        Set(ByVal Value As Integer)
            Me.m_iHRKpType = Value
        End Set
    End Property

    Public Property HRKPProfile() As String
        Get
            Return Me.m_sHRKpProfile
        End Get
        Set(ByVal Value As String)
            Me.m_sHRKpProfile = Value
        End Set
    End Property

    Public WriteOnly Property HandRailType() As Integer 'IChanel, Flat, Square Tube...pg 84 to 90 of current standards
        '*********************************************************************
        'Sets Class variables based on handrail type to allow handrail type 
        'specific parameters for subsequent use in the create hand rail sub
        'e.g sets post dimensions etc
        '********************************************************************* 
        Set(ByVal Value As Integer)
            Me.m_iHandrailType = Value
        End Set
    End Property

    Public Property ConnType_Start() As Integer
        Get
            Return Me.m_iConTypeStart
        End Get
        Set(ByVal SetConType_Start As Integer)
            Me.m_iConTypeStart = SetConType_Start
        End Set
    End Property

    Public Property ConnType_End() As Integer
        Get
            Return Me.m_iConTypeEnd
        End Get
        Set(ByVal SetConType_End As Integer)
            Me.m_iConTypeEnd = SetConType_End
        End Set

    End Property

    Public Property PostsPerpendicular() As Integer
        Get
            Return Me.m_iPostsPerpendicularToBeam
        End Get
        Set(ByVal Value As Integer)
            Me.m_iPostsPerpendicularToBeam = Value
        End Set
    End Property

    Public Property PhysicalClear() As Double
        Get
            Return Me.m_dPhysicalClear
        End Get
        Set(ByVal Value As Double)
            Me.m_dPhysicalClear = Value
        End Set
    End Property

    ''' <summary>
    ''' Set HandRailType before this, because the handrail-type record is looked up by it. Set this
    ''' before HRLocation and before adding beams, since they read the post record and
    ''' SegPostAdjustment set here. Both lookups use First, which throws when no row matches.
    ''' </summary>
    Public Property HRPostType() As Norvolio_Enums.mwPostType  'e.g. Inline, Offset, Square - goose-neck, offset - return or Offset - Square
        Get
            Return CType(Me.m_iHRPostType, Norvolio_Enums.mwPostType)
        End Get
        Set(ByVal Value As Norvolio_Enums.mwPostType)
            '*********************************************************************
            'Sets Class variables based on post layout to allow post layout 
            'specific parameters for subsequent use in the create hand rail sub
            'e.g inline or offset 
            '********************************************************************* 
            Me.m_iHRPostType = CType(Value, Integer)
            'postType data
            Dim PostData As DataTable = Common.GetDatabaseData("PostType")
            Dim HandRailData As DataTable = Common.GetDatabaseData("HandRailType")

            'Set Post Data Row
            Me.m_MyPostDataRow = (From myRow In PostData
                                  Where myRow.Field(Of Integer)(0) = Me.m_iHRPostType
                                  Select myRow).First

            ' This lookup runs for every post type, so a matching HandRailType row must exist even
            ' when YOffset is used.
            Dim myHRTypeRecord As DataRow = (From myRow In HandRailData
                                             Where myRow.Field(Of Integer)(0) = Me.m_iHandrailType
                                             Select myRow).First

            'Set the Post Adjustment Value
            If Me.m_MyPostDataRow("HandRailType") = 1 Then
                Dim myPostProfileType As Profiles.ProfileType = Profiles.ProfilesManager.GetProfileType(New Profiles.ProfileName(myHRTypeRecord.Item("PostProfile").ToString))
                ' Half the post profile's DSTV H1; a profile 100 high gives 50.
                Me.m_SegPostAdjustment = myPostProfileType.GetDSTVValues.H1 / 2
            Else
                Me.m_SegPostAdjustment = CType(Me.m_MyPostDataRow("YOffset"), Double)
            End If


        End Set
    End Property

    Public Property PostHaveBeenMoved() As Boolean
        Get
            Return Me.m_bPostHaveBeenMoved
        End Get
        Set(ByVal Value As Boolean)
            m_bPostHaveBeenMoved = Value
        End Set
    End Property

    ''' <summary>
    ''' Index is the 0-based list position, not PostIndex. An index past the last post returns a new
    ''' post marked as an error point instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Post(ByVal Index As Integer) As Post_Point_Data
        '*********************************************************************
        'Returns the post at the given index, or an error post point
        'when the index is past the last post
        '*********************************************************************
        Get
            Dim myPostData As Post_Point_Data = Nothing

            If Index > m_lstPost.Count - 1 Then
                myPostData = New Post_Point_Data
                myPostData.SetErrorPostPoint()
            Else
                myPostData = m_lstPost(Index)
            End If
            Return myPostData
        End Get
    End Property

    ''' <summary>
    ''' Index is checked against all corner posts but applied to the posts of EndFilter sorted by
    ''' PostIndex, so it must be below PostCnrCount(EndFilter).
    ''' </summary>
    Public ReadOnly Property PostCnr(ByVal Index As Integer, ByVal EndFilter As Norvolio_Enums.mwCnrPostLocation) As Post_Point_Data

        Get
            Dim myReturnPost As Post_Point_Data = Nothing
            If Index > m_lstCnrPost.Count - 1 Then

                myReturnPost = New Post_Point_Data
                myReturnPost.SetErrorPostPoint()
            Else
                Dim NewList = (From pt In m_lstCnrPost
                               Where pt.PostType = EndFilter).ToList

                myReturnPost = (From ptx In NewList
                               Order By ptx.PostIndex Select ptx).ToList.Item(Index)
            End If

            Return myReturnPost
        End Get
    End Property

    ''' <summary>
    ''' When any bent beam is present the bent list is used, with the same WhichBeam index as for
    ''' straight beams.
    ''' </summary>
    Public ReadOnly Property GetSupportBeam() As CADAccess.FilerObject
        Get
            If Me.SupportBeamCount(Norvolio_Enums.eMW_SupportBeamCountType.BentBeamCount) > 0 Then
                Return m_lstBentBeams(m_iWhichBeam)
            Else
                Return m_lstStraightBeams(m_iWhichBeam)
            End If
        End Get
    End Property

    Public ReadOnly Property GetSupportBeamByIndex(ByVal Index As Integer, ByVal BeamSupType As Norvolio_Enums.eMW_SupportBeamCountType) As CADAccess.FilerObject
        Get
            Select Case BeamSupType
                Case Norvolio_Enums.eMW_SupportBeamCountType.StraightBeamCount
                    Return m_lstStraightBeams(Index)
                Case Else
                    Return m_lstBentBeams(Index)
            End Select
        End Get
    End Property

    Public ReadOnly Property GetSegmentVector() As Geometry.Vector3d
        Get
            Return Me.EndPoint_Seg.Subtract(Me.StartPoint_Seg)
        End Get
    End Property

    ''' <summary>
    ''' An unlisted count type returns 0.
    ''' </summary>
    Public ReadOnly Property SupportBeamCount(ByVal BeamCountType As Norvolio_Enums.eMW_SupportBeamCountType) As Integer
        Get
            Dim myReturn As Integer = 0
            Select Case BeamCountType
                Case Norvolio_Enums.eMW_SupportBeamCountType.StraightBeamCount
                    myReturn = m_lstStraightBeams.Count
                Case Norvolio_Enums.eMW_SupportBeamCountType.BentBeamCount
                    myReturn = m_lstBentBeams.Count
                Case Norvolio_Enums.eMW_SupportBeamCountType.AllBeamCount
                    myReturn = m_lstStraightBeams.Count + m_lstBentBeams.Count
            End Select
            Return myReturn
        End Get
    End Property

    Public WriteOnly Property AddSupportBeam() As CADAccess.FilerObject
        Set(ByVal Value As CADAccess.FilerObject)
            ' Only these two object kinds are kept; any other kind is dropped without error.
            If Value.IsKindOf(CType(203, CADAccess.FilerObject.eObjectType)) Then
                Me.AddStraightBeam = Value
            ElseIf Value.IsKindOf(CType(214, CADAccess.FilerObject.eObjectType)) Then
                Me.AddBentBeam = Value
            End If
        End Set
    End Property

    Public ReadOnly Property LastSupportBeam() As Modelling.StraightBeam
        Get
            Return IIf(m_lstStraightBeams.Count > 0,
                       m_lstStraightBeams.Item(m_lstStraightBeams.Count - 1),
                       Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Adds the beam, its start-to-end vector and one plane list at the same list position, so
    ''' WhichBeam indexes all three. The plane list is added before the GetPointOnBeamWorkPlane
    ''' calls below, which read it. With no start point and no previous segment, none of the
    ''' branches runs and both points stay unset.
    ''' </summary>
    Private WriteOnly Property AddStraightBeam() As Modelling.StraightBeam
        Set(ByVal Value As Modelling.StraightBeam)
            Dim planeReference As List(Of Geometry.Plane)
            m_lstStraightBeams.Add(Value)
            m_lstStraightBeamVectors.Add(Value.GetPointAtEnd.Subtract(Value.GetPointAtStart))

            'open beam get planes
            planeReference = New List(Of Geometry.Plane)
            ' Planes are built with the SegPostAdjustment and half the ManualGauge in force now,
            ' so HRPostType and ManualGauge must be set before beams are added. Changing them
            ' later does not rebuild the planes.
            m_bFoundWebPlanes = Common.GetPlanes(Value, planeReference, m_SegPostAdjustment, Me.ManualGauge / 2.0, Nothing)

            'make directional planes 
            m_lstWorkingPlanes.Add(planeReference)

            'Find the Top and Bottom interpolation Points
            Dim myTempTopPoint As Geometry.Point3d = GetPointOnBeamWorkPlane(Value.GetPointAtStart)
            ' Both beam ends are projected onto the work plane first, so the end point chosen
            ' below lies on it.
            Dim myTempBottomPoint As Geometry.Point3d = GetPointOnBeamWorkPlane(Value.GetPointAtEnd)
            Dim myPointList As New List(Of Geometry.Point3d)
            myPointList.Add(myTempTopPoint)
            myPointList.Add(myTempBottomPoint)
            '***************************************
            'Set the end points for the segment
            If Not IsNothing(Me.StartPoint_Seg) AndAlso IsNothing(Me.m_PreviousSegData) Then
                'this is the very first segment
                'Pull the segment start Point to the correct work plane
                Me.StartPoint_Seg = GetPointOnBeamWorkPlane(Me.StartPoint_Seg)
                ' The start is pulled onto the work plane, and the end is the beam end
                ' GetPointFarFromPlane picks against the test plane through that start.
                Me.EndPoint_Seg = GetPointOnBeamWorkPlane(GeometryFunctions.GetPointFarFromPlane(myPointList, GetTestPlane(myTempBottomPoint.Subtract(myTempTopPoint)), m_dDistanceLargest))
            ElseIf Not IsNothing(Me.StartPoint_Seg) AndAlso Not IsNothing(Me.m_PreviousSegData) Then
                'this should catch the expection when a start point has already been initialised and the previous object also exists  For exmaple when when a stright hand rail segment is added after a corner or bent segment is added. to a rail
                Me.EndPoint_Seg = GeometryFunctions.GetPointFarFromPlane(myPointList, GetTestPlane(myTempBottomPoint.Subtract(myTempTopPoint)), m_dDistanceLargest)
            ElseIf IsNothing(Me.StartPoint_Seg) AndAlso Not IsNothing(Me.m_PreviousSegData) Then
                'this ahappen when a joined has been added a corner through the rail
                'Find the translated top and bottom points
                Dim myRailLine As New Geometry.Line3d(myTempTopPoint, myTempBottomPoint)
                Dim myStartingPoint As New Geometry.Point3d
                ' With no start point but a previous segment, the start is where the previous
                ' segment's selected working plane crosses this beam's line. If they do not meet,
                ' the beam's first end is projected onto the test plane instead.
                If DirectCast(Me.m_PreviousSegData.m_lstWorkingPlanes(m_iWhichBeam),
                              List(Of Geometry.Plane))(Me.m_PreviousSegData.WhichPlane).IntersectWith(myRailLine, myStartingPoint, New Geometry.Tol(0.0001, 0.0001)) Then
                    Me.StartPoint_Seg = myStartingPoint
                Else

                    Me.StartPoint_Seg = myTempTopPoint.OrthoProject(GetTestPlane(myTempBottomPoint.Subtract(myTempTopPoint)))
                End If
                ' Writing the previous segment's end re-spaces that segment's posts through its
                ' EndPoint_Seg setter.
                Me.m_PreviousSegData.EndPoint_Seg = Me.StartPoint_Seg
                Me.EndPoint_Seg = GeometryFunctions.GetPointFarFromPlane(myPointList, GetTestPlane(myTempBottomPoint.Subtract(myTempTopPoint)), m_dDistanceLargest)
            End If
        End Set
    End Property

    Private WriteOnly Property AddBentBeam() As Modelling.BentBeam
        Set(ByVal Value As Modelling.BentBeam)
            m_lstBentBeams.Add(Value)
        End Set
    End Property

    Public ReadOnly Property FoundPlanes() As Boolean
        Get
            Return m_bFoundWebPlanes
        End Get
    End Property

    Public ReadOnly Property PostCount() As Integer
        '*********************************************************************
        'Report POST count 
        '*********************************************************************
        Get
            Return m_lstPost.Count
        End Get
    End Property

    Public ReadOnly Property PostCnrCount(ByVal EndFilter As Norvolio_Enums.mwCnrPostLocation) As Integer
        '*********************************************************************
        'Report corner POST count for the given end
        '*********************************************************************
        Get
            Dim NewList = (From pt In m_lstCnrPost
                            Where pt.PostType = EndFilter).ToList

            Return (From ptx In NewList
                           Order By ptx.PostIndex Select ptx).ToList.Count
        End Get
    End Property

    Public ReadOnly Property PostCnrPoints(ByVal EndFilter As Norvolio_Enums.mwCnrPostLocation) As List(Of Geometry.Point3d)
        '*********************************************************************
        'Report corner POST points for the given end, ordered by post index
        '*********************************************************************
        Get
            Dim UnSortedList = (From pt In m_lstCnrPost
                                Where pt.PostType = EndFilter).ToList

            Dim SetOfPoints As List(Of Post_Point_Data) = (From ptx In UnSortedList
                                              Order By ptx.PostIndex Select ptx).ToList

            Return (From ptx In SetOfPoints
                    Select ptx.PostPoint(0)).ToList
        End Get
    End Property

    ''' <summary>
    ''' Looks up by the 1-based PostIndex, not list position. With no matching post Distance becomes
    ''' 0, the same as for a post at distance 0.
    ''' </summary>
    Public Sub GetPostData(ByVal Index As Integer, ByRef Distance As Double)
        '*********************************************************************
        '1. index value Argument of the sub is used to get an index of the flattened array
        '2. Agument to call back the Post Location
        '*********************************************************************
        Dim FoundDistance = (From pt In m_lstPost
                            Where pt.PostIndex = Index
                            Select pt.PostDistance).FirstOrDefault

        Distance = FoundDistance
    End Sub

    ''' <summary>
    ''' Looks up corner posts by PostIndex; an index with no match gives 0.
    ''' </summary>
    Public Sub GetPostCnrData(ByVal Index As Integer, ByRef Distance As Double)
        '*********************************************************************
        '1. index value Argument of the sub is used to get an index of the flattened array
        '2. Agument to call back the Post Location
        '*********************************************************************

        Dim FoundDistance = (From pt In m_lstCnrPost
                            Where pt.PostIndex = Index
                            Select pt.PostDistance).FirstOrDefault


        Distance = FoundDistance
    End Sub

    ''' <summary>
    ''' Appends without checking for an existing PostIndex, so calling it twice with one index gives
    ''' two posts. The point lies PostDistance along the segment from StartPoint_Seg, projected onto
    ''' the work plane. Start point, vectors and working planes must therefore be set first.
    ''' </summary>
    Public Sub SetPostData(ByVal PostIndex As Integer, ByVal PostDistance As Double)

        '*********************************************************************
        '1. index value Argument of the sub is used to get an index of the flattened array
        '2. Agument to call back the Post Location
        '*********************************************************************

        Dim NewPost As New Post_Point_Data
        NewPost.SetPost(PostIndex, Me.GetPointOnBeamWorkPlane(GeometryFunctions.GetPointInDirection(Me.StartPoint_Seg, m_vPanelSeg_XVec, PostDistance)), PostDistance)
        m_lstPost.Add(NewPost)

    End Sub

    Public Sub SetCnrPostData(ByVal PostIndex As Integer, ByVal CnrType As Norvolio_Enums.mwCnrPostLocation,
                              ByVal ActualPoint As Geometry.Point3d, ByVal PostDistance As Double)
        Dim NewPost As New Post_Point_Data
        ' PostType carries the corner location, and PostCnr, PostCnrCount and PostCnrPoints filter
        ' on it.
        NewPost.PostType = CType(CnrType, Integer)
        NewPost.SetPost(PostIndex, Me.GetPointOnBeamWorkPlane(ActualPoint), PostDistance)
        m_lstCnrPost.Add(NewPost)
    End Sub


    Public Property HRLocation() As Norvolio_Enums.mwHrLocation
        'System line inside outside left right top bottom
        Get
            Return CType(m_iHRLocation, Norvolio_Enums.mwHrLocation)
        End Get
        Set(ByVal Value As Norvolio_Enums.mwHrLocation)
            m_iHRLocation = CType(Value, Integer)
            ' Reads the post record set by HRPostType, so set this after it. Handrail types 1 and
            ' 3 map locations 1 and 2 to the web planes, and other types to the planes offset from
            ' the inserts. A location other than 0, 1 or 2 leaves WhichPlane unchanged.
            Select Case m_MyPostDataRow("HandRailType")
                Case 1, 3
                    Select Case m_iHRLocation
                        Case 0
                            m_iWhichPlane = Norvolio_Enums.eMW_HandRailPlane.SystemLineInserts
                        Case 1
                            m_iWhichPlane = Norvolio_Enums.eMW_HandRailPlane.RightWeb
                        Case 2
                            m_iWhichPlane = Norvolio_Enums.eMW_HandRailPlane.LeftWeb
                    End Select
                Case Else
                    Select Case m_iHRLocation
                        Case 0
                            m_iWhichPlane = Norvolio_Enums.eMW_HandRailPlane.SystemLineInserts
                        Case 1
                            m_iWhichPlane = Norvolio_Enums.eMW_HandRailPlane.RightOffsetFromInsert
                        Case 2
                            m_iWhichPlane = Norvolio_Enums.eMW_HandRailPlane.LeftOffsetFromInsert
                    End Select
            End Select
        End Set
    End Property

    Public ReadOnly Property PostDataRecord() As DataRow
        Get
            Return Me.m_MyPostDataRow
        End Get
    End Property

    Public Property WhichPlane() As Integer
        Get
            Return m_iWhichPlane
        End Get
        Set(ByVal value As Integer)
            m_iWhichPlane = value
        End Set
    End Property

    Public Property WhichBeam() As Integer
        Get
            Return m_iWhichBeam
        End Get
        Set(ByVal value As Integer)
            m_iWhichBeam = value
        End Set
    End Property

    ''' <summary>
    ''' Normal of the selected plane of the current beam; at least one straight beam must have been
    ''' added.
    ''' </summary>
    Public Function GetVectorOnBeamWorkPlane() As Geometry.Vector3d
        Return (CType(Me.m_lstWorkingPlanes.Item(Me.m_iWhichBeam), List(Of Geometry.Plane)))(Me.m_iWhichPlane).Normal
    End Function


    ''' <summary>
    ''' Projects a point onto the selected plane (WhichPlane) of the current beam (WhichBeam), then
    ''' onto plane 5, or plane 6 in one case. Returns Nothing until a straight beam has been added,
    ''' because working planes are only created in AddStraightBeam.
    ''' </summary>
    Public Function GetPointOnBeamWorkPlane(ByVal InitialPoint As Geometry.Point3d) As Geometry.Point3d

        Dim ReturnPoint As Geometry.Point3d = Nothing
        Dim TempList As List(Of Geometry.Plane)
        If Me.m_lstWorkingPlanes.Count > 0 Then
            TempList = CType(Me.m_lstWorkingPlanes.Item(Me.m_iWhichBeam), List(Of Geometry.Plane))
            'guaranteeing that the output point will lay in the centre plane of the passed point
            Dim TempPoint0 As Geometry.Point3d = InitialPoint.OrthoProject(TempList(Me.m_iWhichPlane)).OrthoProject(TempList(5))
            Dim TempPoint1 As Geometry.Point3d = InitialPoint.OrthoProject(TempList(Me.m_iWhichPlane)).OrthoProject(TempList(6))
            Dim TempVec As Geometry.Vector3d = TempPoint0.Subtract(TempPoint1).GetNormal
            Dim TempDistance As Double = TempPoint0.DistanceTo(TempPoint1)

            ' Planes exist only once a straight beam was added, so index 0 is present. The profile
            ' type and coordinate system are always taken from the first straight beam, whatever
            ' WhichBeam is.
            Dim tempBeam As Modelling.StraightBeam = m_lstStraightBeams(0)

            Dim qcsOrigin As Geometry.Point3d = Nothing
            Dim qcsBase As Geometry.Vector3d = Nothing
            Dim qcsNormal As Geometry.Vector3d = Nothing
            Dim qcsdirection As Geometry.Vector3d = Nothing
            tempBeam.CS.GetCoordSystem(qcsOrigin, qcsBase, qcsNormal, qcsdirection)

            If TempDistance < 30 _
                    AndAlso tempBeam.GetProfType.GetDSTVValues.DSTVType _
                    = CType(1, Profiles.ProfileDSTVValues.eDSTVType) Then


                ' Plane 6 is used only when the checks above pass, the direction runs along the
                ' beam's CS normal or direction, and column 3 of the post record is 1. Every other
                ' case uses plane 5.
                If TempVec.IsCodirectionalTo(qcsNormal) _
                        Or TempVec.IsCodirectionalTo(qcsdirection) Then
                    ' PostDataRecord must already have been set through HRPostType when this
                    ' branch is reached.
                    If Me.PostDataRecord.Item(3) = 1 Then
                        ReturnPoint = InitialPoint.OrthoProject(TempList(Me.m_iWhichPlane)).OrthoProject(TempList(6))
                    Else
                        ReturnPoint = InitialPoint.OrthoProject(TempList(Me.m_iWhichPlane)).OrthoProject(TempList(5))
                    End If

                Else
                    ReturnPoint = InitialPoint.OrthoProject(TempList(Me.m_iWhichPlane)).OrthoProject(TempList(5))
                End If
            Else
                ReturnPoint = InitialPoint.OrthoProject(TempList(Me.m_iWhichPlane)).OrthoProject(TempList(5))
            End If
        End If
        Return ReturnPoint
    End Function


    ''' <summary>
    ''' Indexed by WhichBeam among straight beams only. The vector's length equals the distance
    ''' between the beam's start and end points.
    ''' </summary>
    Public ReadOnly Property GetSupportDirectionVector() As Geometry.Vector3d
        Get
            Return m_lstStraightBeamVectors(Me.m_iWhichBeam)
        End Get
    End Property

    Public ReadOnly Property RailLine() As Geometry.Line3d  'Start Line = top SHP
        Get
            Return New Geometry.Line3d(Me.m_ptStartPoint_Seg, Me.m_ptEndPoint_Seg)

        End Get
    End Property
    ''' <summary>
    ''' Assigning Nothing is ignored, so the start point cannot be cleared here. This setter does
    ''' not recompute vectors, length or posts; only EndPoint_Seg does.
    ''' </summary>
    Public Property StartPoint_Seg() As Geometry.Point3d
        '*********************************************************************
        ' only to be used betweeen end to end elements. Z ranges may no work correctly
        '*********************************************************************
        Get

            Return m_ptStartPoint_Seg
        End Get
        Set(ByVal value As Geometry.Point3d)
            If Not IsNothing(value) Then
                m_ptStartPoint_Seg = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Panelised 0 starts from the segment start and 1 from OverridingPoint. From there it moves
    ''' KPStartOffset along the run, Offset sideways and VertOff along VectorPerp. KPStartOffset 50
    ''' and KPEndOffset 50 on a 5000 run give a kick plate from 50 to 4950 along it.
    ''' </summary>
    Public ReadOnly Property KPStartPoint(ByVal Offset As Double, ByVal VertOff As Double, Optional ByVal OverridingPoint As Geometry.Point3d = Nothing) As Geometry.Point3d
        Get
            Dim StartPoint As Geometry.Point3d

            Select Case Me.Panelised
                Case 0
                    StartPoint = GeometryFunctions.GetPointInDirection(Me.m_ptStartPoint_Seg, Me.VectorSegLength, Me.KPStartOffset)
                    StartPoint = GeometryFunctions.GetPointInDirection(StartPoint, Me.VectorSegSide, Offset)
                    StartPoint = GeometryFunctions.GetPointInDirection(StartPoint, Me.VectorPerp, VertOff)
                Case 1  'SIMPLE_PANELISE_NO_CORNERS as integer = 1
                    StartPoint = GeometryFunctions.GetPointInDirection(OverridingPoint, Me.VectorSegLength, Me.KPStartOffset)
                    StartPoint = GeometryFunctions.GetPointInDirection(StartPoint, Me.VectorSegSide, Offset)
                    StartPoint = GeometryFunctions.GetPointInDirection(StartPoint, Me.VectorPerp, VertOff)
            End Select

            Return StartPoint
        End Get
    End Property

    Public ReadOnly Property MidPoint_Seg() As Geometry.Point3d
        Get
            Return GeometryFunctions.GetMidPointBetween(Me.StartPoint_Seg, Me.EndPoint_Seg)
        End Get
    End Property

    ''' <summary>
    ''' This setter is the only place that rebuilds the direction vectors and SegmentLength and
    ''' re-spaces the posts, so set StartPoint_Seg first and the end after it. For a run along +X
    ''' the side vector is X × Z = (0,-1,0) and the perpendicular is X × side = (0,0,-1), so side
    ''' points to -Y and perpendicular points down. A vertical run gives zero side and perpendicular
    ''' vectors.
    ''' </summary>
    Public Property EndPoint_Seg() As Geometry.Point3d
        '*********************************************************************
        ' only to be used betweeen end to end elements. Z ranges may no work correctly
        '*********************************************************************
        Get
            Return m_ptEndPoint_Seg
        End Get
        Set(ByVal value As Geometry.Point3d)
            'going through like this to ensure that the Vector and other points also also to this class gets updated.
            If Not IsNothing(value) Then
                ' The value is projected onto the current beam work plane. Before any straight
                ' beam has been added that projection gives Nothing, and then the vectors, length
                ' and posts are left untouched.
                Me.m_ptEndPoint_Seg = Me.GetPointOnBeamWorkPlane(value)

                'if both values are set then set the vector
                If Not IsNothing(Me.StartPoint_Seg) AndAlso Not IsNothing(Me.EndPoint_Seg) Then
                    'SETS CLASS VECTOR FOR THE LINE LENGTH
                    Me.m_vPanelSeg_XVec = GeometryFunctions.GetVectorBetweenPoints(Me.m_ptStartPoint_Seg, Me.m_ptEndPoint_Seg)
                    'SETS CLASS VECTOR FOR THE SIDE
                    Me.m_vPanelSeg_SideVec = Me.m_vPanelSeg_XVec.CrossProduct(Geometry.Vector3d.kZAxis)
                    'SETS CLASS VECTOR FOR THE PERPENDICULAR TO SEG VEC
                    Me.m_vPanelSeg_PerpVec = Me.m_vPanelSeg_XVec.CrossProduct(Me.m_vPanelSeg_SideVec)

                    'set or update length of segement
                    Me.SegmentLength = Me.StartPoint_Seg.DistanceTo(Me.EndPoint_Seg)

                    ' Re-spacing ignores PostHaveBeenMoved, so moved posts are redistributed
                    ' whenever the end point changes.
                    Me.ReSpacePostLocations()

                End If
            End If
        End Set
    End Property
    Public ReadOnly Property KPEndPoint(ByVal Offset As Double, ByVal VertOff As Double, Optional ByVal OverridingPoint As Geometry.Point3d = Nothing) As Geometry.Point3d
        Get
            Dim EndPoint As Geometry.Point3d

            Select Case Me.Panelised
                Case 0
                    ' KPEndOffset is applied backwards from the end point.
                    EndPoint = GeometryFunctions.GetPointInDirection(Me.m_ptEndPoint_Seg, Me.VectorSegLength, -Me.KPEndOffset)
                    EndPoint = GeometryFunctions.GetPointInDirection(EndPoint, Me.VectorSegSide, Offset)
                    EndPoint = GeometryFunctions.GetPointInDirection(EndPoint, Me.VectorPerp, VertOff)
                Case 1  'SIMPLE_PANELISE_NO_CORNERS as integer = 1
                    EndPoint = GeometryFunctions.GetPointInDirection(OverridingPoint, Me.VectorSegLength, -Me.KPEndOffset)
                    EndPoint = GeometryFunctions.GetPointInDirection(EndPoint, Me.VectorSegSide, Offset)
                    EndPoint = GeometryFunctions.GetPointInDirection(EndPoint, Me.VectorPerp, VertOff)
            End Select

            Return EndPoint  'End Point is required to be pushed in the minus length or back direction

        End Get

    End Property

    Public Property SegmentLength() As Double
        Get
            Return m_dSegmentLength
        End Get
        Set(ByVal value As Double)
            m_dSegmentLength = value
            ' PreviousSegmentLength takes the first non-zero length assigned and keeps it; setting
            ' 4000 then 3500 leaves it at 4000.
            If Me.PreviousSegmentLength = 0 Then Me.PreviousSegmentLength = value
        End Set

    End Property

    Public Property PreviousSegmentLength() As Double
        '*********************************************************************
        'Holds Previous Segment length for segement length as comparison
        '*********************************************************************
        Get
            Return m_dSegmentLengthPrevious
        End Get
        Set(ByVal Value As Double)
            m_dSegmentLengthPrevious = Value
        End Set
    End Property
    ''' <summary>
    ''' 0 selects spacing by MaxSpacing and 1 by MaxPanelLength. Other values make the layout
    ''' routines do nothing.
    ''' </summary>
    Public Property Panelised() As Integer
        Get
            Return m_iPanelised
        End Get
        Set(ByVal Value As Integer)
            m_iPanelised = Value
        End Set
    End Property

    Public Property StartOffset() As Double
        Get
            Return m_dStartOffset
        End Get
        Set(ByVal Value As Double)
            m_dStartOffset = Value
        End Set
    End Property

    Public Property KPStartOffset() As Double
        Get
            Return Me.m_dKPStartOffset
        End Get
        Set(ByVal Value As Double)
            Me.m_dKPStartOffset = Value
        End Set
    End Property

    Public Property EndOffset() As Double
        Get
            Return m_dEndOffset
        End Get
        Set(ByVal Value As Double)
            m_dEndOffset = Value
        End Set
    End Property
    Public Property KPEndOffset() As Double
        Get
            Return Me.m_dKPEndOffset
        End Get
        Set(ByVal Value As Double)
            Me.m_dKPEndOffset = Value
        End Set
    End Property

    Public Property KPVertOffset() As Double
        Get
            Return Me.m_dKPVertOffset
        End Get
        Set(ByVal Value As Double)
            Me.m_dKPVertOffset = Value
        End Set
    End Property

    Public Property KPFlip() As Integer
        Get
            Return Me.m_iKPFlip
        End Get
        Set(ByVal Value As Integer)
            Me.m_iKPFlip = Value
        End Set
    End Property

    Public Property KPWeld() As Integer
        Get
            Return Me.m_iKPWeld
        End Get
        Set(ByVal Value As Integer)
            Me.m_iKPWeld = Value
        End Set
    End Property

    Public Property ManualGauge() As Double
        Get
            Return m_dManualGauge
        End Get
        Set(ByVal Value As Double)
            m_dManualGauge = Value
        End Set
    End Property

    Public Property BendRadius() As Double
        Get
            Return m_dBendRadius
        End Get
        Set(ByVal Value As Double)
            m_dBendRadius = Value
        End Set
    End Property

    Public Property BendLengthPrevious() As Double
        Get
            Return m_dBendLengthPrevious
        End Get
        Set(ByVal Value As Double)
            m_dBendLengthPrevious = Value
        End Set
    End Property

    Public Property BendLengthNext() As Double
        Get
            Return m_dBendLengthNext
        End Get
        Set(ByVal Value As Double)
            m_dBendLengthNext = Value
        End Set
    End Property


    Public Property MaxSpacing() As Double
        '*********************************************************************
        'required to break up elevation and to check for post spacing in panels
        '*********************************************************************
        Get
            Return m_dMaxSpacing
        End Get
        Set(ByVal Value As Double)
            m_dMaxSpacing = Value
        End Set
    End Property

    Public Property MaxPanelLength() As Double
        '*********************************************************************
        'required to break up elevation and to check for post spacing in panels
        '*********************************************************************
        Get
            Return m_dMaxPanelLength
        End Get
        Set(ByVal Value As Double)
            m_dMaxPanelLength = Value
        End Set
    End Property

    Public ReadOnly Property PlaneAtStart() As Geometry.Plane
        Get
            Return New Geometry.Plane(Me.m_ptStartPoint_Seg, Me.VectorPerp)
        End Get
    End Property

    Public ReadOnly Property PlaneAtEnd() As Geometry.Plane
        Get
            Return New Geometry.Plane(Me.m_ptEndPoint_Seg, Me.VectorPerp)
        End Get
    End Property

    Public ReadOnly Property PlaneAtStartLen() As Geometry.Plane
        Get
            Return New Geometry.Plane(Me.m_ptStartPoint_Seg, Me.VectorSegLength)
        End Get
    End Property

    Public ReadOnly Property PlaneAtEndLen() As Geometry.Plane
        Get
            Return New Geometry.Plane(Me.m_ptEndPoint_Seg, Me.VectorSegLength)
        End Get
    End Property

    Public ReadOnly Property VectorPerp() As Geometry.Vector3d
        Get
            Return Me.m_vPanelSeg_PerpVec
        End Get
    End Property

    Public ReadOnly Property VectorSegLength() As Geometry.Vector3d
        Get
            Return Me.m_vPanelSeg_XVec
        End Get
    End Property

    Public ReadOnly Property VectorSegSide() As Geometry.Vector3d
        Get
            Return Me.m_vPanelSeg_SideVec
        End Get
    End Property

    ''' <summary>
    ''' AddStraightBeam, GetTestPlane and InitialiseStartPreviousEndPoints use this link and write
    ''' this segment's start into the previous segment's end, so set it before adding beams.
    ''' </summary>
    Public Sub SetPreviousSegData(ByRef Value As HandRail_linear_SegmentData)
        m_PreviousSegData = Value
    End Sub

    Public ReadOnly Property PreviousSegData() As HandRail_linear_SegmentData
        Get
            Return m_PreviousSegData

        End Get

    End Property
    Public ReadOnly Property SegPostAdjustment() As Double
        Get
            Return m_SegPostAdjustment
        End Get
    End Property
    Public ReadOnly Property GaugeFromBeam() As Boolean
        Get
            Return m_bTakeOffsetFromGaugeOfBeam
        End Get
    End Property

    Public Property PanelName() As String
        Get
            Return m_sPanelName
        End Get
        Set(ByVal value As String)
            m_sPanelName = value
        End Set
    End Property

    '*******************************************************************************************************************************************
    '  the following get and set arre attempting to just handle incoming point data to make sure it sits correctly within the post plane
    '  I Believe that the hand rail element itself will clean the rail lines as they are required so this stage should not require 
    '  any additional work to check for cornering.
    '*******************************************************************************************************************************************

    Private Function GetTestPlane(ByVal PlaneVect As Geometry.Vector3d) As Geometry.Plane
        '**********************************
        'This is a helper function used during  
        'adding stright or bent beams
        '**********************************
        Dim ReturnPlane As Geometry.Plane = Nothing
        ' With a previous segment whose plane 5 is parallel within tolerance, this returns the
        ' previous segment's selected working plane. Otherwise it builds a plane through the
        ' previous end point, normal to PlaneVect. Without a previous segment the plane passes
        ' through this start point.
        If Not IsNothing(Me.m_PreviousSegData) Then
            Dim ThisPlanes As List(Of Geometry.Plane) = m_lstWorkingPlanes(m_iWhichBeam)
            Dim PreviousPlanes As List(Of Geometry.Plane) = Me.m_PreviousSegData.m_lstWorkingPlanes(Me.m_PreviousSegData.m_iWhichBeam)


            If ThisPlanes(5).IsParallel(PreviousPlanes(5), New Geometry.Tol(0.0001, 0.001)) Then
                'just returns the correct plane to be worked on based on what is currently being processed use the alternative 
                'logic when coming from a rail start or end that has a bend in it .... i think.
                ReturnPlane = PreviousPlanes(Me.m_PreviousSegData.m_iWhichPlane)
            Else

                ReturnPlane = New Geometry.Plane(Me.m_PreviousSegData.m_ptEndPoint_Seg, PlaneVect)
            End If
        Else
            'No point to compare with the previous segment so just go with a simple point location to obtain the plane
            ReturnPlane = New Geometry.Plane(Me.m_ptStartPoint_Seg, PlaneVect)
        End If

        Return ReturnPlane

    End Function

End Class
