' Stand-in for Advance Steel's document and database access (CADLink.Database,
' DocumentManagement, CADAccess) as this plug-in calls it. Not Autodesk code.
Imports Autodesk.AdvanceSteel.CADLink.Database
Imports Autodesk.AdvanceSteel.DocumentManagement

Namespace Autodesk.AdvanceSteel.CADLink.Database
    Public Structure ObjectId
        Public ReadOnly Handle As Long
        Public Sub New(OldId As IntPtr)
            Handle = OldId.ToInt64()
        End Sub
        Public Function AsOldId() As IntPtr
            Return New IntPtr(Handle)
        End Function
        Public Overrides Function ToString() As String
            Return Handle.ToString()
        End Function
    End Structure

    ''' <summary>An Advance Steel database over an AutoCAD one.</summary>
    Public Class Database
        Public ReadOnly AcadDatabase As New AutoCAD.DatabaseServices.Database
        Public Shared Function CreateDatabase(BuildDefaultDrawing As Boolean, NoDocument As Boolean) As Database
            Return New Database
        End Function
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.DocumentManagement
    Public Class OpenDatabase
        Public ReadOnly Database As CADLink.Database.Database
        Friend Sub New(Database As CADLink.Database.Database)
            Me.Database = Database
        End Sub
    End Class

    Public Class Document
        ''' <summary>The drawing itself.</summary>
        Public ReadOnly Drawing As New CADLink.Database.Database
        Public Property CurrentCADDatabase As CADLink.Database.Database
        Public Sub New()
            CurrentCADDatabase = Drawing
        End Sub
        Public Function registerDatabase(Db As CADLink.Database.Database) As OpenDatabase
            Return New OpenDatabase(Db)
        End Function
    End Class

    Public Class DocumentManager
        Private Shared m_Current As Document
        ''' <summary>Starts a new, empty drawing and makes it current (the host's part).</summary>
        Public Shared Function NewDrawing() As Document
            AutoCAD.DatabaseServices.Registry.Objects.Clear()
            m_Current = New Document
            Return m_Current
        End Function
        Public Shared Function GetCurrentDocument() As Document
            If m_Current Is Nothing Then NewDrawing()
            Return m_Current
        End Function
        Public Shared Sub LockCurrentDocument()
        End Sub
        Public Shared Sub UnlockCurrentDocument()
        End Sub
    End Class

    Public Class DocumentAccess
        Implements IDisposable
        Public Sub New(Doc As Document, ReadOnlyAccess As Boolean)
        End Sub
        Public Sub Commit()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Autodesk.AdvanceSteel.CADAccess
    Public Class ClassTypeFilter
        Public ReadOnly Accepted As New List(Of FilerObject.eObjectType)
        Public Sub AppendAcceptedClass(Kind As FilerObject.eObjectType)
            Accepted.Add(Kind)
        End Sub
    End Class

    ''' <summary>Every Advance Steel object; in the drawing it is an AutoCAD entity whose handle is
    ''' also its Advance Steel id.</summary>
    Public MustInherit Class FilerObject
        Inherits AutoCAD.DatabaseServices.Entity
        Public Enum eObjectType
            kBeam = 1
            kPathBeam = 2
            kPlate = 3
            kContourPlate = 4
            kAtomicElement = 5
            kSubElementGCADCollectionObject = 6
            kPolyBeamDBObject = 7
            kStraightBeam = 203
            kBentBeam = 214
        End Enum
        Public Property Role As String
        ''' <summary>The kinds this object belongs to.</summary>
        Protected Overridable ReadOnly Property Kinds As eObjectType()
            Get
                ' A subclass that doesn't override this is of no kind, so IsKindOf gives False for
                ' it; Advance Steel answers from the object's actual class.
                Return {}
            End Get
        End Property
        Public Function IsKindOf(Kind As eObjectType) As Boolean
            Return Kinds.Contains(Kind)
        End Function
        Public Overrides ReadOnly Property DxfName As String
            Get
                Return "AST" & Me.GetType().Name.ToUpperInvariant()
            End Get
        End Property
        ''' <summary>Gives the object an id in the current document's current database.</summary>
        Public Sub WriteToDb()
            If Handle = 0 Then DocumentManager.GetCurrentDocument().CurrentCADDatabase.AcadDatabase.ModelSpace.AppendEntity(Me)
        End Sub
        Public Function GetObjectId() As CADLink.Database.ObjectId
            Return New CADLink.Database.ObjectId(New IntPtr(Handle))
        End Function
        Public Shared Function GetFilerObject(Id As CADLink.Database.ObjectId) As FilerObject
            Return TryCast(AutoCAD.DatabaseServices.Registry.Find(Id.Handle), FilerObject)
        End Function
    End Class

    Public Class DatabaseManager
        Public Shared Function Open(Id As CADLink.Database.ObjectId) As FilerObject
            Dim o As FilerObject = FilerObject.GetFilerObject(Id)
            Return If(o Is Nothing OrElse o.IsErased, Nothing, o)
        End Function
        ''' <summary>
        ''' Representation id and object id are the same handle here, and GetFilerObjectId returns
        ''' its argument; in Advance Steel the two ids differ.
        ''' </summary>
        Public Shared Function GetReprId(Obj As FilerObject) As CADLink.Database.ObjectId
            Return Obj.GetObjectId()
        End Function
        Public Shared Function GetFilerObjectId(ReprId As CADLink.Database.ObjectId) As CADLink.Database.ObjectId
            Return ReprId
        End Function
    End Class
End Namespace
