' Stand-in for the AutoCAD .NET API (geometry, database, documents, editor) as this plug-in calls
' it: one drawing with a block table, model space and named blocks. Solids are recorded, not
' computed. Not Autodesk code.
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(X As Double, Y As Double, Z As Double)
            Me.X = X : Me.Y = Y : Me.Z = Z
        End Sub
        Public Function GetAsVector() As Vector3d
            Return New Vector3d(X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(X As Double, Y As Double, Z As Double)
            Me.X = X : Me.Y = Y : Me.Z = Z
        End Sub
        Public Shared ReadOnly Property YAxis As Vector3d
            Get
                Return New Vector3d(0, 1, 0)
            End Get
        End Property
    End Structure

    ''' <summary>An affine transform: rows of a 3 x 4 matrix.</summary>
    Public Structure Matrix3d
        Private m As Double(,)
        Private Shared Function Make(values As Double(,)) As Matrix3d
            Dim r As New Matrix3d
            r.m = values
            Return r
        End Function
        Private ReadOnly Property Values As Double(,)
            Get
                Return If(m, New Double(,) {{1, 0, 0, 0}, {0, 1, 0, 0}, {0, 0, 1, 0}})
            End Get
        End Property
        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return Make(New Double(,) {{1, 0, 0, v.X}, {0, 1, 0, v.Y}, {0, 0, 1, v.Z}})
        End Function
        ''' <summary>Rotation by Angle about the axis through Center.</summary>
        Public Shared Function Rotation(Angle As Double, Axis As Vector3d, Center As Point3d) As Matrix3d
            Dim l As Double = Math.Sqrt(Axis.X ^ 2 + Axis.Y ^ 2 + Axis.Z ^ 2)
            Dim ux As Double = Axis.X / l, uy As Double = Axis.Y / l, uz As Double = Axis.Z / l
            Dim c As Double = Math.Cos(Angle), s As Double = Math.Sin(Angle), t As Double = 1 - c
            Dim r As Double(,) = {{t * ux * ux + c, t * ux * uy - s * uz, t * ux * uz + s * uy, 0},
                                  {t * ux * uy + s * uz, t * uy * uy + c, t * uy * uz - s * ux, 0},
                                  {t * ux * uz - s * uy, t * uy * uz + s * ux, t * uz * uz + c, 0}}
            For i As Integer = 0 To 2
                r(i, 3) = If(i = 0, Center.X, If(i = 1, Center.Y, Center.Z)) - (r(i, 0) * Center.X + r(i, 1) * Center.Y + r(i, 2) * Center.Z)
            Next
            Return Make(r)
        End Function
        ''' <summary>This transform applied after Other.</summary>
        Public Function PostMultiplyBy(Other As Matrix3d) As Matrix3d
            Dim a As Double(,) = Values, b As Double(,) = Other.Values
            Dim r(2, 3) As Double
            For i As Integer = 0 To 2
                For j As Integer = 0 To 3
                    r(i, j) = a(i, 0) * b(0, j) + a(i, 1) * b(1, j) + a(i, 2) * b(2, j) + If(j = 3, a(i, 3), 0)
                Next
            Next
            Return Make(r)
        End Function
        Public Function Apply(p As Point3d) As Point3d
            Dim a As Double(,) = Values
            Return New Point3d(a(0, 0) * p.X + a(0, 1) * p.Y + a(0, 2) * p.Z + a(0, 3),
                               a(1, 0) * p.X + a(1, 1) * p.Y + a(1, 2) * p.Z + a(1, 3),
                               a(2, 0) * p.X + a(2, 1) * p.Y + a(2, 2) * p.Z + a(2, 3))
        End Function
    End Structure
End Namespace

Namespace Autodesk.AutoCAD.Colors
    Public Enum ColorMethod
        ByColor = 195
    End Enum
    Public Class Color
        Public ReadOnly ColorIndex As Short
        Private Sub New(Index As Short)
            ColorIndex = Index
        End Sub
        ''' <summary>
        ''' Method is ignored and only the index is kept; an AutoCAD Color keeps the method as well.
        ''' </summary>
        Public Shared Function FromColorIndex(Method As ColorMethod, Index As Short) As Color
            Return New Color(Index)
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Runtime
    Public Class RXClass
        Public ReadOnly DxfName As String
        Public Sub New(DxfName As String)
            Me.DxfName = DxfName
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum
    Public Enum UnitsValue
        Undefined = 0
        Millimeters = 4
    End Enum
    Public Enum BlockScaling
        Any = 0
        Uniform = 1
    End Enum
    Public Enum BooleanOperationType
        BoolUnite = 0
        BoolIntersect = 1
        BoolSubtract = 2
    End Enum

    ''' <summary>Every object of the session by handle; a handle is also its old id pointer.</summary>
    Friend Module Registry
        Friend Objects As New Dictionary(Of Long, DBObject)
        Private m_NextHandle As Long = 1
        Friend Function Add(Obj As DBObject, Owner As Database) As ObjectId
            If Obj.Handle = 0 Then
                Obj.Handle = m_NextHandle
                m_NextHandle += 1
                Objects(Obj.Handle) = Obj
            End If
            Obj.Database = Owner
            Return Obj.ObjectId
        End Function
        Friend Function Find(Handle As Long) As DBObject
            Dim o As DBObject = Nothing
            Objects.TryGetValue(Handle, o)
            Return o
        End Function
    End Module

    Public Structure ObjectId
        Public ReadOnly Handle As Long
        Public Shared ReadOnly Null As New ObjectId(IntPtr.Zero)
        Public Sub New(OldId As IntPtr)
            Handle = OldId.ToInt64()
        End Sub
        Public ReadOnly Property OldId As IntPtr
            Get
                Return New IntPtr(Handle)
            End Get
        End Property
        Public ReadOnly Property OldIdPtr As IntPtr
            Get
                Return New IntPtr(Handle)
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Registry.Find(Handle) IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Dim o As DBObject = Registry.Find(Handle)
                Return o Is Nothing OrElse o.IsErased
            End Get
        End Property
        Public ReadOnly Property ObjectClass As Runtime.RXClass
            Get
                Return New Runtime.RXClass(Registry.Find(Handle).DxfName)
            End Get
        End Property
        ''' <summary>
        ''' Mode is ignored, no transaction is needed and an erased object is still returned;
        ''' AutoCAD opens through the top transaction and refuses an erased object.
        ''' </summary>
        Public Function GetObject(Mode As OpenMode) As DBObject
            Return Registry.Find(Handle)
        End Function
        Public Function Open(Mode As OpenMode) As DBObject
            Return Registry.Find(Handle)
        End Function
        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Handle = b.Handle
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return a.Handle <> b.Handle
        End Operator
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
    End Class

    Public Class DBObject
        Implements IDisposable
        Friend Handle As Long
        Private m_Erased As Boolean
        Public Property Database As Database
        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(New IntPtr(Handle))
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return m_Erased
            End Get
        End Property
        Public Overridable ReadOnly Property DxfName As String
            Get
                Return Me.GetType().Name.ToUpperInvariant()
            End Get
        End Property
        ''' <summary>
        ''' Only sets a flag, whatever the open mode; AutoCAD needs the object open for write.
        ''' </summary>
        Public Sub [Erase]()
            m_Erased = True
        End Sub
        ''' <summary>
        ''' UpgradeOpen, Close and Dispose do nothing here, unlike AutoCAD, where they change or end
        ''' how the object is open.
        ''' </summary>
        Public Sub UpgradeOpen()
        End Sub
        Public Sub Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Entity
        Inherits DBObject
        Public Property Color As Color
        ''' <summary>
        ''' Does nothing here; in AutoCAD it gives the entity the database's current layer, color,
        ''' linetype and other defaults.
        ''' </summary>
        Public Sub SetDatabaseDefaults()
        End Sub
    End Class

    Public Class DBPoint
        Inherits Entity
        Public ReadOnly Position As Point3d
        Public Sub New(Position As Point3d)
            Me.Position = Position
        End Sub
        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "POINT"
            End Get
        End Property
    End Class

    Public Class Line
        Inherits Entity
        Public ReadOnly StartPoint, EndPoint As Point3d
        Public Sub New(StartPoint As Point3d, EndPoint As Point3d)
            Me.StartPoint = StartPoint : Me.EndPoint = EndPoint
        End Sub
    End Class

    Public Class Circle
        Inherits Entity
        Public ReadOnly Center As Point3d
        Public ReadOnly Radius As Double
        ''' <summary>
        ''' Normal is ignored; an AutoCAD circle keeps it as the normal of its plane.
        ''' </summary>
        Public Sub New(Center As Point3d, Normal As Vector3d, Radius As Double)
            Me.Center = Center : Me.Radius = Radius
        End Sub
    End Class

    ''' <summary>A recorded solid: its primitive, sizes, placement and the solids cut from it.</summary>
    Public Class Solid3d
        Inherits Entity
        Public Property RecordHistory As Boolean
        Public Kind As String
        Public Sizes As Double()
        Public Placement As New Matrix3d
        Public ReadOnly Subtracted As New List(Of Solid3d)
        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "3DSOLID"
            End Get
        End Property
        ''' <summary>Where the primitive's own origin lies now.</summary>
        Public ReadOnly Property Position As Point3d
            Get
                Return Placement.Apply(New Point3d(0, 0, 0))
            End Get
        End Property
        Public Sub CreateSphere(Radius As Double)
            Kind = "Sphere" : Sizes = {Radius}
        End Sub
        Public Sub CreateFrustum(Height As Double, XRadius As Double, YRadius As Double, TopXRadius As Double)
            Kind = "Frustum" : Sizes = {Height, XRadius, YRadius, TopXRadius}
        End Sub
        Public Sub CreateBox(XLength As Double, YLength As Double, ZLength As Double)
            Kind = "Box" : Sizes = {XLength, YLength, ZLength}
        End Sub
        Public Sub TransformBy(m As Matrix3d)
            Placement = m.PostMultiplyBy(Placement)
        End Sub
        ''' <summary>
        ''' Only a subtraction is recorded, and Other is left as it was; in AutoCAD every operation
        ''' changes this solid's shape and leaves Other empty.
        ''' </summary>
        Public Sub BooleanOperation(Operation As BooleanOperationType, Other As Solid3d)
            If Operation = BooleanOperationType.BoolSubtract Then Subtracted.Add(Other)
        End Sub
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Public Property Name As String
        Public Property Origin As Point3d
        Public Property Units As UnitsValue
        Public Property BlockScaling As BlockScaling
        Private ReadOnly m_Entities As New List(Of ObjectId)
        Public ReadOnly Property IsLayout As Boolean
            Get
                Return Name = ModelSpace
            End Get
        End Property
        Public Function AppendEntity(Ent As Entity) As ObjectId
            Dim id As ObjectId = Registry.Add(Ent, Database)
            m_Entities.Add(id)
            Return id
        End Function
        ''' <summary>Takes the entities over from whatever record held them.</summary>
        Public Sub AssumeOwnershipOf(Ids As IEnumerable(Of ObjectId))
            For Each r As DBObject In Registry.Objects.Values.ToList()
                If TypeOf r Is BlockTableRecord AndAlso r IsNot Me Then DirectCast(r, BlockTableRecord).m_Entities.RemoveAll(Function(i) Ids.Contains(i))
            Next
            For Each id As ObjectId In Ids
                If Not m_Entities.Contains(id) Then m_Entities.Add(id)
                Registry.Find(id.Handle).Database = Database
            Next
        End Sub
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return m_Entities.Where(Function(i) Not i.IsErased).ToList().GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockTable
        Inherits DBObject
        Private ReadOnly m_Records As New Dictionary(Of String, ObjectId)(StringComparer.OrdinalIgnoreCase)
        Public Function Has(Name As String) As Boolean
            Return m_Records.ContainsKey(Name)
        End Function
        Default Public ReadOnly Property Item(Name As String) As ObjectId
            Get
                Return m_Records(Name)
            End Get
        End Property
        Public Function Add(Record As BlockTableRecord) As ObjectId
            ' Throws ArgumentException here; AutoCAD reports a duplicate record name with its own
            ' runtime exception.
            If Has(Record.Name) Then Throw New ArgumentException("Duplicate block name " & Record.Name)
            Dim id As ObjectId = Registry.Add(Record, Database)
            m_Records(Record.Name) = id
            Return id
        End Function
    End Class

    Public Class Database
        Public Property Insunits As UnitsValue
        Public ReadOnly BlockTableId As ObjectId
        Public ReadOnly TransactionManager As New TransactionManager
        Public Sub New()
            Dim bt As New BlockTable
            BlockTableId = Registry.Add(bt, Me)
            bt.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
        End Sub
        ''' <summary>The model space record of this database.</summary>
        Public ReadOnly Property ModelSpace As BlockTableRecord
            Get
                Return DirectCast(DirectCast(BlockTableId.GetObject(OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForRead), BlockTableRecord)
            End Get
        End Property
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    ''' <summary>Objects are live as soon as they are appended; Abort erases those added to the
    ''' transaction.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly m_Added As New List(Of DBObject)
        Public Function GetObject(Id As ObjectId, Mode As OpenMode) As DBObject
            Return Id.GetObject(Mode)
        End Function
        Public Sub AddNewlyCreatedDBObject(Obj As DBObject, Add As Boolean)
            If Add Then m_Added.Add(Obj)
        End Sub
        Public Sub Commit()
            m_Added.Clear()
        End Sub
        ''' <summary>
        ''' Only erases objects added through AddNewlyCreatedDBObject; an AutoCAD abort also undoes
        ''' changes to every object opened in the transaction.
        ''' </summary>
        Public Sub Abort()
            m_Added.ForEach(Sub(o) o.Erase())
            m_Added.Clear()
        End Sub
        ''' <summary>
        ''' Does nothing, so a transaction disposed without Commit keeps its objects; AutoCAD aborts
        ''' an uncommitted transaction on Dispose.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class HostApplicationServices
        ''' <summary>The database the current document writes to now.</summary>
        Public Shared ReadOnly Property WorkingDatabase As Database
            Get
                Return AdvanceSteel.DocumentManagement.DocumentManager.GetCurrentDocument().CurrentCADDatabase.AcadDatabase
            End Get
        End Property
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Class Editor
        ''' <summary>Writes to standard output.</summary>
        Public Sub WriteMessage(Message As String, ParamArray Args As Object())
            Console.Write(If(Args.Length > 0, String.Format(Message, Args), Message))
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Document
        Public ReadOnly Editor As New EditorInput.Editor
        ''' <summary>The drawing's own database, whatever database is current.</summary>
        Public ReadOnly Property Database As DatabaseServices.Database
            Get
                Return AdvanceSteel.DocumentManagement.DocumentManager.GetCurrentDocument().Drawing.AcadDatabase
            End Get
        End Property
    End Class
    Public Class DocumentCollection
        Public ReadOnly MdiActiveDocument As New Document
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices.Core
    Public Class Application
        Public Shared ReadOnly DocumentManager As New DocumentCollection
    End Class
End Namespace
