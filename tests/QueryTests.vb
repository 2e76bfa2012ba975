Imports Autodesk.AdvanceSteel.DotNetRoots.DatabaseAccess

''' <summary>Query as the host runs it: beams picked, a start and an end point.</summary>
Public Class QueryTests
    <Fact>
    Public Sub OneRunSplitsAtTheTurnMeetsAtTheCornerAndSpacesPosts()
        Dim sel = RunWithTurn()
        Dim rule = Place(Of Norvolio_OneRun)(sel, P(0, 0, 0), P(6000, 4000, 0))

        ' Aligned beams share a segment; the turn starts the next. Both lie on the gauge line on
        ' top of the steel and meet at the corner.
        Assert.Equal(2, rule.m_objLineSegs.Count)
        Dim a = rule.m_objLineSegs(0), b = rule.m_objLineSegs(1)
        Assert.Equal(2, a.SupportBeamCount(Norvolio_Enums.eMW_SupportBeamCountType.StraightBeamCount))
        Assert.True(a.StartPoint_Seg = P(0, -45, 152))
        Assert.True(a.EndPoint_Seg = P(6045, -45, 152))
        Assert.True(b.StartPoint_Seg = a.EndPoint_Seg)
        Assert.True(b.EndPoint_Seg = P(6045, 4000, 152))

        ' A post at each end offset (150 at the run's ends, 300 at the corner) and none further
        ' apart than MaxSpacing (1800).
        Dim pa = PostPoints(a)
        Assert.Equal(5, pa.Count)
        Assert.True(pa.First = P(150, -45, 152))
        Assert.True(pa.Last = P(5745, -45, 152))
        Assert.All(Enumerable.Range(1, pa.Count - 1), Sub(i) Assert.InRange(pa(i).DistanceTo(pa(i - 1)), 1, 1800))
        ' Posts are numbered from 1 and keep their distance along the segment.
        Dim second As Double
        a.GetPostData(2, second)
        Assert.Equal(pa(1).DistanceTo(a.StartPoint_Seg), second, 6)
        Dim pb = PostPoints(b)
        Assert.True(pb.First = P(6045, 255, 152))
        Assert.True(pb.Last = P(6045, 3850, 152))

        ' The joint's inputs: the beams in pick order, then the start and end points.
        Dim inputs = JointOf(rule).InputObjects.ToList()
        Assert.Equal(sel, inputs.Take(3))
        Assert.True(DirectCast(inputs(3), UserDefinedPoint).Point = a.StartPoint_Seg)
        Assert.True(DirectCast(inputs(4), UserDefinedPoint).Point = b.EndPoint_Seg)
    End Sub

    <Fact>
    Public Sub PaneledLaysPanelsNoLongerThanMaxPanelLength()
        Dim rule = Placed(Of Norvolio_Paneled)()
        Assert.Equal(2, rule.m_objLineSegs.Count)
        ' 6045 long with panels of at most 3000: three panels, a post at each end.
        Dim pa = PostPoints(rule.m_objLineSegs(0))
        Assert.Equal(4, pa.Count)
        Assert.True(pa.First = P(0, -45, 152))
        Assert.True(pa.Last = P(6045, -45, 152))
        Assert.InRange(pa(1).DistanceTo(pa(0)), 2014.9, 2015.1)
        Assert.Equal(3, rule.m_objLineSegs(1).PostCount)
    End Sub

    <Fact>
    Public Sub SegmentFromTwoPointsBeforeAnyBeamHasNoPostsYet()
        Assert.Equal(0, New HandRail_linear_SegmentData(P(0, 0, 0), 0, 2000, 140, P(4000, 0, 0), 0).PostCount)
    End Sub

    <Fact>
    Public Sub BothRulesStopWithTheirMessageOnNoBeamsACancelledPointOrOnePoint()
        Dim texts = AstCrtlDb.Instance
        For Each makeRule As Func(Of IRule) In New Func(Of IRule)() {Function() New Norvolio_OneRun, Function() New Norvolio_Paneled}
            Dim sel = RunWithTurn()
            Dim run = Function(selection As List(Of FilerObject), points As Point3d()) Assert.Throws(Of InvalidOperationException)(Sub() makeRule().Query(New ScriptedUI(selection, points))).Message
            Assert.Equal(texts.readGUI_PRP(190041), run(New List(Of FilerObject), {P(0, 0, 0), P(6000, 4000, 0)}))
            Assert.Equal(texts.readGUI_PRP(190044), run(sel, {}))
            Assert.Equal(texts.readGUI_PRP(190044), run(sel, {P(0, 0, 0)}))
            Assert.Equal(texts.readGUI_PRP(190045), run(sel, {P(10, 0, 0), P(10, 0, 0)}))
            Assert.NotEqual("", texts.readGUI_PRP(190045))
        Next
    End Sub
End Class
