Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>Norvolio_OneRun.CreateObjects on the run of Host.RunWithTurn.</summary>
Public Class OneRunCreateObjectsTests
    <Fact>
    Public Sub PostsAndOneHandRailAndOneMidRailThroughTheCorner()
        Dim rule = Built(Of Norvolio_OneRun)()
        Dim posts = Made(Of SpecialPart)(rule, c_Post_Role)
        AssertPoints(rule.m_objLineSegs.SelectMany(Function(s) PostPoints(s)).ToArray(), posts.Select(Function(sp) sp.CenterPoint))
        Assert.All(posts, Sub(sp) Assert.Equal("Post_Top", sp.BlockName))

        ' Balls at 500 and 1000 above the top of steel (152): the mid rail starts its insert
        ' length (80) before the first post, the hand rail at it; both bend round the corner.
        AssertPoints({P(150, -45, 1152), P(5895, -45, 1152), P(6045, 105, 1152), P(6045, 3850, 1152)}, Assert.Single(Made(Of PolyBeam)(rule, c_HRRail_Role)).Polyline.Vertices)
        AssertPoints({P(70, -45, 652), P(5895, -45, 652), P(6045, 105, 652), P(6045, 3930, 652)}, Assert.Single(Made(Of PolyBeam)(rule, c_MRRail_Role)).Polyline.Vertices)

        Assert.Equal(10, JointOf(rule).CreatedObjects.Count)
        Assert.All(JointOf(rule).CreatedObjects, Sub(c) Assert.Same(c.CreatedObject, DatabaseManager.Open(c.CreatedObject.GetObjectId())))
    End Sub

    <Fact>
    Public Sub RailConnectionTwoGivesStraightRailsWithWeldedCornerFittings()
        Dim rule = Built(Of Norvolio_OneRun)(Sub(f) f.Items("RailConType") = 2)
        Assert.Empty(Made(Of PolyBeam)(rule))
        Dim rails = Made(Of StraightBeam)(rule, c_HRRail_Role)
        Assert.Equal(2, rails.Count)
        ' Each straight stops the bend lengths (300) short of the corner.
        Assert.True(rails(0).GetPointAtEnd() = P(5745, -45, 1152))
        Assert.True(rails(1).GetPointAtStart() = P(6045, 255, 1152))
        Dim fittings = Made(Of SpecialPart)(rule, c_RailFittings_Role)
        Assert.Equal(2, fittings.Count)
        Assert.All(fittings, Sub(f) Assert.Equal("RB_300x300", f.BlockName))
        Assert.True(fittings(1).CenterPoint = P(5895, 105, 1152))
        ' One block for both, holding the bent piece of rail.
        Assert.IsType(Of PolyBeam)(Assert.Single(BlockContents("RB_300x300")))
        Dim welds = Made(Of WeldPoint)(rule)
        Assert.Equal(6, welds.Count)
        ' A fitting is welded at its own end, where the straight after it starts.
        Assert.Contains(welds, Function(w) w.ConnectedObjects.SequenceEqual(New FilerObject() {fittings(1), rails(0)}) AndAlso w.Point = rails(1).GetPointAtStart())
        Assert.All(welds, Sub(w) Assert.Equal(4, w.Thickness))
    End Sub

    <Fact>
    Public Sub KickPlateIsBoltedToEachPostOfItsSegment()
        Dim rule = Built(Of Norvolio_OneRun)(Sub(f) f.Items("Seg_0_HRKPType") = 1)
        Dim kickPlate = Assert.Single(Made(Of Plate)(rule, c_KickPlate_Role))
        ' 100 high from the top of steel, 6 thick, 60 from the post axis, along the first segment.
        AssertPoints({P(0, 15, 252), P(6045, 15, 252), P(6045, 15, 152), P(0, 15, 152)}, kickPlate.Corners)
        Assert.Equal(6, kickPlate.Thickness)

        Dim posts = Made(Of SpecialPart)(rule, c_Post_Role)
        Assert.Equal(5, posts.Where(Function(p) p.BlockName = "Post_TopK_KB80_O50").Count)
        Dim bolts = Made(Of InfinitMidScrewBoltPattern)(rule)
        Assert.Equal(5, bolts.Count)
        For i As Integer = 0 To 4
            Assert.Equal(New FilerObject() {kickPlate, posts(i)}, bolts(i).ConnectedObjects)
            Assert.True(bolts(i).Point = P(posts(i).CenterPoint.x, 15, 202))
        Next
        Dim bolt = bolts(0)
        Assert.Equal({2, 40.0, 12.0, 2.0}, {bolt.Ny, bolt.Dy, bolt.ScrewDiameter, bolt.HoleTolerance})
        Assert.Equal(AtomicElement.eAssemblyLocation.kOnSite, bolt.AssemblyLocation)
        Dim hole = bolt.GetHoleDefinition(0)
        Assert.Equal({1, 12.0, 2.0}, {hole.ChangedByUser, hole.HoleDiameter, hole.HoleTolerance})
        Assert.Empty(Made(Of WeldPoint)(rule))
    End Sub

    <Fact>
    Public Sub KickPlateIsWeldedWhenKPWeldIsSet()
        Dim rule = Built(Of Norvolio_OneRun)(Sub(f)
                             f.Items("Seg_1_HRKPType") = 1
                             f.Items("Seg_1_KPWeld") = 1
                             f.Items("Seg_1_KPFlip") = 1
                         End Sub)
        Dim kickPlate = Assert.Single(Made(Of Plate)(rule, c_KickPlate_Role))
        ' Flipped: on the other side of the post axis (6045), along the second segment.
        Assert.All(kickPlate.Corners, Sub(c) Assert.Equal(6105, c.x, 6))
        Dim welds = Made(Of WeldPoint)(rule)
        Assert.Equal(3, welds.Count)
        Assert.All(welds, Sub(w) Assert.Same(kickPlate, w.ConnectedObjects(0)))
        Assert.Empty(Made(Of InfinitMidScrewBoltPattern)(rule))
    End Sub

    <Theory>
    <InlineData(0, "Post_TopK_KB80_O50", 2)>
    <InlineData(1, "Post_SideK_KB80_O50", 2)>
    <InlineData(2, "Post_ThroughK_KB80_O50", 2)>
    <InlineData(3, "Post_SideOffsetK_KB80_O50", 1)>
    <InlineData(4, "Post_AngleBase_26.6K_KB80_O50", 2)>
    Public Sub EveryPostTypeMakesItsBlock(PostType As Integer, Block As String, StraightPieces As Integer)
        ' The angle base post stands on a run sloping 2 in 4.
        Dim rise As Double = If(PostType = 4, 2000, 0)
        Dim rule = Place(Of Norvolio_OneRun)(Beams(P(0, 0, 0), P(4000, 0, rise)), P(0, 0, 0), P(4000, 0, rise))
        rule = Reload(rule, Sub(f)
                                f.Items("Seg_0_HRPostType") = PostType
                                f.Items("Seg_0_HRKPType") = 1
                            End Sub)
        rule.CreateObjects()
        Assert.All(Made(Of SpecialPart)(rule, c_Post_Role), Sub(sp) Assert.Equal(Block, sp.BlockName))
        Dim parts = BlockContents(Block)
        ' The post in pieces between its two balls, the balls, and the bracket's two plates.
        Assert.Equal(StraightPieces, parts.OfType(Of StraightBeam)().Count())
        Assert.Equal(2, parts.OfType(Of Solid3d)().Count(Function(s) s.Kind = "Sphere"))
        Assert.True(parts.OfType(Of Plate)().Count() >= If(PostType = 4, 1, 2))
    End Sub
End Class
