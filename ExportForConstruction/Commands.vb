''' <summary>
''' The command that opens the panel in a palette.
''' </summary>
Public Class Commands

    <Autodesk.AutoCAD.Runtime.CommandMethod("ExportForConstruction")>
    Public Sub ExportForConstruction()
        Dim Palette As New Autodesk.AutoCAD.Windows.PaletteSet("Export For Construction")
        Palette.Add("Export For Construction", New UC_ExportMarkeringen)
        Palette.Visible = True
    End Sub
End Class
