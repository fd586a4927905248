' Windows Forms user control that exports Civil 3D corridor feature lines as 3D polylines for
' construction. Loading fills a corridor combo box with a "---" placeholder, an "All Corridors"
' entry and the corridor names. Choosing an entry fills a checkbox list with feature line code
' names, and checking CHK_ExistingLayer fills a layer list. The export button turns the
' main-baseline feature lines of each checked code into Polyline3d entities in one transaction and
' gathers their ids. It can then join those polylines and write the remaining ones to a new
' drawing, with each handler locking the active document around its transactions.
Option Explicit On
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices.Core
Imports Autodesk.Civil.DatabaseServices
Imports Autodesk.Civil.DatabaseServices.Styles
Imports Autodesk.Civil.ApplicationServices
Imports System
Public Class UC_ExportMarkeringen

    Private Sub UC_ExportMarkeringen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' Applies the same visibility rule as CHK_ExistingLayer_CheckedChanged, so the form
            ' opens matching whatever checkbox state was set beforehand.
            If CHK_ExistingLayer.Checked = False Then
                Label5.Visible = False
                CBO_ACADLayer.Visible = False
            Else
                Label5.Visible = True
                CBO_ACADLayer.Visible = True
            End If


            CBO_Corridors.Items.Clear()
            LST_Codes.Items.Clear()
            ' The layer list starts empty here and is filled only by
            ' CHK_ExistingLayer_CheckedChanged when the box becomes checked.
            CBO_ACADLayer.Items.Clear()
            ' Both fixed entries are later compared as plain text against SelectedItem, so a
            ' corridor whose name equals "All Corridors" would be handled as the all-corridors
            ' choice.
            CBO_Corridors.Items.Add("---")
            CBO_Corridors.Items.Add("All Corridors")
            LBL_Exporting.Visible = False


            ' Corridor names are added only when C3DFunctions.GetBaseObjects returns True;
            ' otherwise the combo holds just the two fixed entries.
            If C3DFunctions.GetBaseObjects() = True Then
                ' Objects are only opened for read, so the transaction ends without Commit and
                ' nothing is written.
                Dim oDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = C3DFunctions.AcadDoc.LockDocument()
                Using acTrans2 As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction()
                    Dim Corridor As Corridor
                    For Each corrId As ObjectId In C3DFunctions.CivilDoc.CorridorCollection
                        Corridor = acTrans2.GetObject(corrId, OpenMode.ForRead)
                        CBO_Corridors.Items.Add(Corridor.Name)
                    Next
                End Using
                oDocLock.Dispose()
            End If

            ' Selecting "---" raises SelectedIndexChanged, which takes the single-corridor branch
            ' and looks for a corridor named "---"; normally none matches, so LST_Codes stays
            ' empty until a real choice is made.
            CBO_Corridors.SelectedItem = "---"
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub CHK_ExistingLayer_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CHK_ExistingLayer.CheckedChanged

        If CHK_ExistingLayer.Checked = True Then
            Label5.Visible = True
            CBO_ACADLayer.Visible = True
            ' Layer names are appended each time the box is checked; the Else branch clears them
            ' on uncheck, so toggling does not build up duplicates.
            Dim oDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = C3DFunctions.AcadDoc.LockDocument()
            Using acTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction()
                Dim Acaddb As Database = C3DFunctions.AcadDoc.Database
                Dim lyrTbl As LayerTable
                lyrTbl = acTrans.GetObject(Acaddb.LayerTableId, OpenMode.ForRead)

                Dim lyrTblRec As LayerTableRecord
                For Each lyrId As ObjectId In lyrTbl
                    lyrTblRec = acTrans.GetObject(lyrId, OpenMode.ForRead)
                    CBO_ACADLayer.Items.Add(lyrTblRec.Name)
                Next
            End Using
            oDocLock.Dispose()
        Else
            Label5.Visible = False
            CBO_ACADLayer.Visible = False
            CBO_ACADLayer.Items.Clear()
        End If
    End Sub


    Private Sub CBO_Corridors_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CBO_Corridors.SelectedIndexChanged

        Try
            LST_Codes.Items.Clear()
            ' Checkboxes are required because BTN_Export_Click decides which codes to export from
            ' each item's Checked flag.
            LST_Codes.CheckBoxes = True

            If C3DFunctions.GetBaseObjects() = True Then
                Dim oDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = C3DFunctions.AcadDoc.LockDocument()
                Using acTrans As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction()

                    ' Any entry other than "All Corridors", including "---", lists the codes of
                    ' the corridor whose Name matches the selected text, without a duplicate
                    ' check.
                    If CBO_Corridors.SelectedItem <> "All Corridors" Then
                        Dim Corridor As Corridor
                        For Each corrId As ObjectId In C3DFunctions.CivilDoc.CorridorCollection
                            Corridor = acTrans.GetObject(corrId, OpenMode.ForRead)
                            If Corridor.Name = CBO_Corridors.SelectedItem.ToString Then
                                Dim fCodes As FeatureLineCodeInfoCollection = Corridor.FeatureLineCodeInfos
                                For Each fCode As FeatureLineCodeInfo In fCodes
                                    LST_Codes.Items.Add(fCode.CodeName)
                                Next
                            End If
                        Next
                    Else
                        ' All corridors: codes are merged into one list, skipping names already
                        ' present. Example: corridor 1 with codes A, B and corridor 2 with B, C
                        ' give the list A, B, C.
                        For Each corrId As ObjectId In C3DFunctions.CivilDoc.CorridorCollection
                            Dim Corridor As Corridor = acTrans.GetObject(corrId, OpenMode.ForRead)
                            Dim fCodes As FeatureLineCodeInfoCollection = Corridor.FeatureLineCodeInfos
                            For Each fCode As FeatureLineCodeInfo In fCodes
                                ' The empty-list case adds directly; the scan below would reach
                                ' the same result, since it finds no match in an empty list.
                                If LST_Codes.Items.Count = 0 Then
                                    LST_Codes.Items.Add(fCode.CodeName)
                                Else
                                    Dim dubb As Boolean = False
                                    ' Linear scan over item text that stops at the first equal
                                    ' name, so the cost grows with the number of codes times the
                                    ' list length.
                                    For i As Integer = 0 To LST_Codes.Items.Count - 1
                                        Dim fcodeLIST As String = LST_Codes.Items.Item(i).Text
                                        If fCode.CodeName = fcodeLIST Then
                                            dubb = True
                                            Exit For
                                        End If
                                    Next
                                    If dubb = False Then
                                        LST_Codes.Items.Add(fCode.CodeName)
                                    End If
                                End If
                            Next
                        Next
                    End If

                End Using
                oDocLock.Dispose()
            End If
            ' Items start unchecked so the user picks codes explicitly; exporting with nothing
            ' checked creates no polylines.
            For Each lv As ListViewItem In LST_Codes.Items
                lv.Checked = False
            Next
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    Private Sub BTN_Export_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BTN_Export.Click

        ' Collects the id of each Polyline3d created by the export; both the join step and the
        ' new-drawing step work from this collection after the export transaction ends.
        Dim AllPolName As New ObjectIdCollection
        LBL_Exporting.Visible = True
        Try
            Dim FL3Dpline As Polyline3d = Nothing
            Dim FeatureLineCodeName As String = ""
            ' One lock and one transaction cover the whole export, so if any step throws, the
            ' Using block disposes the transaction without Commit and the created polylines and
            ' layer changes are rolled back.
            Using oDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = C3DFunctions.AcadDoc.LockDocument(),
                  tr As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction()
                Dim Acaddb As Database = C3DFunctions.AcadDoc.Database
                Dim blkTbl As BlockTable
                blkTbl = tr.GetObject(Acaddb.BlockTableId, OpenMode.ForRead)
                Dim ModelSpaceRecord As BlockTableRecord = tr.GetObject(blkTbl(BlockTableRecord.ModelSpace), OpenMode.ForWrite)
                Dim Corridor As Corridor
                For Each corrId As ObjectId In C3DFunctions.CivilDoc.CorridorCollection
                    Dim PolyName As ObjectId
                    Corridor = tr.GetObject(corrId, OpenMode.ForRead)
                    ' In the single-corridor branch a chosen existing layer is applied; otherwise the
                    ' polylines keep the layer they were exported on.
                    If CBO_Corridors.SelectedItem <> "All Corridors" Then
                        If Corridor.Name = CBO_Corridors.SelectedItem.ToString Then
                            For m As Integer = 0 To LST_Codes.Items.Count - 1
                                If LST_Codes.Items(m).Checked = True Then
                                    FeatureLineCodeName = LST_Codes.Items(m).Text
                                    ' Only each baseline's MainBaselineFeatureLines are searched,
                                    ' and a collection matches by exact CodeName text; each
                                    ' feature line can export to several polylines, all of which
                                    ' are collected.
                                    For Each PBL As Baseline In Corridor.Baselines
                                        Dim BFLmap As FeatureLineCollectionMap = PBL.MainBaselineFeatureLines.FeatureLineCollectionMap
                                        For Each pointCollection As FeatureLineCollection In BFLmap
                                            If pointCollection.FeatureLineCodeInfo.CodeName = FeatureLineCodeName Then
                                                For Each fLine As CorridorFeatureLine In pointCollection
                                                    For Each PolyName In fLine.ExportAsPolyline3dCollection
                                                        ' GetObject without a transaction argument opens
                                                        ' through the document's top transaction tr, so the
                                                        ' layer change is committed or discarded together
                                                        ' with the export.
                                                        FL3Dpline = PolyName.GetObject(OpenMode.ForWrite)
                                                        ' CStr of an unselected item gives Nothing, which VB
                                                        ' compares equal to "", so with no layer chosen the
                                                        ' polyline keeps the layer the export gave it.
                                                        If CHK_ExistingLayer.Checked = True AndAlso CStr(CBO_ACADLayer.SelectedItem) <> "" Then
                                                            FL3Dpline.Layer = CBO_ACADLayer.SelectedItem.ToString
                                                        End If
                                                        AllPolName.Add(PolyName)
                                                    Next
                                                Next
                                            End If
                                        Next
                                    Next
                                End If
                            Next
                        End If
                    Else
                        ' The outer corridor loop is not filtered in this branch, so the checked
                        ' codes are exported from every corridor that has them.
                        For m As Integer = 0 To LST_Codes.Items.Count - 1
                            If LST_Codes.Items(m).Checked = True Then
                                FeatureLineCodeName = LST_Codes.Items(m).Text
                                For Each PBL As Baseline In Corridor.Baselines
                                    Dim BFLmap As FeatureLineCollectionMap = PBL.MainBaselineFeatureLines.FeatureLineCollectionMap
                                    For Each pointCollection As FeatureLineCollection In BFLmap
                                        If pointCollection.FeatureLineCodeInfo.CodeName = FeatureLineCodeName Then
                                            For Each fLine As CorridorFeatureLine In pointCollection
                                                For Each PolyName In fLine.ExportAsPolyline3dCollection
                                                    AllPolName.Add(PolyName)
                                                    FL3Dpline = PolyName.GetObject(OpenMode.ForWrite)
                                                    ' Here the chosen layer is used when one is
                                                    ' selected; otherwise the layer comes from the plan
                                                    ' display style of the feature line's
                                                    ' FeatureLineStyle, so the style layer replaces the
                                                    ' exported one.
                                                    If CHK_ExistingLayer.Checked = True Then
                                                        If CStr(CBO_ACADLayer.SelectedItem) <> "" Then
                                                            FL3Dpline.Layer = CBO_ACADLayer.SelectedItem.ToString
                                                        Else
                                                            Dim fStyle As FeatureLineStyle
                                                            fStyle = tr.GetObject(fLine.StyleId, OpenMode.ForRead)
                                                            FL3Dpline.Layer = fStyle.GetFeatureLineDisplayStylePlan.Layer
                                                        End If
                                                    Else
                                                        Dim fStyle As FeatureLineStyle
                                                        fStyle = tr.GetObject(fLine.StyleId, OpenMode.ForRead)
                                                        FL3Dpline.Layer = fStyle.GetFeatureLineDisplayStylePlan.Layer
                                                    End If

                                                Next
                                            Next
                                        End If
                                    Next
                                Next
                            End If
                        Next
                    End If
                Next
                ' Commit happens only after all corridors are processed; from here on the ids in
                ' AllPolName refer to committed entities.
                tr.Commit()
            End Using
        Catch ex As Exception
            MsgBox(ex.Message)
            ' The label is hidden here because Return leaves the method before the join and
            ' new-drawing steps.
            LBL_Exporting.Visible = False
            Return
        End Try

        ' The join phase runs after the export transaction has been committed, on the ids that were
        ' collected. An export step that showed an error returned above.
        If CHK_Join.Checked = True Then
            Try
                Dim RemoveOBJs As New ObjectIdCollection
                ' Walks a copy of AllPolName, from which absorbed ids are removed as it goes.
                For Each polID As ObjectId In AllPolName.Cast(Of ObjectId)().ToArray()
                    ' Skipping ids no longer in AllPolName keeps polylines erased by an earlier
                    ' join from being opened as bases.
                    If Not AllPolName.Contains(polID) Then Continue For
                    Dim oDocLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = C3DFunctions.AcadDoc.LockDocument()
                    Using acTrans1 As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction()
                        Dim entBase As Autodesk.AutoCAD.DatabaseServices.Entity = acTrans1.GetObject(polID, OpenMode.ForRead)
                        ' Tries to join each other remaining id into the base in index order.
                        ' After a success the base is longer, so later ids may connect to its new
                        ' end, but earlier ids that failed are not retried for this base.
                        For i As Integer = 0 To AllPolName.Count - 1
                            ' A join that cannot be made raises an exception here; the empty Catch
                            ' treats it as not joinable and moves on, leaving both polylines in
                            ' place.
                            Try
                                Dim entTojoin As ObjectId = AllPolName(i)
                                If entTojoin <> polID Then
                                    ' Each attempt gets its own nested transaction, so a failed
                                    ' join is discarded alone while joins already committed into
                                    ' the base are kept.
                                    Using acTrans2 As Transaction = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.TransactionManager.StartTransaction()
                                        Dim entToAdd As Autodesk.AutoCAD.DatabaseServices.Entity = acTrans2.GetObject(entTojoin, OpenMode.ForRead)
                                        Dim entJoinBase As Autodesk.AutoCAD.DatabaseServices.Entity = acTrans2.GetObject(polID, OpenMode.ForWrite)
                                        entJoinBase.JoinEntity(entToAdd)
                                        ' The absorbed polyline is upgraded to write only after a
                                        ' successful join, then erased and queued in RemoveOBJs
                                        ' for removal from AllPolName.
                                        entToAdd.UpgradeOpen()
                                        entToAdd.Erase()
                                        RemoveOBJs.Add(entTojoin)
                                        acTrans2.Commit()
                                    End Using
                                End If
                            Catch ex As Exception

                            End Try
                        Next i
                        entBase = Nothing
                        ' Committing the outer transaction makes the nested joins and erasures for
                        ' this base final.
                        acTrans1.Commit()
                    End Using
                    oDocLock.Dispose()

                    ' Erased ids are removed only after the index loop has finished, so the loop
                    ' above does not shift while AllPolName is being read by index, and they are
                    ' not used as join bases later.
                    For Each objitem As ObjectId In RemoveOBJs
                        AllPolName.Remove(objitem)
                    Next
                    RemoveOBJs.Clear()
                Next

                ' The completion message is shown only on the join path; with join unchecked the
                ' label is just hidden.
                MsgBox("Export For Construction completed succesfully!")
                LBL_Exporting.Visible = False
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Else
            LBL_Exporting.Visible = False
        End If

        ' With "Save in a New Drawing" checked, the collected polylines are also written into a new
        ' drawing at the path in TXT_NewDWG.
        If CHK_NewDrawing.Checked = True Then
            Try
                ' Wblock copies the ids still in AllPolName into a new database, using
                ' Point3d.Origin as the base point; with join checked, polylines erased by joining
                ' are no longer in the collection. This step also runs when the join step reported
                ' an error.
                Using NewDb As Database = C3DFunctions.AcadDoc.Database.Wblock(AllPolName, Autodesk.AutoCAD.Geometry.Point3d.Origin)
                    NewDb.SaveAs(TXT_NewDWG.Text, DwgVersion.Current)
                End Using
            Catch ex As Exception
                ' Any failure from Wblock or SaveAs, including one caused by the path in
                ' TXT_NewDWG, is only reported in a message box.
                MsgBox(ex.Message)
            End Try
        End If
    End Sub

    Private Sub CHK_NewDrawing_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CHK_NewDrawing.CheckedChanged
        If CHK_NewDrawing.Checked Then
            TXT_NewDWG.Visible = True
            ' The path is cleared on every toggle, so turning the option back on needs a new
            ' choice through BTN_CreateDWG.
            TXT_NewDWG.Text = ""
            BTN_CreateDWG.Visible = True
        Else
            TXT_NewDWG.Visible = False
            TXT_NewDWG.Text = ""
            BTN_CreateDWG.Visible = False
        End If
    End Sub

    Private Sub BTN_CreateDWG_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BTN_CreateDWG.Click
        ' A cancelled dialog leaves TXT_NewDWG unchanged.
        If SaveFileDialog2.ShowDialog() = DialogResult.OK Then
            TXT_NewDWG.Text = SaveFileDialog2.FileName
        End If
    End Sub
End Class
