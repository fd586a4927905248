''' <summary>
''' The active drawing's AutoCAD and Civil documents, as the panel uses them.
''' </summary>
Public Module C3DFunctions

    Public AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document
    Public CivilDoc As Autodesk.Civil.ApplicationServices.CivilDocument

    ''' <summary>
    ''' Sets AcadDoc and CivilDoc from the active drawing; False when no drawing is open.
    ''' </summary>
    Public Function GetBaseObjects() As Boolean
        AcadDoc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        If AcadDoc Is Nothing Then
            Return False
        End If
        CivilDoc = Autodesk.Civil.ApplicationServices.CivilApplication.ActiveDocument
        Return True
    End Function
End Module
