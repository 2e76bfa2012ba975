Imports Autodesk.AutoCAD.DatabaseServices

''' <summary>The helpers the rules build their parts with.</summary>
Public Class DrawingHelpersTests
    <Fact>
    Public Sub IntersectionRayKeepsTheHitsOfItsLastRayOnly()
        ' Beams starts a new drawing holding one 310UB from (0,0,0) to (3000,0,0), and the ray is
        ' built on that beam's body in the normal context.
        Dim ray As New IntersectionRay(Beams(P(0, 0, 0), P(3000, 0, 0))(0), Autodesk.AdvanceSteel.Modeler.BodyContext.eBodyContext.kNormal)
        ray.SetTolerance(1000, 1000)
        Dim count As Integer
        Assert.True(ray.IntersectWith(P(1000, 0, 0), Vector3d.kYAxis, count))
        ' This second call replaces the hits of the first (the Y ray), so the count and the first
        ' and last hits asserted below come from the Z ray alone.
        Assert.True(ray.IntersectWith(P(1000, 0, 0), Vector3d.kZAxis, count))
        ' Up through the 310UB: its bottom and top faces.
        Assert.Equal(2, count)
        ' The beam is centred on its axis, so the Z ray at x = 1000 meets the bottom face at -152
        ' and the top face at +152, the 310UB's top of steel.
        Assert.True(ray.GetFirst = P(1000, 0, -152))
        Assert.True(ray.GetLast = P(1000, 0, 152))
        ' A ray that misses has no hits, so no last one.
        Assert.False(ray.IntersectWith(P(1000, 5000, 0), Vector3d.kZAxis, count))
        Assert.Equal(0, count)
        ' After a miss, GetLast is Nothing and does not fall back to the hit of an earlier ray.
        Assert.Null(ray.GetLast)
    End Sub

    <Fact>
    Public Sub SphereLeavesOnlyItselfInModelSpaceAndBecomesABlockBasedAtThePointGiven()
        Dim doc = DocumentManager.NewDrawing()
        Dim sphere As ObjectId = DebugUtilities.AddSphere(New Autodesk.AutoCAD.Geometry.Point3d(0, 0, 500), 30, 33.7, Math.PI / 2, 20, False)
        ' The sphere's id must be the only entity in model space, so anything AddSphere draws in
        ' order to shape the sphere must not be left behind.
        Assert.Equal({sphere}, doc.Drawing.AcadDatabase.ModelSpace.ToArray())
        Assert.Equal(3, DirectCast(sphere.GetObject(OpenMode.ForRead), Solid3d).Subtracted.Count)

        Dim block As ObjectId = DebugUtilities.CreateBlock("Ball", New Autodesk.AutoCAD.Geometry.Point3d(0, 0, 500), New List(Of ObjectId) From {sphere})
        ' The block's origin is the base point passed to CreateBlock, here z = 500.
        Assert.Equal(500, DirectCast(block.GetObject(OpenMode.ForRead), BlockTableRecord).Origin.Z)
    End Sub

    <Fact>
    Public Sub EachFinalisedFilletGetsItsOwnTransferId()
        DocumentManager.NewDrawing()
        Dim made As New List(Of CreatedObjectInformation), no As Integer = 0
        For i As Integer = 1 To 2
            ' The same counter is passed to both calls, and the ids come back as #0 and then #1,
            ' so each call takes the next number.
            FinaliseObjects.FinalizeObjectAsCreatedObjectInformation(New PlateFeatVertFillet, made, "Fillet", no)
        Next
        Assert.Equal({"Fillet#0", "Fillet#1"}, made.Select(Function(c) c.JointTransferId))
    End Sub

    <Fact>
    Public Sub FailedBendBlockGivesTheDrawingItsDatabaseBack()
        Dim doc = DocumentManager.NewDrawing()
        Dim bend As New CreateBendBase("RB_NoProfile")
        bend("No such profile") = Norvolio_Enums.mwBendType.mwBendCorner
        bend.SetBendSpecs(300, 300, 100, 100, 150)
        ' The profile named here does not exist, so building the bend block's database throws.
        Assert.ThrowsAny(Of Exception)(Function() bend.CreateBendBlockDatabase())
        ' Even after that failure, the document's current database must be the drawing's own
        ' again.
        Assert.Same(doc.Drawing, doc.CurrentCADDatabase)
    End Sub
End Class
