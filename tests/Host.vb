''' <summary>The host's part in the tests: a drawing with beams, a joint, and a rule placed on it.</summary>
Friend Module Host
    Friend Const UB As String = "AS-NZS Universal Beam#@§@#310UB40.4"

    Friend Function P(x As Double, y As Double, z As Double) As Point3d
        Return New Point3d(x, y, z)
    End Function

    ''' <summary>A new drawing holding straight beams between each pair of points.</summary>
    Friend Function Beams(ParamArray Ends As Point3d()) As List(Of FilerObject)
        DocumentManager.NewDrawing()
        Dim list As New List(Of FilerObject)
        For i As Integer = 0 To Ends.Length - 1 Step 2
            Dim b As New StraightBeam(UB, Ends(i), Ends(i + 1), Vector3d.kZAxis)
            b.WriteToDb()
            list.Add(b)
        Next
        Return list
    End Function

    ''' <summary>Gives the rule a new joint and runs its Query with the picks given.</summary>
    Friend Function Place(Of T As {IRule, New})(Selection As IEnumerable(Of FilerObject), ParamArray Points As Point3d()) As T
        Dim j As New Joint
        j.WriteToDb()
        Dim rule As New T With {.JointId = j.GetObjectId()}
        rule.Query(New ScriptedUI(Selection, Points))
        Return rule
    End Function

    ''' <summary>Saves the rule, lets Edit change the saved values, and loads them on a fresh
    ''' instance on the same joint.</summary>
    Friend Function Reload(Of T As {IRule, New})(Rule As T, Optional Edit As Action(Of Filer) = Nothing) As T
        Dim f As New Filer
        Rule.Save(f)
        If Edit IsNot Nothing Then Edit(f)
        Dim fresh As New T With {.JointId = Rule.JointId}
        fresh.Load(f)
        Return fresh
    End Function

    ''' <summary>Two aligned beams along X, then one along Y (310UB: gauge 90, top of steel 152).</summary>
    Friend Function RunWithTurn() As List(Of FilerObject)
        Return Beams(P(0, 0, 0), P(3000, 0, 0), P(3000, 0, 0), P(6000, 0, 0), P(6000, 0, 0), P(6000, 4000, 0))
    End Function

    ''' <summary>The rule placed on RunWithTurn from its start to its end.</summary>
    Friend Function Placed(Of T As {IRule, New})() As T
        Return Place(Of T)(RunWithTurn(), P(0, 0, 0), P(6000, 4000, 0))
    End Function

    ''' <summary>The rule Placed, its saved values edited and loaded when Edit is given, and
    ''' built.</summary>
    Friend Function Built(Of T As {IRule, New})(Optional Edit As Action(Of Filer) = Nothing) As T
        Dim rule = Placed(Of T)()
        If Edit IsNot Nothing Then rule = Reload(rule, Edit)
        rule.CreateObjects()
        Return rule
    End Function

    Friend Function PostPoints(Seg As HandRail_linear_SegmentData) As List(Of Point3d)
        Return Enumerable.Range(0, Seg.PostCount).Select(Function(i) Seg(i).PostPoint(0)).ToList()
    End Function

    Friend Function JointOf(Rule As IRule) As Joint
        Return DirectCast(DatabaseManager.Open(Rule.JointId), Joint)
    End Function
End Module

Friend Module Made
    ''' <summary>The objects of kind T the rule handed to its joint, with the role given.</summary>
    Friend Function Made(Of T As FilerObject)(Rule As IRule, Optional Role As String = Nothing) As List(Of T)
        Return JointOf(Rule).CreatedObjects.Select(Function(c) c.CreatedObject).OfType(Of T)().Where(Function(o) Role Is Nothing OrElse o.Role = Role).ToList()
    End Function

    ''' <summary>What the drawing's block of that name holds.</summary>
    Friend Function BlockContents(Name As String) As List(Of Autodesk.AutoCAD.DatabaseServices.DBObject)
        Dim table = DirectCast(DocumentManager.GetCurrentDocument().Drawing.AcadDatabase.BlockTableId.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockTable)
        Dim block = DirectCast(table(Name).GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead), Autodesk.AutoCAD.DatabaseServices.BlockTableRecord)
        Return block.Select(Function(id) id.GetObject(Autodesk.AutoCAD.DatabaseServices.OpenMode.ForRead)).ToList()
    End Function

    Friend Sub AssertPoints(Expected As Point3d(), Actual As IEnumerable(Of Point3d))
        Assert.Equal(String.Join(" ", Expected.Select(Function(pt) pt.ToString())), String.Join(" ", Actual.Select(Function(pt) pt.ToString())))
    End Sub
End Module
