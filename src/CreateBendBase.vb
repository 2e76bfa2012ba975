' Builds a bent profile piece inside a separate drawing database. The constructor notes whether
' the named block already exists. The caller sets bend type and profile through the default
' indexed property, then the dimensions through SetBendSpecs, before calling
' CreateBendBlockDatabase. That method registers a new database and makes it current while
' CreateBendElements builds a PolyBeamByCorners from points chosen by bend type and block name.
Imports System.Collections.Generic
Imports Autodesk.AutoCAD
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AdvanceSteel
Imports Autodesk.AdvanceSteel.CADAccess
Imports Autodesk.AdvanceSteel.DocumentManagement
Imports Autodesk.AdvanceSteel.Modelling
Imports Autodesk.AdvanceSteel.Geometry
Imports System.Linq
Imports Autodesk.AdvanceSteel.Profiles
Imports Autodesk.AdvanceSteel.ConstructionTypes


Public Class CreateBendBase
#Region "Fields"
  Private m_lstSpherePoints As List(Of Point3d) = New List(Of Point3d)
  Private m_sBlockName As String
  Private m_BendType As Norvolio_Enums.mwBendType
  Private m_sProfileName As String
  Private m_bBlockNameExists As Boolean
  Private m_BlockID As ObjectId = ObjectId.Null
  Private m_ptOrigin As Point3d
  Private m_ptOriginNew As Point3d
  Private m_vXAxis As Vector3d
  Private m_vYAxis As Vector3d
  Private m_vZAxis As Vector3d
  Private m_vLength_1_P As Vector3d
  Private m_vLength_2_N As Vector3d
  Private m_dRadius As Double
  ''' <summary>
  ''' LL, LR, LTL and LTH are filled only by the five-value SetBendSpecs and feed the Top, Btm and
  ''' corner point sets.
  ''' </summary>
  Private m_dLL As Double
  Private m_dLR As Double
  Private m_dLTL As Double
  Private m_dLTH As Double
#End Region

