' Stand-in for the Advance Steel geometry API (Autodesk.AdvanceSteel.Geometry): real 3D math on
' classes, written for this plug-in's callers. Not Autodesk code.
Namespace Autodesk.AdvanceSteel.Geometry

    Public Class Tol
        Public EqualPoint As Double
        Public EqualVector As Double
        Public Sub New(EqualPoint As Double, EqualVector As Double)
            Me.EqualPoint = EqualPoint
            Me.EqualVector = EqualVector
        End Sub
    End Class

    Public Class Point3d
        Public x, y, z As Double
        Public Sub New()
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            Me.x = x : Me.y = y : Me.z = z
        End Sub
        Public Sub New(Other As Point3d)
            Me.New(Other.x, Other.y, Other.z)
        End Sub
        Public Shared ReadOnly Property kOrigin As Point3d
            Get
                Return New Point3d
            End Get
        End Property
        Public Function [Set](x As Double, y As Double, z As Double) As Point3d
            Me.x = x : Me.y = y : Me.z = z
            Return Me
        End Function
        ''' <summary>Moves this point by the vector.</summary>
        Public Function Add(v As Vector3d) As Point3d
            x += v.x : y += v.y : z += v.z
            Return Me
        End Function
        Public Function Subtract(p As Point3d) As Vector3d
            Return New Vector3d(x - p.x, y - p.y, z - p.z)
        End Function
        Public Function DistanceTo(p As Point3d) As Double
            Return Subtract(p).GetLength()
        End Function
        Public Function OrthoProject(pl As Plane) As Point3d
            Dim n As Vector3d = pl.Normal.GetNormal()
            Dim d As Double = Subtract(pl.Origin).DotProduct(n)
            Return New Point3d(x - d * n.x, y - d * n.y, z - d * n.z)
        End Function
        Public Function IsEqualTo(p As Point3d, Optional Tolerance As Double = 0.000001) As Boolean
            Return DistanceTo(p) <= Tolerance
        End Function
        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.x + v.x, p.y + v.y, p.z + v.z)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.IsEqualTo(b)
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.##},{1:0.##},{2:0.##})", x, y, z)
        End Function
    End Class

    Public Class Vector3d
        Public x, y, z As Double
        Public Sub New()
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            Me.x = x : Me.y = y : Me.z = z
        End Sub
        Public Sub New(Other As Vector3d)
            Me.New(Other.x, Other.y, Other.z)
        End Sub
        Public Shared ReadOnly Property kXAxis As Vector3d
            Get
                Return New Vector3d(1, 0, 0)
            End Get
        End Property
        Public Shared ReadOnly Property kYAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property
        Public Shared ReadOnly Property kZAxis As Vector3d
            Get
                Return New Vector3d(0, 0, 1)
            End Get
        End Property
        Public Function GetLength() As Double
            Return Math.Sqrt(x * x + y * y + z * z)
        End Function
        Public Function IsZeroLength() As Boolean
            Return GetLength() < 0.000000001
        End Function
        ''' <summary>Makes this vector unit length (a zero vector stays zero) and returns it.</summary>
        Public Function Normalize() As Vector3d
            Dim l As Double = GetLength()
            If l > 0 Then x /= l : y /= l : z /= l
            Return Me
        End Function
        Public Function GetNormal() As Vector3d
            Return New Vector3d(Me).Normalize()
        End Function
        ''' <summary>Reverses this vector and returns it.</summary>
        Public Function Negate() As Vector3d
            x = -x : y = -y : z = -z
            Return Me
        End Function
        Public Function DotProduct(v As Vector3d) As Double
            Return x * v.x + y * v.y + z * v.z
        End Function
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(y * v.z - z * v.y, z * v.x - x * v.z, x * v.y - y * v.x)
        End Function
        Public Function GetAngleTo(v As Vector3d) As Double
            Dim l As Double = GetLength() * v.GetLength()
            If l = 0 Then Return 0
            Return Math.Acos(Math.Max(-1, Math.Min(1, DotProduct(v) / l)))
        End Function
        ''' <summary>The angle between this vector and the plane, 0 to pi/2.</summary>
        Public Function GetAngleTo(pl As Plane) As Double
            Return Math.Abs(Math.PI / 2 - GetAngleTo(pl.Normal))
        End Function
        Public Function IsParallelTo(v As Vector3d, Optional Tolerance As Tol = Nothing) As Boolean
            If IsZeroLength() OrElse v.IsZeroLength() Then Return False
            Dim t As Double = If(Tolerance Is Nothing, 0.000000001, Tolerance.EqualVector)
            Return GetNormal().CrossProduct(v.GetNormal()).GetLength() <= t
        End Function
        Public Function IsCodirectionalTo(v As Vector3d, Optional Tolerance As Tol = Nothing) As Boolean
            Return IsParallelTo(v, Tolerance) AndAlso DotProduct(v) > 0
        End Function
        Public Function IsPerpendicularTo(v As Vector3d, Optional Tolerance As Tol = Nothing) As Boolean
            If IsZeroLength() OrElse v.IsZeroLength() Then Return False
            Dim t As Double = If(Tolerance Is Nothing, 0.000000001, Tolerance.EqualVector)
            Return Math.Abs(GetNormal().DotProduct(v.GetNormal())) <= t
        End Function
        ''' <summary>Scales the vector in place (the compound *= operator, called by name).</summary>
        Public Shared Operator *(v As Vector3d, d As Double) As Vector3d
            Return New Vector3d(v.x * d, v.y * d, v.z * d)
        End Operator
        Public Shared Operator *(d As Double, v As Vector3d) As Vector3d
            Return v * d
        End Operator
        Public Shared Operator -(v As Vector3d) As Vector3d
            Return New Vector3d(-v.x, -v.y, -v.z)
        End Operator
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.x + b.x, a.y + b.y, a.z + b.z)
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.###},{1:0.###},{2:0.###})", x, y, z)
        End Function
    End Class

    ''' <summary>A coordinate system: an origin and three axes.</summary>
    Public Class Matrix3d
        Private m_Origin As New Point3d
        Private m_X As Vector3d = Vector3d.kXAxis
        Private m_Y As Vector3d = Vector3d.kYAxis
        Private m_Z As Vector3d = Vector3d.kZAxis
        Public Shared ReadOnly Property kIdentity As Matrix3d
            Get
                Return New Matrix3d
            End Get
        End Property
        Public Function SetCoordSystem(Origin As Point3d, XAxis As Vector3d, YAxis As Vector3d, ZAxis As Vector3d) As Matrix3d
            m_Origin = New Point3d(Origin)
            m_X = New Vector3d(XAxis) : m_Y = New Vector3d(YAxis) : m_Z = New Vector3d(ZAxis)
            Return Me
        End Function
        Public Sub GetCoordSystem(ByRef Origin As Point3d, ByRef XAxis As Vector3d, ByRef YAxis As Vector3d, ByRef ZAxis As Vector3d)
            Origin = New Point3d(m_Origin)
            XAxis = New Vector3d(m_X) : YAxis = New Vector3d(m_Y) : ZAxis = New Vector3d(m_Z)
        End Sub
    End Class

    Public Class Matrix2d
    End Class

    Public Class Plane
        Private m_Origin As Point3d
        Private m_Normal As Vector3d
        Public Sub New(Origin As Point3d, Normal As Vector3d)
            m_Origin = New Point3d(Origin)
            m_Normal = New Vector3d(Normal)
        End Sub
        Public Shared ReadOnly Property kXYPlane As Plane
            Get
                Return New Plane(New Point3d, Vector3d.kZAxis)
            End Get
        End Property
        Public ReadOnly Property Origin As Point3d
            Get
                Return New Point3d(m_Origin)
            End Get
        End Property
        Public ReadOnly Property Normal As Vector3d
            Get
                Return New Vector3d(m_Normal)
            End Get
        End Property
        Public Function IsParallel(Other As Plane, Tolerance As Tol) As Boolean
            Return m_Normal.IsParallelTo(Other.Normal, Tolerance)
        End Function
        ''' <summary>Crosses the infinite line through the Line3d's points; a parallel line leaves
        ''' Result untouched and gives False.</summary>
        Public Function IntersectWith(Line As Line3d, ByRef Result As Point3d, Tolerance As Tol) As Boolean
            Dim d As Vector3d = Line.EndPoint.Subtract(Line.StartPoint)
            Dim denom As Double = m_Normal.GetNormal().DotProduct(d.GetNormal())
            If d.IsZeroLength() OrElse Math.Abs(denom) < 0.000000001 Then Return False
            Dim t As Double = m_Normal.DotProduct(m_Origin.Subtract(Line.StartPoint)) / m_Normal.DotProduct(d)
            Result = Line.StartPoint + d * t
            Return True
        End Function
    End Class

    Public Class Line3d
        Public StartPoint As New Point3d
        Public EndPoint As New Point3d
        Public Sub New()
        End Sub
        Public Sub New(StartPoint As Point3d, EndPoint As Point3d)
            [Set](StartPoint, EndPoint)
        End Sub
        Public Sub [Set](StartPoint As Point3d, EndPoint As Point3d)
            Me.StartPoint = New Point3d(StartPoint)
            Me.EndPoint = New Point3d(EndPoint)
        End Sub
    End Class

    ''' <summary>A bounded segment.</summary>
    Public Class LineSeg3d
        Inherits Line3d
        Public Sub New(StartPoint As Point3d, EndPoint As Point3d)
            MyBase.New(StartPoint, EndPoint)
        End Sub
        Public Function IntersectWith(Other As LineSeg3d, ByRef Points As Point3d(), Tolerance As Tol) As Boolean
            Dim u As Vector3d = EndPoint.Subtract(StartPoint)
            Dim v As Vector3d = Other.EndPoint.Subtract(Other.StartPoint)
            Dim w As Vector3d = StartPoint.Subtract(Other.StartPoint)
            Dim a As Double = u.DotProduct(u), b As Double = u.DotProduct(v), c As Double = v.DotProduct(v)
            Dim d As Double = u.DotProduct(w), e As Double = v.DotProduct(w)
            Dim den As Double = a * c - b * b
            If a = 0 OrElse c = 0 OrElse den <= 0.000000001 * a * c Then Return False
            Dim s As Double = (b * e - c * d) / den
            Dim t As Double = (a * e - b * d) / den
            If s < 0 OrElse s > 1 OrElse t < 0 OrElse t > 1 Then Return False
            Dim p As Point3d = StartPoint + u * s
            If p.DistanceTo(Other.StartPoint + v * t) > Tolerance.EqualPoint Then Return False
            Points = {p}
            Return True
        End Function
    End Class

    Public Class Extents3d
        Public MinPoint As Point3d
        Public MaxPoint As Point3d
    End Class

    ''' <summary>Bend data of one polyline vertex: an arc of Radius about Center in the plane of
    ''' Normal.</summary>
    Public Class VertexInfo
        Public Radius As Double
        Public Center As Point3d
        Public Normal As Vector3d
        Public Sub New()
        End Sub
        Public Sub New(Radius As Double, Center As Point3d, Normal As Vector3d)
            Me.Radius = Radius : Me.Center = Center : Me.Normal = Normal
        End Sub
        Public Sub [Set](Center As Point3d, Normal As Vector3d, Radius As Double, Tolerance As Double)
            Me.Radius = Radius : Me.Center = Center : Me.Normal = Normal
        End Sub
    End Class

    Public Class Polyline3d
        Public ReadOnly Vertices As Point3d()
        Public ReadOnly VertexInfos As VertexInfo()
        Public ReadOnly IsClosed As Boolean
        Public Sub New(Vertices As Point3d(), VertexInfos As VertexInfo(), IsClosed As Boolean, CheckVertices As Boolean)
            Me.Vertices = Vertices.Select(Function(p) New Point3d(p)).ToArray
            Me.VertexInfos = VertexInfos
            Me.IsClosed = IsClosed
        End Sub
        ''' <summary>
        ''' Sums the straight segments between consecutive vertices only, so the closing segment of
        ''' a closed polyline and the arcs in VertexInfos add nothing, where a real polyline's
        ''' length includes both.
        ''' </summary>
        Public Function GetLength() As Double
            Dim l As Double = 0
            For i As Integer = 1 To Vertices.Length - 1
                l += Vertices(i).DistanceTo(Vertices(i - 1))
            Next
            Return l
        End Function
    End Class

End Namespace
