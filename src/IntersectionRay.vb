' Casts a finite line segment through a beam's modeler body and keeps the hits ordered along it.
' The beam is chosen through a constructor or IntersectionBody, and BodyResolution and
' SetTolerance set the body detail and how far the segment reaches. IntersectWith then runs the
' query and fills two shared fields, a sorted point array and a list of points with distance and
' height. The indexer and the first, last, highest and lowest accessors read those fields.
Option Explicit On
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.Geometry
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Modeler.BodyContext
Public Class IntersectionRay
    Private m_IntersectionObject As Modelling.Beam
    ''' <summary>
    ''' Body detail passed to GetModeler; stays at the enum's zero value when a constructor without
    ''' a resolution is used.
    ''' </summary>
    Private m_eResolution As Modeler.BodyContext.eBodyContext = 0
    ''' <summary>
    ''' Hits paired with their distance from the segment's back end and their Z, rebuilt by each
    ''' IntersectWith call.
    ''' </summary>
    Private m_LstPoints As New List(Of MyPoint)
    Private m_HitPoints() As Geometry.Point3d
    ''' <summary>
    ''' Reach behind (m_Min) and ahead (m_Max) of the ray point, in multiples of the direction
    ''' vector's length; both default to 100.
    ''' </summary>
    Private m_Min As Double = 100
    Private m_Max As Double = 100


    Sub New(IntBody As Modelling.Beam, MinVectorDistance As Double, MaxVectorDistance As Double)
        IntersectionBody = IntBody
        SetTolerance(MinVectorDistance, MaxVectorDistance)
    End Sub
    Sub New(IntBody As Modelling.Beam, Res As eBodyContext)
        IntersectionBody = IntBody
        BodyResolution = Res
    End Sub
    Sub New(IntBody As Modelling.Beam, Res As eBodyContext, MinVectorDistance As Double, MaxVectorDistance As Double)
        IntersectionBody = IntBody
        BodyResolution = Res
        SetTolerance(MinVectorDistance, MaxVectorDistance)
    End Sub
    ''' <summary>
    ''' Changing the beam drops the hits found on the previous body.
    ''' </summary>
    Public WriteOnly Property IntersectionBody As Modelling.Beam
        Set(value As Modelling.Beam)
            m_IntersectionObject = value
            m_HitPoints = Nothing
            m_LstPoints.Clear()
        End Set
    End Property
    Public WriteOnly Property BodyResolution As Modeler.BodyContext.eBodyContext
        Set(value As Modeler.BodyContext.eBodyContext)
            m_eResolution = value
        End Set
    End Property

    Public Sub SetTolerance(MinVectorDistance As Double, MaxVectorDistance As Double)
        m_Min = MinVectorDistance
        m_Max = MaxVectorDistance
    End Sub
    Public Function IntersectWith(RayPoint As Geometry.Point3d, RayDirection As Geometry.Vector3d, Optional ByRef HitPointCount As Integer = 0) As Boolean
        Dim bHasIntersect As Boolean = False
        Dim pt1 As New Geometry.Point3d(RayPoint)
        Dim pt2 As New Geometry.Point3d(RayPoint)
        Dim vBack As New Geometry.Vector3d(RayDirection)
        Dim vAhead As New Geometry.Vector3d(RayDirection)

        ' The segment runs from RayPoint - m_Min*RayDirection to RayPoint + m_Max*RayDirection.
        ' For RayPoint (0,0,0), unit direction (0,0,1) and the defaults it spans z=-100 to z=100;
        ' a longer direction vector stretches both ends.
        vBack *= -m_Min
        vAhead *= m_Max

        pt1.Add(vBack)
        pt2.Add(vAhead)

        Dim li As New Geometry.Line3d
        li.Set(pt1, pt2)
        bHasIntersect = m_IntersectionObject.GetModeler(m_eResolution).IntersectWith(li, m_HitPoints)
        ' Each ray keeps only its own hits.
        m_LstPoints.Clear()
        If bHasIntersect = True Then
            For Each ptHit In m_HitPoints
                ' Distance is measured from pt1, the back end, not from RayPoint, so hits behind
                ' the ray point sort first.
                m_LstPoints.Add(New MyPoint(ptHit, ptHit.DistanceTo(pt1)))
            Next
            m_LstPoints = m_LstPoints.OrderBy(Function(pta) pta.Distance).ToList
            ' Rebuilding the array from the sorted list keeps both in the same order, nearest the
            ' back end first.
            m_HitPoints = m_LstPoints.Select(Function(ptz) ptz.Point).ToArray
        End If
        HitPointCount = m_HitPoints.Count()

        Return bHasIntersect
    End Function

    Default Public ReadOnly Property GetHitPoint(PointIndex As Integer) As Geometry.Point3d
        Get
            ' An index before the first hit or past the last returns Nothing instead of throwing.
            If PointIndex < 0 OrElse m_HitPoints.Count <= PointIndex Then
                Return Nothing
            Else
                Return m_HitPoints(PointIndex)
            End If
        End Get
    End Property
    Public ReadOnly Property GetHitPointArray() As Geometry.Point3d()
        Get
            Return m_HitPoints
        End Get
    End Property
    Public ReadOnly Property GetHighestZPoint() As Geometry.Point3d
        Get
            ' With Z descending, First is the highest hit.
            Return m_LstPoints.OrderByDescending(Function(Ptx) Ptx.ZValue).ToList.First.Point
        End Get
    End Property
    Public ReadOnly Property GetLowestZPoint() As Geometry.Point3d
        Get
            ' Same descending order, so Last is the lowest hit.
            Return m_LstPoints.OrderByDescending(Function(Ptx) Ptx.ZValue).ToList.Last.Point
        End Get
    End Property
    Public ReadOnly Property GetFirst() As Geometry.Point3d
        Get
            ' Goes through the bounds-checked indexer, so index 0 is the hit nearest the back end.
            Return Me(0)
        End Get
    End Property
    Public ReadOnly Property GetLast() As Geometry.Point3d
        Get
            Return Me(m_HitPoints.Count - 1)
        End Get
    End Property
    Private Class MyPoint
        Private m_Point As Geometry.Point3d
        Private m_Distance As Double
        Private m_ZValue As Double
        Sub New(ThePoint As Geometry.Point3d, Distance As Double)
            m_Point = ThePoint
            m_Distance = Distance
            m_ZValue = ThePoint.z
        End Sub
        Public ReadOnly Property Point() As Geometry.Point3d
            Get
                Return m_Point
            End Get
        End Property
        Public ReadOnly Property Distance() As Double
            Get
                Return m_Distance
            End Get
        End Property
        Public ReadOnly Property ZValue() As Double
            Get
                Return m_ZValue
            End Get
        End Property
    End Class
End Class
