' Stand-in for Advance Steel's model objects (Modelling, Connection, Contours, Arrangement, Modeler)
' as this plug-in calls them: objects keep what is set on them, and a beam's body is its profile's
' bounding box swept along its system line. Not Autodesk code.
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.Contours
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Profiles

Namespace Autodesk.AdvanceSteel.Modeler
    Public Class BodyContext
        Public Enum eBodyContext
            kNormal = 0
            kDetailed = 1
        End Enum
    End Class

    ''' <summary>A box body: Size along X (from Origin), Y and Z (both centred on Origin).</summary>
    Public Class Body
        Private ReadOnly m_CS As Matrix3d
        Private ReadOnly m_Size As Double()
        Public Sub New(CS As Matrix3d, Length As Double, Width As Double, Height As Double)
            m_CS = CS
            m_Size = {Length, Width, Height}
        End Sub
        ''' <summary>Every point where the segment between the line's points crosses the box's
        ''' surface.</summary>
        Public Function IntersectWith(Line As Line3d, ByRef HitPoints As Point3d()) As Boolean
            Dim o As New Point3d, ax(2) As Vector3d
            m_CS.GetCoordSystem(o, ax(0), ax(1), ax(2))
            Dim d As Vector3d = Line.EndPoint.Subtract(Line.StartPoint)
            Dim rel As Vector3d = Line.StartPoint.Subtract(o)
            Dim tMin As Double = Double.NegativeInfinity, tMax As Double = Double.PositiveInfinity
            For i As Integer = 0 To 2
                Dim lo As Double = If(i = 0, 0, -m_Size(i) / 2), hi As Double = If(i = 0, m_Size(i), m_Size(i) / 2)
                Dim p As Double = rel.DotProduct(ax(i)), v As Double = d.DotProduct(ax(i))
                If Math.Abs(v) < 0.000000001 Then
                    If p < lo OrElse p > hi Then tMin = 1 : tMax = 0
                Else
                    Dim t1 As Double = (lo - p) / v, t2 As Double = (hi - p) / v
                    tMin = Math.Max(tMin, Math.Min(t1, t2))
                    tMax = Math.Min(tMax, Math.Max(t1, t2))
                End If
            Next
            Dim hits As New List(Of Point3d)
            If tMin <= tMax Then
                For Each t As Double In {tMin, tMax}
                    If t >= 0 AndAlso t <= 1 AndAlso Not hits.Any(Function(h) h = Line.StartPoint + d * t) Then hits.Add(Line.StartPoint + d * t)
                Next
            End If
            HitPoints = hits.ToArray()
            Return hits.Count > 0
        End Function
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.Contours
    Public Class Hole
        Public Enum eHoleType
            kRound = 0
            kNormal = 1
            kSlotted = 2
        End Enum
        Public Enum eSlottedHoleOrientation
            kXPos = 0
            kVertical = 1
        End Enum
        Public ReadOnly Diameter As Double
        Public Sub New(Diameter As Double)
            Me.Diameter = Diameter
        End Sub
    End Class

    Public Class SlottedHole
        Inherits Hole
        Public Enum eDirection
            kXAxis = 0
            kYAxis = 1
        End Enum
        Public ReadOnly SlotLength As Double
        Public ReadOnly Direction As eDirection
        Public Sub New(Diameter As Double, SlotLength As Double, Direction As eDirection)
            MyBase.New(Diameter)
            Me.SlotLength = SlotLength
            Me.Direction = Direction
        End Sub
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.Arrangement
    Public Class RectangularArranger
        Public ReadOnly Dx, Dy As Double
        Public ReadOnly Nx, Ny As Integer
        ''' <summary>
        ''' The CS argument is dropped, so this arranger keeps only the spacings and counts, with no
        ''' placement of its own. In Advance Steel the arranger's coordinate system positions the
        ''' hole grid.
        ''' </summary>
        Public Sub New(CS As Matrix2d, Dx As Double, Dy As Double, Nx As Integer, Ny As Integer)
            Me.Dx = Dx : Me.Dy = Dy : Me.Nx = Nx : Me.Ny = Ny
        End Sub
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.Connection
    ''' <summary>A group of holes in a plate.</summary>
    Public Class ConnectionHolePlate
        Inherits FilerObject
        Public ReadOnly Plate As Modelling.Plate
        Public Property CS As Matrix3d
        Public Property Arranger As Arrangement.RectangularArranger
        Public Property Hole As Hole
        Public Sub New(Plate As Modelling.Plate, CS As Matrix3d)
            Me.Plate = Plate
            Me.CS = CS
        End Sub
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.Modelling
    Public Class ConstructionElement
        Inherits FilerObject
        Public Overridable ReadOnly Property CenterPoint As Point3d
            Get
                Return New Point3d
            End Get
        End Property
        Public Overridable ReadOnly Property GeomExtents As Extents3d
            Get
                Return New Extents3d With {.MinPoint = CenterPoint, .MaxPoint = CenterPoint}
            End Get
        End Property
    End Class

    Public Class AtomicElement
        Inherits ConstructionElement
        Public Enum eAssemblyLocation
            kUnknownLocation = 0
            kInShop = 1
            kOnSite = 2
            kSiteDrill = 3
        End Enum
        Public Property Material As String
        Public Property MainPartUsedForNumbering As Boolean = True
        Public Property SinglePartUsedForNumbering As Boolean = True
        Public Property MainPartUsedForBOM As Boolean = True
        Public Property SinglePartUsedForBOM As Boolean = True
        Public Property ReprMode As Integer
        Public ReadOnly Features As New List(Of FilerObject)
        Protected Overrides ReadOnly Property Kinds As eObjectType()
            Get
                Return {eObjectType.kAtomicElement}
            End Get
        End Property
        ''' <summary>Keeps the feature and gives it an id beside this object.</summary>
        Public Sub AddFeature(Feature As FilerObject)
            Features.Add(Feature)
            AutoCAD.DatabaseServices.Registry.Add(Feature, Database)
        End Sub
    End Class

    Public MustInherit Class Beam
        Inherits AtomicElement
        Public Enum eEnd
            kStart = 0
            kEnd = 1
        End Enum
        Public Enum eRefAxis
            kUpperLeft = 0
            kMidMid = 9
        End Enum
        Public ReadOnly ProfileName As String
        Public Property RefAxis As eRefAxis
        Protected ReadOnly m_RefVector As Vector3d
        Protected Sub New(ProfileName As String, RefVector As Vector3d)
            Me.ProfileName = ProfileName
            m_RefVector = New Vector3d(RefVector)
        End Sub
        Public MustOverride Function GetPointAtStart() As Point3d
        Public MustOverride Function GetPointAtEnd() As Point3d
        Protected Overridable Function GetLength() As Double
            Return GetPointAtStart().DistanceTo(GetPointAtEnd())
        End Function
        Protected Overrides ReadOnly Property Kinds As eObjectType()
            Get
                Return {eObjectType.kAtomicElement, eObjectType.kBeam}
            End Get
        End Property
        Public Function GetProfType() As ProfileType
            Return ProfilesManager.GetProfileType(New ProfileName(ProfileName))
        End Function
        ''' <summary>Weight in tonnes from the profile's weight per metre.</summary>
        Public Function GetStandardWeight(WeightType As Integer) As Double
            Return GetProfType().WeightPerMetre * GetLength() / 1000000.0
        End Function
        ''' <summary>Axes: X along the system line, Z the section height (the reference vector made
        ''' square to X), Y = Z x X; origin at the start.</summary>
        Private Function GetAxes() As Matrix3d
            Dim x As Vector3d = GetPointAtEnd().Subtract(GetPointAtStart()).GetNormal()
            Dim z As Vector3d = m_RefVector + x * -m_RefVector.DotProduct(x)
            If z.IsZeroLength() Then z = x.CrossProduct(If(x.IsParallelTo(Vector3d.kXAxis), Vector3d.kYAxis, Vector3d.kXAxis))
            z.Normalize()
            Return New Matrix3d().SetCoordSystem(GetPointAtStart(), x, z.CrossProduct(x), z)
        End Function
        Public ReadOnly Property CS As Matrix3d
            Get
                Dim o As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
                GetAxes().GetCoordSystem(o, x, y, z)
                Return New Matrix3d().SetCoordSystem(CenterPoint, x, y, z)
            End Get
        End Property
        Public Overrides ReadOnly Property CenterPoint As Point3d
            Get
                Return GetPointAtStart() + GetPointAtEnd().Subtract(GetPointAtStart()) * 0.5
            End Get
        End Property
        Public Function GetModeler(Context As Modeler.BodyContext.eBodyContext) As Modeler.Body
            Dim dstv As ProfileDSTVValues = GetProfType().GetDSTVValues()
            Return New Modeler.Body(GetAxes(), GetLength(), dstv.B1, dstv.H1)
        End Function
        Public Overrides ReadOnly Property GeomExtents As Extents3d
            Get
                Dim dstv As ProfileDSTVValues = GetProfType().GetDSTVValues()
                Dim o As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
                GetAxes().GetCoordSystem(o, x, y, z)
                Dim pts As New List(Of Point3d)
                For Each p As Point3d In {GetPointAtStart(), GetPointAtEnd()}
                    For Each sy As Integer In {-1, 1}
                        For Each sz As Integer In {-1, 1}
                            pts.Add(p + y * (sy * dstv.B1 / 2) + z * (sz * dstv.H1 / 2))
                        Next
                    Next
                Next
                Return New Extents3d With {.MinPoint = New Point3d(pts.Min(Function(p) p.x), pts.Min(Function(p) p.y), pts.Min(Function(p) p.z)),
                                           .MaxPoint = New Point3d(pts.Max(Function(p) p.x), pts.Max(Function(p) p.y), pts.Max(Function(p) p.z))}
            End Get
        End Property
    End Class

    Public Class StraightBeam
        Inherits Beam
        Private ReadOnly m_Start, m_End As Point3d
        Public Sub New(ProfileName As String, StartPoint As Point3d, EndPoint As Point3d, RefVector As Vector3d)
            MyBase.New(ProfileName, RefVector)
            m_Start = New Point3d(StartPoint)
            m_End = New Point3d(EndPoint)
        End Sub
        Public Overrides Function GetPointAtStart() As Point3d
            Return New Point3d(m_Start)
        End Function
        Public Overrides Function GetPointAtEnd() As Point3d
            Return New Point3d(m_End)
        End Function
        Protected Overrides ReadOnly Property Kinds As eObjectType()
            Get
                Return {eObjectType.kAtomicElement, eObjectType.kBeam, eObjectType.kStraightBeam}
            End Get
        End Property
    End Class

    Public Class BentBeam
        Inherits StraightBeam
        Public Sub New(ProfileName As String, StartPoint As Point3d, EndPoint As Point3d, RefVector As Vector3d)
            MyBase.New(ProfileName, StartPoint, EndPoint, RefVector)
        End Sub
        Protected Overrides ReadOnly Property Kinds As eObjectType()
            Get
                Return {eObjectType.kAtomicElement, eObjectType.kBeam, eObjectType.kBentBeam}
            End Get
        End Property
    End Class

    ''' <summary>A beam along a polyline.</summary>
    Public Class PolyBeam
        Inherits Beam
        Public ReadOnly Polyline As Polyline3d
        Public Sub New(ProfileName As String, Polyline As Polyline3d, RefVector As Vector3d)
            MyBase.New(ProfileName, RefVector)
            Me.Polyline = Polyline
        End Sub
        Public Overrides Function GetPointAtStart() As Point3d
            Return New Point3d(Polyline.Vertices.First)
        End Function
        Public Overrides Function GetPointAtEnd() As Point3d
            Return New Point3d(Polyline.Vertices.Last)
        End Function
        Protected Overrides Function GetLength() As Double
            Return Polyline.GetLength()
        End Function
        Protected Overrides ReadOnly Property Kinds As eObjectType()
            Get
                Return {eObjectType.kAtomicElement, eObjectType.kBeam, eObjectType.kSubElementGCADCollectionObject, eObjectType.kPolyBeamDBObject}
            End Get
        End Property
    End Class

    Public Class Plate
        Inherits AtomicElement
        Private ReadOnly m_Plane As Plane
        Private ReadOnly m_IsContour As Boolean
        ''' <summary>The outline, in the definition plane.</summary>
        Public ReadOnly Corners As Point3d()
        Public Property Thickness As Double
        Public Property Portioning As Double
        ''' <summary>A rectangle of Length along the plane's X axis by Width, centred on Center.</summary>
        Public Sub New(DefinitionPlane As Plane, Center As Point3d, Length As Double, Width As Double)
            m_Plane = DefinitionPlane
            Dim o As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
            GetDefinitionPlaneCS().GetCoordSystem(o, x, y, z)
            Dim c As Point3d = Center.OrthoProject(DefinitionPlane)
            Corners = {c + x * (Length / 2) + y * (Width / 2), c + x * (-Length / 2) + y * (Width / 2),
                       c + x * (-Length / 2) + y * (-Width / 2), c + x * (Length / 2) + y * (-Width / 2)}
        End Sub
        ''' <summary>A contour plate through the given corners.</summary>
        Public Sub New(DefinitionPlane As Plane, Corners As Point3d(), Thickness As Double)
            m_Plane = DefinitionPlane
            Me.Corners = Corners.Select(Function(p) p.OrthoProject(DefinitionPlane)).ToArray
            Me.Thickness = Thickness
            m_IsContour = True
        End Sub
        ''' <summary>Origin on the plane, Z its normal, X the world X (or Y) made square to Z.</summary>
        Public Function GetDefinitionPlaneCS() As Matrix3d
            Dim z As Vector3d = m_Plane.Normal.GetNormal()
            Dim r As Vector3d = If(z.IsParallelTo(Vector3d.kXAxis), Vector3d.kYAxis, Vector3d.kXAxis)
            Dim x As Vector3d = (r + z * -r.DotProduct(z)).Normalize()
            Return New Matrix3d().SetCoordSystem(m_Plane.Origin, x, z.CrossProduct(x), z)
        End Function
        Public Overrides ReadOnly Property CenterPoint As Point3d
            Get
                Return New Point3d(Corners.Average(Function(p) p.x), Corners.Average(Function(p) p.y), Corners.Average(Function(p) p.z))
            End Get
        End Property
        Protected Overrides ReadOnly Property Kinds As eObjectType()
            Get
                Return If(m_IsContour, {eObjectType.kAtomicElement, eObjectType.kPlate, eObjectType.kContourPlate}, {eObjectType.kAtomicElement, eObjectType.kPlate})
            End Get
        End Property
    End Class

    ''' <summary>An insert of a block of the drawing, placed by its coordinate system.</summary>
    Public Class SpecialPart
        Inherits AtomicElement
        Public ReadOnly CS As Matrix3d
        Public Property BlockName As String
        Public Property ItemNumber As String
        Public Property Scale As Double
        Public Property Weight As Double
        Public Sub New(CS As Matrix3d)
            Me.CS = CS
        End Sub
        ''' <summary>Uses an existing block of the drawing.</summary>
        Public Sub SetBlock(BlockId As CADLink.Database.ObjectId, Scale As Double)
            BlockName = DirectCast(AutoCAD.DatabaseServices.Registry.Find(BlockId.Handle), AutoCAD.DatabaseServices.BlockTableRecord).Name
            Me.Scale = Scale
        End Sub
        ''' <summary>Makes a block of that name in the drawing from what the other database's model
        ''' space holds, or reuses the drawing's block of that name.</summary>
        Public Sub SetFrom(Source As DocumentManagement.OpenDatabase, BlockName As String, ReplaceExisting As Boolean, Scale As Integer)
            Dim drawing As AutoCAD.DatabaseServices.Database = DocumentManagement.DocumentManager.GetCurrentDocument().Drawing.AcadDatabase
            Dim table As AutoCAD.DatabaseServices.BlockTable = drawing.BlockTableId.GetObject(AutoCAD.DatabaseServices.OpenMode.ForWrite)
            If Not table.Has(BlockName) Then
                Dim rec As New AutoCAD.DatabaseServices.BlockTableRecord With {.Name = BlockName}
                table.Add(rec)
                rec.AssumeOwnershipOf(Source.Database.AcadDatabase.ModelSpace.ToList())
            End If
            Me.BlockName = BlockName
            Me.Scale = Scale
        End Sub
        Public Overrides ReadOnly Property CenterPoint As Point3d
            Get
                Dim o As New Point3d, x As New Vector3d, y As New Vector3d, z As New Vector3d
                CS.GetCoordSystem(o, x, y, z)
                Return o
            End Get
        End Property
    End Class

    Public Class UserDefinedPoint
        Inherits FilerObject
        Public ReadOnly Property Point As Point3d
        Public Sub New(Point As Point3d)
            Me.Point = New Point3d(Point)
        End Sub
    End Class

    Public Class WeldPattern
        Public Enum eSeamPosition
            kUpperSeam = 0
            kLowerSeam = 1
        End Enum
    End Class

    Public Class WeldPoint
        Inherits FilerObject
        Public ReadOnly Point As Point3d
        Public Property Thickness As Double
        Public WeldType As Integer
        Public ReadOnly ConnectedObjects As New List(Of FilerObject)
        ''' <summary>
        ''' XAxis and YAxis are dropped, so this weld point keeps only its position and no
        ''' orientation. In Advance Steel these vectors orient the weld point.
        ''' </summary>
        Public Sub New(Point As Point3d, XAxis As Vector3d, YAxis As Vector3d)
            Me.Point = New Point3d(Point)
        End Sub
        ''' <summary>
        ''' The seam position is ignored, so the upper and lower seams share the one WeldType here.
        ''' In Advance Steel each seam position carries its own weld type.
        ''' </summary>
        Public Sub SetWeldType(Seam As WeldPattern.eSeamPosition, WeldType As Integer)
            Me.WeldType = WeldType
        End Sub
        ''' <summary>
        ''' Location is ignored, and the objects are only appended to the list; no joining takes
        ''' place in a model. Calling this twice with the same object lists that object twice.
        ''' </summary>
        Public Sub Connect(Objects As FilerObject(), Location As AtomicElement.eAssemblyLocation)
            ConnectedObjects.AddRange(Objects)
        End Sub
    End Class

    Public Class HoleDefinition
        Public Property ChangedByUser As Integer
        Public Property ConnElemIndex As Integer
        Public Property HoleType As Hole.eHoleType
        Public Property HoleDiameter As Double
        Public Property Direction As Hole.eSlottedHoleOrientation
        Public Property HoleTolerance As Double
    End Class

    ''' <summary>A bolt group; keeps the elements it connects and one hole definition each.</summary>
    Public Class InfinitMidScrewBoltPattern
        Inherits FilerObject
        Public ReadOnly Point As Point3d
        Public Property Nx As Integer
        Public Property Ny As Integer
        Public Property Dx As Double
        Public Property Dy As Double
        Public Property Standard As String
        Public Property BoltAssembly As String
        Public Property Grade As String
        Public Property ScrewDiameter As Double
        Public Property HoleTolerance As Double
        Public Property AssemblyLocation As AtomicElement.eAssemblyLocation
        Public ReadOnly ConnectedObjects As New List(Of FilerObject)
        Private ReadOnly m_Holes As New List(Of HoleDefinition)
        ''' <summary>
        ''' XAxis and YAxis are dropped, so this bolt group has no orientation. In Advance Steel
        ''' they set the pattern's coordinate system, along which Dx and Dy run.
        ''' </summary>
        Public Sub New(Point As Point3d, XAxis As Vector3d, YAxis As Vector3d)
            Me.Point = New Point3d(Point)
        End Sub
        ''' <summary>
        ''' One hole definition is taken per object at the time of the call, using the ScrewDiameter
        ''' and HoleTolerance values then set. Setting those properties afterwards leaves the
        ''' existing definitions unchanged here.
        ''' </summary>
        Public Sub Connect(Objects As FilerObject(), Location As AtomicElement.eAssemblyLocation)
            ConnectedObjects.AddRange(Objects)
            For Each o As FilerObject In Objects
                m_Holes.Add(New HoleDefinition With {.HoleType = Hole.eHoleType.kRound, .HoleDiameter = ScrewDiameter, .HoleTolerance = HoleTolerance})
            Next
            AssemblyLocation = Location
        End Sub
        Public Sub GetConnectedElements(ByRef Ids As IEnumerable(Of CADLink.Database.ObjectId), Side As Integer)
            Ids = ConnectedObjects.Select(Function(o) o.GetObjectId()).ToList()
        End Sub
        Public Function GetHoleDefinition(Index As Integer) As HoleDefinition
            Return m_Holes(Index)
        End Function
        Public Sub SetHoleDefinition(Index As Integer, Definition As HoleDefinition)
            m_Holes(Index) = Definition
        End Sub
    End Class

    ''' <summary>Cuts a beam end square to Normal through Point.</summary>
    Public Class BeamShortening
        Inherits FilerObject
        Public Property ReprMode As Integer
        Public Point As Point3d
        Public Normal As Vector3d
        Public [End] As Beam.eEnd
        Public Sub [Set](Point As Point3d, Normal As Vector3d, BeamEnd As Beam.eEnd)
            Me.Point = Point : Me.Normal = Normal : [End] = BeamEnd
        End Sub
    End Class

    ''' <summary>A round notch of Radius at a beam end.</summary>
    Public Class BeamMultiContourNotch
        Inherits FilerObject
        Public Property ReprMode As Integer
        Public ReadOnly Center As Point3d
        Public ReadOnly Radius As Double
        ''' <summary>
        ''' Beam, BeamEnd and both axes are ignored, so the notch keeps only its centre and radius
        ''' and no link to a beam. Only a later AddFeature on the beam lists it there. In Advance
        ''' Steel the beam and end given here fix where the notch is cut.
        ''' </summary>
        Public Sub New(Beam As Beam, BeamEnd As Beam.eEnd, Center As Point3d, XAxis As Vector3d, YAxis As Vector3d, Radius As Double)
            Me.Center = New Point3d(Center)
            Me.Radius = Radius
        End Sub
    End Class

    ' Types the plug-in names only in its signatures.
    Public Class AnchorPattern
        Inherits FilerObject
    End Class
    Public Class PlateFeatVertFillet
        Inherits FilerObject
    End Class
    Public Class FoldedPlate
        Inherits AtomicElement
    End Class
    Public Class PlateFold
        Inherits FilerObject
    End Class
    Public Class PlateFoldRelation
        Inherits FilerObject
    End Class
End Namespace
