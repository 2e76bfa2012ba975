' Provides drawing helpers for the active AutoCAD document with Advance Steel objects:
' command-line messages, debug lines and circles, block lookups, collection of Advance Steel
' entities from a block, a trimmed sphere solid, and packing entities into a new block. The
' methods share no state; most fetch MdiActiveDocument at call time, so an active document is
' required. Two styles of database access are mixed: AddLine, AddCircle and spBlockOIDS use
' transactions, while the other lookups and the first AddSphere use Open/Close and must close
' every object they open. AddDBPoint and the second AddSphere work inside a transaction and
' model-space record that the caller supplies, opens and commits.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Acadapp = Autodesk.AutoCAD.ApplicationServices.Core.Application
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AdvanceSteel
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Colors
Public Module DebugUtilities
    Public Const InDebugMode As Boolean = False
    ''' <summary>
    ''' Writes to the active document's command line and adds a CR/LF only when AddCarriageReturn is
    ''' True, so callers wanting a fresh line either pass True or start the text with vbLf.
    ''' </summary>
    Public Sub PrintMessage(ByVal MessageNote As String, Optional ByVal AddCarriageReturn As Boolean = False)
        Acadapp.DocumentManager.MdiActiveDocument.Editor.WriteMessage(MessageNote & If(AddCarriageReturn = True, vbCrLf, ""))
    End Sub
    ''' <summary>
    ''' Draws nothing and returns False unless OverrideDebugStatus is True, so debug calls left in
    ''' place with the default argument have no effect; returns True only after the transaction
    ''' commits.
    ''' </summary>
    Public Function AddLine(ByVal pt1 As Point3d, ByVal pt2 As Point3d, Optional ByVal OverrideDebugStatus As Boolean = False) As Boolean
        Dim blnCreated As Boolean
        If OverrideDebugStatus = False Then Return False

        Dim Db As Database
        Db = Acadapp.DocumentManager.MdiActiveDocument.Database
        Dim oTR As Transaction
        oTR = Db.TransactionManager.StartTransaction()

        Dim oBTR As BlockTableRecord
        ' ObjectId.GetObject uses the top transaction, here oTR, so the block table and model
        ' space opened for write are released when oTR ends.
        oBTR = CType(Db.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForWrite)

        Dim oLine As Line = Nothing
        blnCreated = False
        Try
            oLine = New Line(pt1, pt2)
            oBTR.AppendEntity(oLine)
            oTR.AddNewlyCreatedDBObject(oLine, True)
            oTR.Commit()
            blnCreated = True
        Catch ex As System.Exception
            ' On failure the message box is the only report; Dispose in Finally then aborts the
            ' uncommitted transaction so no partial line is kept, and the function returns False.
            MsgBox(ex.Message, MsgBoxStyle.Information, "Error in AddLine")
        Finally
            oTR.Dispose()
        End Try
        Return blnCreated
    End Function
    ''' <summary>
    ''' Same gate and transaction pattern as AddLine, returning True only after a committed circle.
    ''' </summary>
    Public Function AddCircle(ByVal pt1 As Point3d, ByVal Radius As Double, Optional ByVal OverrideDebugStatus As Boolean = False) As Boolean
        Dim blnCreated As Boolean

        If OverrideDebugStatus = False Then Return False

        Dim Db As Database
        Db = Acadapp.DocumentManager.MdiActiveDocument.Database
        Dim oTR As Transaction
        oTR = Db.TransactionManager.StartTransaction()

        Dim oBTR As BlockTableRecord
        oBTR = CType(Db.BlockTableId.GetObject(OpenMode.ForRead), BlockTable)(BlockTableRecord.ModelSpace).GetObject(OpenMode.ForWrite)

        Dim oCircle As Circle = Nothing
        blnCreated = False
        Try
            ' The normal is world Z, so the circle lies in the horizontal plane through pt1
            ' whatever the current UCS.
            oCircle = New Circle(pt1, New Vector3d(0.0, 0.0, 1.0), Radius)
            oBTR.AppendEntity(oCircle)
            oTR.AddNewlyCreatedDBObject(oCircle, True)
            oTR.Commit()
            blnCreated = True
        Catch ex As System.Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "Error in Circle")
        Finally
            oTR.Dispose()
        End Try
        Return blnCreated
    End Function
    ''' <summary>
    ''' Returns True and sets BlockID when the block table has an entry named BlockName; otherwise
    ''' BlockID is left as the caller passed it and the result is False.
    ''' </summary>
    Public Function IsBlockNameExist(ByVal BlockName As String, ByRef BlockID As ObjectId) As Boolean
        Dim acDoc As Document = Acadapp.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim ed As Editor = acDoc.Editor
        IsBlockNameExist = False

        Dim blockTbl As BlockTable = Nothing
        Dim blnRet As Boolean

        Try
            ' Opened outside any transaction, so the Finally block must close it or the table
            ' stays open.
            blockTbl = acCurDb.BlockTableId.Open(OpenMode.ForRead)
            If blockTbl Is Nothing = False Then
                blnRet = blockTbl.Has(BlockName)
                If blnRet Then
                    BlockID = blockTbl(BlockName)
                    IsBlockNameExist = True
                End If
            End If
        Catch ex As System.Exception
            ' Any exception from the lookup, such as a name the table rejects, is reported here
            ' and the function returns False.
            ed.WriteMessage(vbLf + "Invalid block name.")
        Finally
            If Nothing IsNot blockTbl Then
                blockTbl.Close()
                blockTbl.Dispose()
            End If
        End Try
    End Function
    ''' <summary>
    ''' Collects the entities in the named block definition whose DXF class starts with "AS" and
    ''' whose Advance Steel filer object is a kSubElementGCADCollectionObject; returns an empty list
    ''' when the name is missing, the record is erased or is a layout.
    ''' </summary>
    Public Function spBlockOIDS(ByVal BlockName As String) As List(Of ObjectId)
        Dim acDoc As Document = Acadapp.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim ed As Editor = acDoc.Editor

        Dim spBlockOIDValues As New List(Of ObjectId)
        Dim BlockID As ObjectId = ObjectId.Null
        Dim blockTbl As BlockTable = Nothing
        Try
            blockTbl = acCurDb.BlockTableId.Open(OpenMode.ForRead)
            If blockTbl IsNot Nothing AndAlso blockTbl.Has(BlockName) Then
                BlockID = blockTbl(BlockName)
                Using tr As Transaction = acDoc.Database.TransactionManager.StartTransaction()
                    Dim BT As BlockTable = TryCast(tr.GetObject(acCurDb.BlockTableId, OpenMode.ForRead), BlockTable)
                    ' Model space is opened only as a check; if it cannot be resolved, nothing is
                    ' collected.
                    If BT IsNot Nothing AndAlso TryCast(tr.GetObject(BT(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord) IsNot Nothing Then
                        If Not BlockID.IsErased Then
                            Dim blk As BlockTableRecord = TryCast(tr.GetObject(BlockID, OpenMode.ForRead), BlockTableRecord)
                            If blk IsNot Nothing Then
                                ' Layout records such as model or paper space are skipped, so
                                ' their names yield an empty list.
                                If Not blk.IsLayout Then
                                    For Each objId As ObjectId In blk
                                        Dim bEnt As Entity = TryCast(tr.GetObject(objId, OpenMode.ForRead), Entity)
                                        If TypeOf bEnt Is Entity Then
                                            ' The DXF-name prefix is a cheap filter so the Advance
                                            ' Steel lookup runs only on its own classes.
                                            If objId.ObjectClass.DxfName.StartsWith("AS") Then
                                                Dim oFilerObject As CADAccess.FilerObject
                                                ' The AutoCAD ObjectId is rebuilt as an Advance
                                                ' Steel ObjectId from its raw OldIdPtr to reach the
                                                ' matching filer object.
                                                oFilerObject = CADAccess.FilerObject.GetFilerObject(CADAccess.DatabaseManager.GetFilerObjectId(New CADLink.Database.ObjectId(objId.OldIdPtr)))
                                                If oFilerObject.IsKindOf(CADAccess.FilerObject.eObjectType.kSubElementGCADCollectionObject) Then
                                                    spBlockOIDValues.Add(objId)
                                                End If
                                            End If
                                        End If
                                    Next objId
                                End If
                            End If
                        End If
                    End If
                    ' The transaction only read objects, so aborting ends it with no changes; an
                    ' exception later in the loop is caught outside and the list gathered so far
                    ' is still returned.
                    tr.Abort()
                End Using
            End If
        Catch ex As System.Exception
            ed.WriteMessage(vbLf + "Invalid block name.")
        Finally
            If Nothing IsNot blockTbl Then
                blockTbl.Close()
                blockTbl.Dispose()
            End If
        End Try
        Return spBlockOIDValues
    End Function
    ''' <summary>
    ''' Builds a sphere at pt1, cuts a pipe hole through it tilted by PipeAngRad about Y, and cuts
    ''' it flat below pt1.Z - BaseSphereOffset; when TopSphere is False it also cuts above pt1.Z +
    ''' BaseSphereOffset. Returns the sphere's ObjectId, or ObjectId.Null when anything throws,
    ''' since both Catch blocks swallow errors.
    ''' </summary>
    Public Function AddSphere(ByVal pt1 As Point3d, ByVal Radius As Double,
                             ByVal PipeDia As Double, ByVal PipeAngRad As Double, ByVal BaseSphereOffset As Double,
                             ByVal TopSphere As Boolean) As ObjectId

        Dim Db As Database
        Db = Acadapp.DocumentManager.MdiActiveDocument.Database

        Dim oSphereID As ObjectId = ObjectId.Null

        Dim blockTbl As BlockTable = Nothing
        Try
            blockTbl = Db.BlockTableId.Open(OpenMode.ForRead)
            Dim oBTR As BlockTableRecord = Nothing
            Dim oSphere As Solid3d = Nothing
            Dim oFrustum As Solid3d = Nothing
            Dim oBox As Solid3d = Nothing
            Dim oBase As Solid3d = Nothing
            Try
                If Nothing IsNot blockTbl Then
                    ' Model space is opened for write without a transaction, so appended entities
                    ' go straight into the database and each must be closed in Finally.
                    oBTR = CType(blockTbl(BlockTableRecord.ModelSpace).Open(OpenMode.ForWrite), BlockTableRecord)
                    If Nothing IsNot oBTR Then
                        oSphere = New Solid3d()
                        oSphere.CreateSphere(Radius)
                        oSphere.Color = Color.FromColorIndex(ColorMethod.ByColor, 50)
                        Dim mSphere As Matrix3d = Nothing
                        ' mSphere is reused later to move the frustum, so sphere and hole share
                        ' the centre pt1.
                        mSphere = Matrix3d.Displacement(pt1.GetAsVector())
                        oSphere.TransformBy(mSphere)

                        oFrustum = New Solid3d()
                        oFrustum.RecordHistory = True

                        ' Adds 1 to the diameter, giving 0.5 radial clearance: Radius 20 and
                        ' PipeDia 10 make a cylinder of radius 5.5 and height 60, longer than the
                        ' sphere's 40 diameter, so it cuts all the way through.
                        PipeDia += 1
                        ' All three radii are equal, so the frustum is a cylinder centred on the
                        ' origin along Z.
                        oFrustum.CreateFrustum((Radius * 3), PipeDia / 2, PipeDia / 2, PipeDia / 2)
                        oFrustum.Color = Color.FromColorIndex(ColorMethod.ByColor, 50)

                        oBox = New Solid3d()
                        oBox.CreateBox(Radius * 2, Radius * 2, Radius * 2)
                        oBox.Color = Color.FromColorIndex(ColorMethod.ByColor, 50)
                        Dim mX As Matrix3d = Nothing
                        ' The cube's top face sits at pt1.Z - BaseSphereOffset, so the sphere is
                        ' cut flat there.
                        mX = Matrix3d.Displacement((New Point3d(pt1.X, pt1.Y, pt1.Z - Radius - BaseSphereOffset)).GetAsVector())
                        oBox.TransformBy(mX)

                        If TopSphere = False Then
                            oBase = New Solid3d()
                            oBase.CreateBox(Radius * 2, Radius * 2, Radius * 2)
                            oBase.Color = Color.FromColorIndex(ColorMethod.ByColor, 50)
                            Dim mBase As Matrix3d = Nothing
                            ' For a lower sphere a second cube removes everything above pt1.Z +
                            ' BaseSphereOffset, leaving a band 2 * BaseSphereOffset thick.
                            mBase = Matrix3d.Displacement((New Point3d(pt1.X, pt1.Y, pt1.Z + Radius + BaseSphereOffset)).GetAsVector())
                            oBase.TransformBy(mBase)
                        End If

                        Dim mFrustum As Matrix3d = Nothing
                        ' Rotation about Y through the origin happens before the move to pt1;
                        ' reversing the order would swing the hole around the world origin.
                        ' PipeAngRad 0 gives a vertical hole, and π/2 gives one along X.
                        mFrustum = Matrix3d.Rotation(PipeAngRad, Vector3d.YAxis, New Point3d(0, 0, 0))
                        oFrustum.TransformBy(mFrustum)
                        oFrustum.TransformBy(mSphere)

                        ' The solids are appended before the Boolean subtractions, which then
                        ' merge the cutters into oSphere.
                        oBTR.AppendEntity(oSphere)
                        oBTR.AppendEntity(oFrustum)
                        oBTR.AppendEntity(oBox)

                        If TopSphere = False Then oBTR.AppendEntity(oBase)

                        ' Subtract the frustum from the sphere
                        oSphere.BooleanOperation(BooleanOperationType.BoolSubtract, oFrustum)
                        oSphere.BooleanOperation(BooleanOperationType.BoolSubtract, oBox)
                        If TopSphere = False Then oSphere.BooleanOperation(BooleanOperationType.BoolSubtract, oBase)
                        ' The cutting solids were appended only to act as Boolean operands.
                        oFrustum.Erase()
                        oBox.Erase()
                        If TopSphere = False Then oBase.Erase()

                        ' Set the color
                        oSphere.Color = Color.FromColorIndex(ColorMethod.ByColor, 50)
                        ' The ID is read before Finally closes the sphere, while the object is
                        ' still open.
                        oSphereID = oSphere.ObjectId

                    End If
                End If
            Catch ex As System.Exception
            Finally
                If Nothing IsNot oBTR Then
                    oBTR.Close()
                    oBTR.Dispose()
                End If

                If Nothing IsNot oSphere Then
                    oSphere.Close()
                    oSphere.Dispose()
                End If

                If Nothing IsNot oFrustum Then
                    oFrustum.Close()
                    oFrustum.Dispose()
                End If
                If Nothing IsNot oBox Then
                    oBox.Close()
                    oBox.Dispose()
                End If

                If TopSphere = False AndAlso Nothing IsNot oBase Then
                    oBase.Close()
                    oBase.Dispose()
                End If
            End Try
        Catch ex As System.Exception
        Finally
            If Nothing IsNot blockTbl Then
                blockTbl.Close()
                blockTbl.Dispose()
            End If
        End Try

        Return oSphereID
    End Function

    ''' <summary>
    ''' Requires the caller's open transaction and a record opened for write; the point takes the
    ''' database defaults for layer, colour and similar properties, and ObjectId.Null is returned if
    ''' any step throws.
    ''' </summary>
    Public Function AddDBPoint(ByRef trAcad As Transaction, ByRef oBTR As BlockTableRecord, ByVal pt1 As Point3d) As ObjectId
        Dim oID As ObjectId = ObjectId.Null
        Dim oNew As DBPoint = Nothing
        Try
            oNew = New DBPoint(pt1)
            oNew.SetDatabaseDefaults()
            oBTR.AppendEntity(oNew)
            trAcad.AddNewlyCreatedDBObject(oNew, True)
            oID = oNew.ObjectId
        Catch ex As System.Exception
        Finally
            If Nothing IsNot oNew Then
                oNew.Dispose()
            End If
        End Try

        Return oID
    End Function
    ''' <summary>
    ''' Same geometry as the other AddSphere but inside the caller's transaction and record, which
    ''' must already be open for write; committing or aborting stays with the caller, and errors are
    ''' swallowed, returning ObjectId.Null.
    ''' </summary>
    Public Function AddSphere(ByRef trAcad As Transaction, ByRef oBTR As BlockTableRecord, ByVal pt1 As Point3d, ByVal Radius As Double,
                             ByVal PipeDia As Double, ByVal PipeAngRad As Double, ByVal BaseSphereOffset As Double,
                             ByVal TopSphere As Boolean) As ObjectId

        Dim oSphereID As ObjectId = ObjectId.Null

        Dim oSphere As Solid3d = Nothing
        Dim oFrustum As Solid3d = Nothing
        Dim oBox As Solid3d = Nothing
        Dim oBase As Solid3d = Nothing
        Try
            oSphere = New Solid3d()
            oSphere.CreateSphere(Radius)
            oSphere.Color = Color.FromColorIndex(ColorMethod.ByColor, 50)
            Dim mSphere As Matrix3d = Nothing
            mSphere = Matrix3d.Displacement(pt1.GetAsVector())
            oSphere.TransformBy(mSphere)

            oFrustum = New Solid3d()
            oFrustum.RecordHistory = True
            ' Adds 4 to the diameter, a radial clearance of 2: Radius 20 and PipeDia 10 give a
            ' cutting cylinder of radius 7 and height 60.
            PipeDia += 4
            oFrustum.CreateFrustum((Radius * 3), PipeDia / 2, PipeDia / 2, PipeDia / 2)
            oFrustum.Color = Color.FromColorIndex(ColorMethod.ByColor, 50)

            oBox = New Solid3d()

            oBox.CreateBox(Radius * 2, Radius * 2, Radius * 2)
            oBox.Color = Color.FromColorIndex(ColorMethod.ByColor, 50)
            Dim mX As Matrix3d = Nothing
            mX = Matrix3d.Displacement((New Point3d(pt1.X, pt1.Y, pt1.Z - Radius - BaseSphereOffset)).GetAsVector())
            oBox.TransformBy(mX)



            If TopSphere = False Then
                oBase = New Solid3d()
                oBase.CreateBox(Radius * 2, Radius * 2, Radius * 2)
                oBase.Color = Color.FromColorIndex(ColorMethod.ByColor, 50)
                Dim mBase As Matrix3d = Nothing
                mBase = Matrix3d.Displacement((New Point3d(pt1.X, pt1.Y, pt1.Z + Radius + BaseSphereOffset)).GetAsVector())
                oBase.TransformBy(mBase)
            End If

            Dim mFrustum As Matrix3d = Nothing
            mFrustum = Matrix3d.Rotation(PipeAngRad, Vector3d.YAxis, New Point3d(0, 0, 0))
            oFrustum.TransformBy(mFrustum)
            oFrustum.TransformBy(mSphere)

            oBTR.AppendEntity(oSphere)
            oBTR.AppendEntity(oFrustum)
            oBTR.AppendEntity(oBox)

            If TopSphere = False Then oBTR.AppendEntity(oBase)

            ' Subtract the frustum from the sphere
            oSphere.BooleanOperation(BooleanOperationType.BoolSubtract, oFrustum)
            oSphere.BooleanOperation(BooleanOperationType.BoolSubtract, oBox)
            If TopSphere = False Then oSphere.BooleanOperation(BooleanOperationType.BoolSubtract, oBase)
            oFrustum.Erase()
            oBox.Erase()
            If TopSphere = False Then oBase.Erase()

            ' Registering the finished sphere with trAcad ties its fate to the caller's commit or
            ' abort.
            trAcad.AddNewlyCreatedDBObject(oSphere, True)


            ' Set the color
            oSphere.Color = Color.FromColorIndex(ColorMethod.ByColor, 50)
            oSphereID = oSphere.ObjectId

        Catch ex As System.Exception
        Finally
            If Nothing IsNot oSphere Then oSphere.Dispose()
            If Nothing IsNot oFrustum Then oFrustum.Dispose()
            If Nothing IsNot oBox Then oBox.Dispose()
            If TopSphere = False AndAlso Nothing IsNot oBase Then oBase.Dispose()
        End Try

        Return oSphereID
    End Function

    ''' <summary>
    ''' Moves the listed entities into a new block definition named BlockName, with its base point
    ''' at Point. Returns ObjectId.Null if the name cannot be added, for example when it already
    ''' exists, or the entities cannot be moved.
    ''' </summary>
    Public Function CreateBlock(ByVal BlockName As String, ByVal Point As Point3d, ByVal ListObjectID As List(Of ObjectId)) As ObjectId
        Dim acDoc As Document = Acadapp.DocumentManager.MdiActiveDocument
        Dim acCurDb As Database = acDoc.Database
        Dim ed As Editor = acDoc.Editor
        Dim NewBlockId As ObjectId = ObjectId.Null

        Dim blockTbl As BlockTable = Nothing
        Try
            blockTbl = acCurDb.BlockTableId.Open(OpenMode.ForRead)

            ' The record exists only in memory until blockTbl.Add gives it to the database, which
            ' sets NewBlockId.
            Dim blkRec As New BlockTableRecord()
            Try
                ' Add the new block to the block table
                blkRec.Name = BlockName
                blkRec.Origin = Point
                ' The block is tagged as millimetres with uniform scaling, so inserts of it can
                ' only be scaled equally on all axes.
                blkRec.Units = UnitsValue.Millimeters
                blkRec.BlockScaling = BlockScaling.Uniform

                ' The table was opened for read, so it must be upgraded before Add can write to
                ' it.
                blockTbl.UpgradeOpen()
                NewBlockId = blockTbl.Add(blkRec)


                ' Counted before Null IDs are dropped, so the message reports every listed ID: a
                ' list of 5 with one Null reports 5 while 4 are moved.
                Dim blkCount As Integer = ListObjectID.Count

                ' Add the objects from the entity list to the block
                Dim colObjId As New ObjectIdCollection()
                For Each ElementOID As ObjectId In ListObjectID
                    If ElementOID <> ObjectId.Null Then
                        colObjId.Add(ElementOID)
                    End If
                Next ElementOID

                ' The entities leave their current owner, such as model space, and keep their
                ' coordinates, so Origin set to Point makes Point the block's base point.
                blkRec.AssumeOwnershipOf(colObjId)

                ' WriteMessage formats its arguments like String.Format, filling {0} and {1}.
                ed.WriteMessage(vbLf + "Created block named ""{0}"" containing {1} entities.", BlockName, blkCount)
            Catch ex As System.Exception
                ' A block whose entities could not be moved is not left behind or returned.
                If NewBlockId <> ObjectId.Null Then blkRec.Erase()
                NewBlockId = ObjectId.Null
            Finally
                If Nothing IsNot blkRec Then
                    blkRec.Close()
                    blkRec.Dispose()
                End If
            End Try
        Catch ex As System.Exception
        Finally
            If Nothing IsNot blockTbl Then
                blockTbl.Close()
                blockTbl.Dispose()
            End If
        End Try
        Return NewBlockId
    End Function
End Module
