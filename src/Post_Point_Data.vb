' Holds one post's data: its index, a type code, its distance from the start, and a list of insert
' points read by index from 0 upward.
Imports Autodesk.AdvanceSteel.Geometry

Public Class Post_Point_Data
    'hold the array of points for the post and the obb 
    'working with runner stuff
    Private m_iPostIndex As Integer
    Private m_iPostType As Integer

    Private m_dPostDistance As Double

    Private m_lstPostInserts As List(Of Point3d)

    Public Sub New()
        Me.m_lstPostInserts = New List(Of Point3d)
    End Sub

    Public Property PostDistance As Double
        Get
            Return Me.m_dPostDistance
        End Get
        Set(value As Double)
            Me.m_dPostDistance = value
        End Set
    End Property

    Public Property PostIndex As Integer
        Get
            Return Me.m_iPostIndex
        End Get
        Set(value As Integer)
            Me.m_iPostIndex = value
        End Set
    End Property

    Public Property PostType As Integer
        Get
            Return Me.m_iPostType
        End Get
        Set(value As Integer)
            Me.m_iPostType = value
        End Set
    End Property
    ''' <summary>
    ''' Replaces the first insert point, so a point must already have been added by SetPost or
    ''' SetErrorPostPoint.
    ''' </summary>
    Public WriteOnly Property PostPoint As Point3d
        Set(value As Point3d)
            Me.m_lstPostInserts(0) = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Nothing for an index at or past the end of the list.
    ''' </summary>
    Public ReadOnly Property PostPoint(IndexFromTOSUp As Integer) As Point3d
        Get
            If IndexFromTOSUp < Me.m_lstPostInserts.Count Then
                Return Me.m_lstPostInserts.Item(IndexFromTOSUp)
            Else
                Return Nothing
            End If

        End Get
    End Property
    ''' <summary>
    ''' Appends a fixed point so that the post still has an entry to read.
    ''' </summary>
    Public Sub SetErrorPostPoint()
        Me.m_lstPostInserts.Add(New Point3d(10, 20, 30))
    End Sub

    ''' <summary>
    ''' Appends the point rather than replacing it, while the index and distance are overwritten, so
    ''' calling it twice leaves two points.
    ''' </summary>
    Public Sub SetPost(Index As Integer, PostPoint As Point3d, PostDistanceFromStart As Double)
        Me.m_iPostIndex = Index
        Me.m_dPostDistance = PostDistanceFromStart
        Me.m_lstPostInserts.Add(PostPoint)
    End Sub

    ''' <summary>
    ''' Index 3 gives "Post-3".
    ''' </summary>
    Public ReadOnly Property PostName As String
        Get
            Return "Post-" & Me.m_iPostIndex.ToString
        End Get
    End Property
End Class