#Region "Constructors"
  ''' <summary>
  ''' Constructor 
  ''' </summary>
  ''' <param name="BlockName">The Block Name</param>
  ''' <remarks></remarks>
  Public Sub New(BlockName As String)
    m_sBlockName = BlockName
    m_ptOrigin = New Point3d(0, 0, 0)
    ' The three axes are the columns of the identity matrix, so they are the world X, Y and Z
    ' directions.
    m_vXAxis = GeometryFunctions.GetMatrixComponent(Matrix3d.kIdentity, Norvolio_Enums.norvalin_eMatrixVectors.norvalin_XVector)
    m_vYAxis = GeometryFunctions.GetMatrixComponent(Matrix3d.kIdentity, Norvolio_Enums.norvalin_eMatrixVectors.norvalin_YVector)
    m_vZAxis = GeometryFunctions.GetMatrixComponent(Matrix3d.kIdentity, Norvolio_Enums.norvalin_eMatrixVectors.norvalin_ZVector)
    ' Looked up once here; BlockExist does not refresh if the block is created later.
    m_bBlockNameExists = DebugUtilities.IsBlockNameExist(m_sBlockName, m_BlockID)
  End Sub
#End Region

#Region "Properties"
  ''' <summary>
  ''' BlockExist
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property BlockExist As Boolean
    Get
      Return m_bBlockNameExists
    End Get
  End Property

  ''' <summary>
  ''' BlockID
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public ReadOnly Property BlockID() As ObjectId
    Get
      Return m_BlockID
    End Get
  End Property
#End Region

#Region "Property BendType"
  ''' <summary>
  ''' BendType
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Default Public WriteOnly Property BendType(ProfileName As String) As Norvolio_Enums.mwBendType
    Set(value As Norvolio_Enums.mwBendType)
      ' Written as obj(profileName) = bendType, so one assignment stores both the bend type and
      ' the profile later used by CreateBendElements.
      m_BendType = value
      m_sProfileName = ProfileName
    End Set
  End Property

#End Region


#Region "Methods"
  ''' <summary>
  ''' SetBendSpecs
  ''' </summary>
  ''' <param name="Length_1_P"></param>
  ''' <param name="Length_2_N"></param>
  ''' <param name="Radius"></param>
  ''' <remarks></remarks>
  Public Sub SetBendSpecs(Length_1_P As Vector3d, Length_2_N As Vector3d, Radius As Double)
    ' Closure and angle bends use only the length of Length_2_N; the plain case also uses
    ' Length_1_P as a direction.
    m_vLength_1_P = Length_1_P
    m_vLength_2_N = Length_2_N
    m_dRadius = Radius
  End Sub


  Public Sub SetBendSpecs(LL As Double, LR As Double, LTL As Double, LTH As Double, Radius As Double)
    m_dLL = LL
    m_dLR = LR
    m_dLTL = LTL
    m_dLTH = LTH
    m_dRadius = Radius
  End Sub


  ''' <summary>
  ''' CreateBendBlockDatabase
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function CreateBendBlockDatabase() As OpenDatabase
    ' The document is locked only while the new database is registered, and unlocked before any
    ' elements are created.
    DocumentManager.LockCurrentDocument()
    Dim BendDatabase As OpenDatabase = Nothing

    ''Create a new database
    Dim pDatabase = Autodesk.AdvanceSteel.CADLink.Database.Database.CreateDatabase(True, False)


    ''Store it in our current DWG document
    Dim doc = DocumentManager.GetCurrentDocument()
    BendDatabase = doc.registerDatabase(pDatabase)
    DocumentManager.UnlockCurrentDocument()

    ' The original database is kept here so it can be restored once the elements are committed,
    ' or when creating them fails.
    Dim currentCADDatabase = doc.CurrentCADDatabase

    ''Switch the current database so we save the new elements into the new DB instead
    doc.CurrentCADDatabase = pDatabase
    '  Create drawing elements
    '
    Try
      Using docAccess As New DocumentAccess(doc, False)
        ' Runs while pDatabase is current, so the new beam lands in the new database rather than
        ' the drawing.
        CreateBendElements()

        ' Reached only when CreateBendElements does not throw; otherwise nothing is committed and
        ' Finally still restores the database.
        docAccess.Commit()

      End Using
    Finally
      ''Switch back to the original database
      doc.CurrentCADDatabase = currentCADDatabase
    End Try

    Return BendDatabase
  End Function

  ''' <summary>
  ''' CreateBendElements
  ''' </summary>
  ''' <remarks></remarks>
  Private Sub CreateBendElements()
    Dim lstPoints As List(Of Point3d) = Nothing
    Select Case m_BendType
      Case Norvolio_Enums.mwBendType.mwBendClosure, Norvolio_Enums.mwBendType.mwBendAngle
        ' Top is tested before Btm, so a name containing both takes the Top points; Btm passes LR
        ' and LTH negated, e.g. LR 30 and LTH 10 become -30 and -10, mirroring the points.
        If m_sBlockName.Contains("Top") Then
          lstPoints = NorvolioSTDComponents.GetACBPointsFromEnd(m_ptOrigin, m_vLength_2_N.GetLength(), m_dLL, m_dLR, m_dLTL, m_dLTH)
        ElseIf m_sBlockName.Contains("Btm") Then
          lstPoints = NorvolioSTDComponents.GetACBPointsFromEnd(m_ptOrigin, m_vLength_2_N.GetLength(), m_dLL, -m_dLR, m_dLTL, -m_dLTH)
        Else
          lstPoints = NorvolioSTDComponents.GetCBPointsFromEnd(m_ptOrigin, m_vLength_1_P, m_vLength_2_N.GetLength(), False)
        End If

      Case Norvolio_Enums.mwBendType.mwBendCorner
        lstPoints = NorvolioSTDComponents.GetCornerBendPointsFromPoint(m_dLL, m_dLR, m_dLTL, m_dLTH)
    End Select
    ' Profile comes from the BendType setter and radius from SetBendSpecs; both must be set before
    ' this runs.
    Dim CornerBeam As New PolyBeamByCorners(m_sProfileName) With {.AddPoints = lstPoints, .BendRadius = m_dRadius}
    CornerBeam.InitialiseGeometry()
    CornerBeam.Create()
  End Sub


#End Region

End Class
