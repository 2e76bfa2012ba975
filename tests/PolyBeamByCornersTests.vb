' The stand-in drawing is shared state, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class PolyBeamByCornersTests
    Private Const RailProfile As String = "AS-NZS Circular Hollow Section - CF C350L0#@§@#CHS 42.4x2.0"

    <Fact>
    Public Sub RailThroughCornerRunsThroughTangentPoints()
        DocumentManager.NewDrawing()
        Dim rail As New PolyBeamByCorners(RailProfile) With {
            .AddPoints = New List(Of Point3d) From {New Point3d(0, 0, 1000), New Point3d(2000, 0, 1000), New Point3d(2000, 1500, 1000)},
            .OffSet = 50, .BendRadius = 100, .Material = "S275"}
        rail.InitialiseGeometry()
        Dim created As PolyBeam = rail.Create()

        ' Each model-space id is reopened through DatabaseManager and only PolyBeams are kept, so
        ' the object found is the one actually stored in the drawing.
        Dim inDrawing As PolyBeam = Assert.Single(DocumentManager.GetCurrentDocument().Drawing.AcadDatabase.ModelSpace.Select(Function(id) DatabaseManager.Open(New Autodesk.AdvanceSteel.CADLink.Database.ObjectId(id.OldId))).OfType(Of PolyBeam)())
        Assert.Same(created, inDrawing)
        ' The corner offset by 50 lands at (2050,-50); the tangent points sit 100, the bend
        ' radius, back along each leg: (1950,-50) and (2050,50).
        Dim expected As Point3d() = {New Point3d(0, -50, 1000), New Point3d(1950, -50, 1000), New Point3d(2050, 50, 1000), New Point3d(2050, 1500, 1000)}
        Assert.Equal(expected.Length, inDrawing.Polyline.Vertices.Length)
        For i As Integer = 0 To expected.Length - 1
            Assert.True(expected(i) = inDrawing.Polyline.Vertices(i), $"vertex {i}: {inDrawing.Polyline.Vertices(i)}")
        Next
        ' The radius is read from vertex 1, the tangent point where the arc begins.
        Assert.Equal(100, inDrawing.Polyline.VertexInfos(1).Radius)
        Assert.Equal("HR_Fitting", inDrawing.Role)
    End Sub

    <Fact>
    Public Sub OffsetMovesBothEndsOfAStraightRail()
        Dim rail As New PolyBeamByCorners(RailProfile) With {
            .AddPoints = New List(Of Point3d) From {New Point3d(0, 0, 1000), New Point3d(2000, 0, 1000)}, .OffSet = 50}
        ' For a run along +X, an offset of 50 moves both points to Y = -50.
        Assert.True(rail.PointsOffset(0) = New Point3d(0, -50, 1000))
        Assert.True(rail.PointsOffset(1) = New Point3d(2000, -50, 1000))
    End Sub
End Class
