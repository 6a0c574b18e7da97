' Adds four Civil 3D commands for alignments: creating a display style, building an alignment from
' a picked polyline, listing an alignment's sub-entities, and laying out an alignment from fixed
' coordinates. Each command opens its own transaction on the working database and takes the Civil
' document from CivilApplication.ActiveDocument. Every transaction is disposed in a Finally block,
' so any path that leaves before Commit discards the changes. The commands share no state and can
' run in any order, although the alignment commands name a site, a layer, a style and a label set
' that must resolve in the drawing.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.GraphicsInterface

Imports Autodesk.AutoCAD.EditorInput
Imports ac = Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.Civil.ApplicationServices

Public Class AlignmentCommands

    <CommandMethod("CrAlignmentStyle")> _
    Sub CreateAlignmentStyle()

        ' The transaction starts before the lookup, so the early Exit Sub for an existing style
        ' still goes through the outer Finally and disposes it without committing.
        Dim tr As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
        Dim civdoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ed As Editor = ac.Application.DocumentManager.MdiActiveDocument.Editor

        Try
            Dim styleName As String = "Demo_Alignment_Style"
            Dim idAlignmentStyle As ObjectId
            Dim alignStyle As Autodesk.Civil.Land.DatabaseServices.Styles.AlignmentStyle = Nothing

            Try
                ' Item throws when the name is missing, so the Catch below turns "not found" into
                ' ObjectId.Null rather than letting it reach the outer handler.
                idAlignmentStyle = civdoc.Styles.AlignmentStyles.Item(styleName)
                If idAlignmentStyle.IsValid Then
                    MsgBox("Style : " + styleName.ToString() + " Already exists in thsi Dwg !")
                    Exit Sub
                End If
            Catch
                idAlignmentStyle = ObjectId.Null
            End Try

            If (idAlignmentStyle.IsNull) Then
                idAlignmentStyle = civdoc.Styles.AlignmentStyles.Add(styleName)
                If (idAlignmentStyle = Nothing) Then MsgBox("Error setting an Alignment Style: " + Err.Description)
            End If

            ' The style must be opened ForWrite because every line below modifies it; the Model
            ' and Plan getters return separate components, so each setting is applied to both
            ' views.
            alignStyle = tr.GetObject(idAlignmentStyle, OpenMode.ForWrite)

            ' Hiding Text in both views while showing Rail in green and Geometry in blue leaves
            ' only the rail and geometry lines drawn.
            alignStyle.GetDisplayStyleModel(Autodesk.Civil.Land.DatabaseServices.Styles.AlignmentDisplayStyleType.Text).Visible = False
            alignStyle.GetDisplayStylePlan(Autodesk.Civil.Land.DatabaseServices.Styles.AlignmentDisplayStyleType.Text).Visible = False

            alignStyle.GetDisplayStyleModel(Autodesk.Civil.Land.DatabaseServices.Styles.AlignmentDisplayStyleType.Rail).Color = Autodesk.AutoCAD.Colors.Color.FromRgb(58, 191, 13)
            alignStyle.GetDisplayStylePlan(Autodesk.Civil.Land.DatabaseServices.Styles.AlignmentDisplayStyleType.Rail).Color = Autodesk.AutoCAD.Colors.Color.FromRgb(58, 191, 13)

            alignStyle.GetDisplayStyleModel(Autodesk.Civil.Land.DatabaseServices.Styles.AlignmentDisplayStyleType.Rail).Visible = True
            alignStyle.GetDisplayStylePlan(Autodesk.Civil.Land.DatabaseServices.Styles.AlignmentDisplayStyleType.Rail).Visible = True

            alignStyle.GetDisplayStyleModel(Autodesk.Civil.Land.DatabaseServices.Styles.AlignmentDisplayStyleType.Geometry).Color = Autodesk.AutoCAD.Colors.Color.FromRgb(0, 0, 255)
            alignStyle.GetDisplayStylePlan(Autodesk.Civil.Land.DatabaseServices.Styles.AlignmentDisplayStyleType.Geometry).Color = Autodesk.AutoCAD.Colors.Color.FromRgb(0, 0, 255)

            alignStyle.GetDisplayStyleModel(Autodesk.Civil.Land.DatabaseServices.Styles.AlignmentDisplayStyleType.Geometry).Visible = True
            alignStyle.GetDisplayStylePlan(Autodesk.Civil.Land.DatabaseServices.Styles.AlignmentDisplayStyleType.Geometry).Visible = True

            alignStyle.EnableRadiusSnap = True
            ' Radius snapping rounds curve radii to multiples of 0.05, for example a radius
            ' dragged to 14.4073 becomes 14.40.
            alignStyle.RadiusSnapValue = 0.05
            tr.Commit()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage("Exception Message is  : " + ex.Message.ToString())
        Finally
            tr.Dispose()
        End Try

    End Sub

    <CommandMethod("CrAlign")> _
    Sub CreateAlignment()

        Dim ed As Editor = ac.Application.DocumentManager.MdiActiveDocument.Editor

        ' The prompt does not filter entity types, so any selectable entity is passed on as the
        ' polyline.
        Dim mEnitiyOP As PromptEntityOptions
        mEnitiyOP = New PromptEntityOptions("" & vbCrLf & "Select a Polyline : ")

        Dim mPromptEntityResult As PromptEntityResult
        mPromptEntityResult = ed.GetEntity(mEnitiyOP)
        Dim rStatus As PromptStatus
        rStatus = mPromptEntityResult.Status

        ' The command returns here before any transaction exists, so nothing needs disposing.
        If rStatus <> PromptStatus.OK Then
            ed.WriteMessage("Exiting! Try Again !")
            Exit Sub
        End If

        Dim idPline As ObjectId
        idPline = mPromptEntityResult.ObjectId

        Dim tr As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
        Dim civdoc As CivilDocument = CivilApplication.ActiveDocument

        Try

            Dim mAlignId As ObjectId
            mAlignId = Nothing
            Dim mPOps As New Autodesk.Civil.Land.DatabaseServices.PolylineOptions
            ' With these options, arcs are inserted where tangent segments meet and the source
            ' polyline is erased once the alignment is built.
            mPOps.AddCurvesBetweenTangents = True
            mPOps.EraseExistingEntities = True
            mPOps.PlineId = idPline

            ' The string arguments give the alignment name, site, layer, alignment style and label
            ' set; the returned id is not used afterward.
            mAlignId = Autodesk.Civil.Land.DatabaseServices.Alignment.Create(civdoc, mPOps, "Test_Alignment", "Site 1", "0", "Design Style", "All Labels")

            ' Commit is required to keep the new alignment and the erasure of the polyline, since
            ' disposing an uncommitted transaction rolls both back.
            tr.Commit()

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            ed.WriteMessage("Exception Message is  : " + ex.Message.ToString())
        Finally
            tr.Dispose()
        End Try

    End Sub
    <CommandMethod("AlignEntityProp")> _
    Sub AlignEntityProp()

        ' The transaction is started before the prompt, so both early exits below rely on Finally
        ' to dispose it.
        Dim tr As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
        Dim civdoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ed As Editor = ac.Application.DocumentManager.MdiActiveDocument.Editor

        Try

            Dim mEnitiyOP As PromptEntityOptions
            mEnitiyOP = New PromptEntityOptions("" & vbCrLf & "Select an Alignment : ")

            Dim mPromptEntityResult As PromptEntityResult
            mPromptEntityResult = ed.GetEntity(mEnitiyOP)
            Dim rStatus As PromptStatus
            rStatus = mPromptEntityResult.Status

            If rStatus <> PromptStatus.OK Then
                ed.WriteMessage("Exiting! Try Again !")
                Exit Sub
            End If

            Dim mAlignmentId As ObjectId
            mAlignmentId = mPromptEntityResult.ObjectId

            Dim mAlignment As Autodesk.Civil.Land.DatabaseServices.Alignment
            ' A picked object that is not an alignment ends the command like a cancelled pick.
            mAlignment = TryCast(tr.GetObject(mAlignmentId, OpenMode.ForRead), Autodesk.Civil.Land.DatabaseServices.Alignment)
            If mAlignment Is Nothing Then
                ed.WriteMessage("Exiting! Try Again !")
                Exit Sub
            End If

            Dim aEnt As Autodesk.Civil.Land.DatabaseServices.AlignmentEntity
            Dim mCntr As Integer = 0
            ' mCntr numbers the sub-entities from 1 in collection order, and it advances even for
            ' entity types that no Case below handles, so the reported numbers still match
            ' positions.
            For Each aEnt In mAlignment.Entities
                mCntr = mCntr + 1
                Dim entType As Autodesk.Civil.Land.DatabaseServices.AlignmentEntityType = aEnt.EntityType
                Select Case entType
                    Case Autodesk.Civil.Land.DatabaseServices.AlignmentEntityType.Line
                        Dim mAlEnt As Autodesk.Civil.Land.DatabaseServices.AlignmentLine
                        ' The assignment narrows the base AlignmentEntity to the subtype that
                        ' EntityType reported, which makes the matching Length property available.
                        mAlEnt = aEnt
                        MsgBox(vbCrLf & " Entity No. : " & mCntr.ToString & " This is a Line Length = " & mAlEnt.Length.ToString)
                    Case Autodesk.Civil.Land.DatabaseServices.AlignmentEntityType.Arc
                        Dim mAlEnt As Autodesk.Civil.Land.DatabaseServices.AlignmentArc
                        mAlEnt = aEnt
                        MsgBox(vbCrLf & " Entity No. : " & mCntr.ToString & "This is an ARC Length = " & mAlEnt.Length.ToString)
                    Case Autodesk.Civil.Land.DatabaseServices.AlignmentEntityType.Spiral
                        Dim mAlEnt As Autodesk.Civil.Land.DatabaseServices.AlignmentSpiral
                        mAlEnt = aEnt
                        MsgBox(vbCrLf & " Entity No. : " & mCntr.ToString & "This is a Spiral Length = " & mAlEnt.Length.ToString)
                End Select
            Next
        Finally
            If tr IsNot Nothing Then
                tr.Dispose()
            End If
        End Try

    End Sub

    <CommandMethod("CreateAlignmentByLayout")> _
        Sub AlignmentByLayoutCreation()

        Dim tr As Transaction = Autodesk.AutoCAD.DatabaseServices.HostApplicationServices.WorkingDatabase.TransactionManager.StartTransaction()
        Dim civdoc As CivilDocument = CivilApplication.ActiveDocument
        Dim ed As Editor = ac.Application.DocumentManager.MdiActiveDocument.Editor

        Try

            Dim mAlignment As Autodesk.Civil.Land.DatabaseServices.Alignment = Nothing
            Dim mAlignmentId As ObjectId = ObjectId.Null
            ' This overload takes no polyline and creates an alignment with no sub-entities, which
            ' the calls below build up piece by piece.
            mAlignmentId = Autodesk.Civil.Land.DatabaseServices.Alignment.Create(civdoc, "Alignment_ByLayout", "Site 1", "0", "Design Style", "All Labels")
            mAlignment = tr.GetObject(mAlignmentId, OpenMode.ForWrite)

            Dim startPnt1 As Point3d = New Point3d(1649.0112, 1373.0668, 0.0000)
            Dim passThruPnt As Point3d = New Point3d(1662.3295, 1370.5427, 0.0000)

            Dim aLine1 As Autodesk.Civil.Land.DatabaseServices.AlignmentLine = Nothing
            ' A fixed line is fully defined by its two points and depends on no other entity.
            aLine1 = mAlignment.Entities.AddFixedLine(startPnt1, passThruPnt)

            Dim startPnt2 As Point3d = New Point3d(1673.2168, 1361.2231, 0.0000)
            Dim endPnt2 As Point3d = New Point3d(1686.6663, 1323.4611, 0.0000)

            Dim aLine2 As Autodesk.Civil.Land.DatabaseServices.AlignmentLine = Nothing

            aLine2 = mAlignment.Entities.AddFixedLine(startPnt2, endPnt2)

            Dim aArc As Autodesk.Civil.Land.DatabaseServices.AlignmentArc = Nothing

            ' The free curve is attached by the EntityIds of both lines, so both lines must be
            ' added first; 14.405 is read as a radius because Radius is passed as the parameter
            ' type.
            aArc = mAlignment.Entities.AddFreeCurve(aLine1.EntityId, aLine2.EntityId, 14.405, _
                                                    Autodesk.Civil.Land.DatabaseServices.CurveParamType.Radius, False, _
                                                    Autodesk.Civil.Land.DatabaseServices.CurveType.PI_Curve)

            Dim startPnt3 As Point3d = New Point3d(1694.4137, 1308.6496, 0.0000)

            Dim aFloatingArc As Autodesk.Civil.Land.DatabaseServices.AlignmentArc = Nothing
            aFloatingArc = mAlignment.Entities.AddFloatingCurve(aLine2.EntityId, startPnt3, 60, False, Autodesk.Civil.Land.DatabaseServices.CurveType.PI_Curve)

            Dim midSPnt As Point3d = New Point3d(1710.0000, 1290.0000, 0.0000)
            ' The spiral attaches to the floating arc by its EntityId and is placed by startPnt3
            ' and midSPnt; reordering these calls would break the chain of ids that links line,
            ' curve and spiral.
            mAlignment.Entities.AddFixedSpiral(aFloatingArc.EntityId, startPnt3, midSPnt, _
                                               50.0, 30.0, Autodesk.Civil.Land.DatabaseServices.SpiralCurveType.OutCurve, False, Autodesk.Civil.SpiralType.Clothoid)

            tr.Commit()
        Catch ex As System.Exception
            If tr IsNot Nothing Then
                tr.Abort()
            End If
            ed.WriteMessage("Exception Message is  : " + ex.Message.ToString())
        Finally
            If tr IsNot Nothing Then
                tr.Dispose()
            End If
        End Try

    End Sub

End Class
