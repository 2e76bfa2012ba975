''' <summary>A post built on its own, as CreateSegmentPosts builds each one.</summary>
Public Class PostTests
    Private Const PostProfile As String = "AS-NZS Circular Hollow Section - CF C350L0#@§@#CHS 42.4x2.0"

    <Fact>
    Public Sub AngleBasePostTakesTheOffsetListedForItsOwnKeyOnly()
        Dim rule = Place(Of Norvolio_OneRun)(Beams(P(0, 0, 0), P(4000, 0, 2000)), P(0, 0, 0), P(4000, 0, 2000))
        Dim seg = rule.m_objLineSegs(0)
        ' The only angle row lists key 14, not the angle base post's key 4.
        Dim angles As DataTable = Common.GetDatabaseData("AngleBase")
        angles.Rows(0)("PostKeys") = "14,"
        Dim post As New CreatePostAtStraightBeam(seg.GetSupportBeam.GetObjectId())
        post.BallDiameter = 60
        post.RailDiameters(42.4, 33.7)
        post.PostData(Common.GetDatabaseData("PostType").Rows(4), PostProfile, angles)
        post.Create(seg(0).PostPoint(0), seg.VectorSegLength, seg.PlaneAtStart, 1, Nothing, False)
        ' No offset: the sloping base plate stays centred on the post's origin.
        Assert.True(Assert.Single(BlockContents("Post_AngleBase_26.6").OfType(Of Plate)()).CenterPoint = P(0, 0, 0))
    End Sub

    <Fact>
    Public Sub OnlyTheTopBallIsNotchedForTheHandRail()
        DocumentManager.NewDrawing()
        Dim post As New CreatePostBase("Post_ThreeBalls")
        post(PostProfile) = Norvolio_Enums.mwPostType.mwPostType_AngleBase
        post.PlatePlane = New Plane(P(0, 0, 0), New Vector3d(0, -1, 2))
        post.PlateDetails(10, 150, 150, 0, 0, 0, 0, Math.Atan(0.5))
        post.HoleData(14, 2, 2, 100, 100)
        post.BallDiameter = 60
        post.RailDiameters(42.4, 33.7)
        For Each height As Double In {400, 800, 1200}
            post.SpherePoint = height
        Next
        Dim parts = post.CreatePostBlockDatabase(Vector3d.kXAxis).Database.AcadDatabase.ModelSpace.Select(Function(id) id.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead))
        Dim notches = parts.OfType(Of StraightBeam)().SelectMany(Function(b) b.Features).OfType(Of BeamMultiContourNotch)().ToList()
        ' Each piece's ends: the hand rail (42.4) at the top ball, the mid rail (33.7) below it.
        Assert.Equal(5, notches.Count)
        Assert.All(notches, Sub(n) Assert.Equal(If(Math.Round(n.Center.z) = 1200, 23.2, 18.85), n.Radius, 6))
    End Sub
End Class
