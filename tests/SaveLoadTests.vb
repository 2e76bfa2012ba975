''' <summary>Save, then Load on a fresh instance with the same joint, as after a property edit.</summary>
Public Class SaveLoadTests
    Private Shared Function Layout(Segs As List(Of HandRail_linear_SegmentData)) As String
        Return String.Join(" | ", Segs.Select(Function(s) $"{s.StartPoint_Seg}->{s.EndPoint_Seg} {s.StartOffset}/{s.EndOffset}: " & String.Join(" ", PostPoints(s))))
    End Function

    <Fact>
    Public Sub OneRunReloadsTheSameLayoutAndTakesEditedValues()
        Dim rule = Placed(Of Norvolio_OneRun)()
        Assert.Equal(Layout(rule.m_objLineSegs), Layout(Reload(rule).m_objLineSegs))

        ' A closer spacing gives more posts on that segment only.
        Dim spaced = Reload(rule, Sub(f) f.Items("Seg_0_MaxSpace") = 1000.0)
        Assert.Equal(7, spaced.m_objLineSegs(0).PostCount)
        Assert.Equal(rule.m_objLineSegs(1).PostCount, spaced.m_objLineSegs(1).PostCount)

        ' Side posts sit on the web planes, half the post (21.2) off the section's side (82.5),
        ' at the top of steel (152).
        Dim side = Reload(rule, Sub(f) f.Items("Seg_0_HRPostType") = 1)
        Assert.All(PostPoints(side.m_objLineSegs(0)), Sub(pt) Assert.True(pt.IsEqualTo(P(pt.x, -103.7, 152))))

        ' Handrail type 1 has a standard radius of 200, above the saved 150.
        Assert.Equal(150, rule.m_dStandardBendRadius)
        Assert.Equal(200, Reload(rule, Sub(f) f.Items("HandRailType") = 1).m_dStandardBendRadius)
    End Sub

    <Fact>
    Public Sub OneRunReadsOlderVersionsWithTheirFallbacks()
        Dim rule = Placed(Of Norvolio_OneRun)()
        rule.m_objLineSegs(0).PostsPerpendicular = 1
        Dim old = Reload(rule, Sub(f)
                                   f.Version = 1
                                   For Each k In f.Items.Keys.Where(Function(n) n = "RailInsertLength" OrElse n = "KPBoltFix" OrElse n.EndsWith("KP") OrElse n.EndsWith("SegManualGauge") OrElse n.EndsWith("PostPerp")).ToList()
                                       f.Items.Remove(k)
                                   Next
                               End Sub)
        Assert.Equal(100, old.m_dRailInsertLength)
        Assert.Equal(2, old.m_iKPBoltFix)
        Assert.Equal(20, old.m_dBoltDiamKP)
        Assert.Equal(0, old.m_objLineSegs(0).ManualGauge)
        Assert.Equal(0, old.m_objLineSegs(0).PostsPerpendicular)
        ' Version 4 reads them all back.
        Dim current = Reload(rule)
        Assert.Equal(80, current.m_dRailInsertLength)
        Assert.Equal(12, current.m_dBoltDiamKP)
        Assert.Equal(90, current.m_objLineSegs(0).ManualGauge)
        Assert.Equal(1, current.m_objLineSegs(0).PostsPerpendicular)
    End Sub

    <Fact>
    Public Sub PaneledReloadsTheSameLayoutTakesEditsAndReadsVersionOne()
        Dim rule = Placed(Of Norvolio_Paneled)()
        rule.m_objLineSegs(1).PostsPerpendicular = 1
        Assert.Equal(Layout(rule.m_objLineSegs), Layout(Reload(rule).m_objLineSegs))
        Assert.Equal(1, Reload(rule).m_objLineSegs(1).PostsPerpendicular)

        ' Panels of at most 1000 on the first segment: seven panels, eight posts.
        Assert.Equal(8, Reload(rule, Sub(f) f.Items("Seg_0_MaxPanelLength") = 1000.0).m_objLineSegs(0).PostCount)

        Dim old = Reload(rule, Sub(f)
                                   f.Version = 1
                                   f.Items.Remove("Seg_1_PostPerp")
                               End Sub)
        Assert.Equal(0, old.m_objLineSegs(1).PostsPerpendicular)
    End Sub
End Class
