''' <summary>Norvolio_Paneled.CreateObjects on the run of Host.RunWithTurn.</summary>
Public Class PaneledCreateObjectsTests
    <Fact>
    Public Sub PanelsStopCornerTolShortOfTheCornerAndACornerPanelPassesIt()
        Dim rule = Built(Of Norvolio_Paneled)()
        Dim a = rule.m_objLineSegs(0), b = rule.m_objLineSegs(1)
        ' CornerTol 400 from the corner (6045,-45): the corner posts.
        AssertPoints({P(5645, -45, 152)}, a.PostCnrPoints(Norvolio_Enums.mwCnrPostLocation.mw_PanelEnd))
        AssertPoints({P(6045, 355, 152)}, b.PostCnrPoints(Norvolio_Enums.mwCnrPostLocation.mw_PanelStart))
        AssertPoints({P(0, -45, 152), P(2822.5, -45, 152), P(5645, -45, 152), P(6045, 355, 152), P(6045, 2177.5, 152), P(6045, 4000, 152)},
                     Made(Of SpecialPart)(rule, c_Post_Role).Select(Function(sp) sp.CenterPoint))

        ' A hand rail per panel between neighbouring posts, no longer than MaxPanelLength, and
        ' the corner panel's, bent round the corner between the two corner posts.
        Dim handRails = Made(Of PolyBeam)(rule, c_HRRail_Role)
        Assert.Equal(5, handRails.Count)
        AssertPoints({P(0, -45, 1152), P(2822.5, -45, 1152)}, handRails(0).Polyline.Vertices)
        Assert.All(handRails.Take(4), Sub(r) Assert.InRange(r.Polyline.GetLength(), 1, 3000))
        AssertPoints({P(5645, -45, 1152), P(5905, -45, 1152), P(6045, 95, 1152), P(6045, 355, 1152)}, handRails(4).Polyline.Vertices)
        Assert.Equal(5, Made(Of PolyBeam)(rule, c_MRRail_Role).Count)
    End Sub

    <Fact>
    Public Sub CornerPanelBendsOntoARisingSegmentWithPostsSquareToIt()
        Dim rule = Place(Of Norvolio_Paneled)(Beams(P(0, 0, 0), P(3000, 0, 0), P(3000, 0, 0), P(3000, 3000, 1500)), P(0, 0, 0), P(3000, 3000, 1500))
        rule = Reload(rule, Sub(f) f.Items("Seg_1_PostPerp") = 1)
        rule.CreateObjects()
        ' From the flat segment's rail at its corner post, round the corner, to the rising
        ' segment's rail, raised square to it.
        Dim handRails = Made(Of PolyBeam)(rule, c_HRRail_Role)
        Dim corner = handRails.Last.Polyline.Vertices
        Assert.True(corner.First = handRails(0).Polyline.Vertices.Last)
        Assert.True(corner.Last = handRails(1).Polyline.Vertices.First)
        Assert.Equal(4, corner.Length)
    End Sub

    <Fact>
    Public Sub ConnectionTypesSetThePanelRailEnds()
        ' Rail connection 1: at a closed end (type 1) the hand rail runs 300 past the post, bends
        ' down to the mid rail's height and back, and the mid rail runs its insert length (80)
        ' into the post; at an open end (type 0) both stop at the post.
        Dim rule = Built(Of Norvolio_Paneled)(Sub(f)
                             f.Items("RailConType") = 1
                             f.Items("Seg_0_StartConType") = 0
                         End Sub)
        Dim first = Made(Of PolyBeam)(rule, c_HRRail_Role)(0).Polyline.Vertices
        Assert.True(first.First = P(0, -45, 1152))
        Assert.True(first.Last = P(2862.5, -45, 652))
        Assert.Contains(first, Function(v) v = P(3122.5, -45, 1012))
        Dim firstMid = Made(Of PolyBeam)(rule, c_MRRail_Role)(0).Polyline.Vertices
        AssertPoints({P(0, -45, 652), P(2902.5, -45, 652)}, firstMid)
    End Sub

    <Fact>
    Public Sub EditedCornerTolAndPanelLengthTakeEffectAfterLoad()
        Dim rule = Built(Of Norvolio_Paneled)(Sub(f)
                             f.Items("CornerTol") = 500.0
                             f.Items("Seg_1_MaxPanelLength") = 1000.0
                         End Sub)
        AssertPoints({P(5545, -45, 152)}, rule.m_objLineSegs(0).PostCnrPoints(Norvolio_Enums.mwCnrPostLocation.mw_PanelEnd))
        ' 3545 from the corner post to the end in panels of at most 1000: four panels.
        Dim b = rule.m_objLineSegs(1)
        AssertPoints({P(6045, 455, 152), P(6045, 1341.25, 152), P(6045, 2227.5, 152), P(6045, 3113.75, 152), P(6045, 4000, 152)}, PostPoints(b))
        Assert.True(Made(Of PolyBeam)(rule, c_HRRail_Role).Last.Polyline.Vertices.Last = P(6045, 455, 1152))
    End Sub
End Class
