''' <summary>
''' Each test opens a drawing of two corridors sharing the code Crown in the API stand-in, runs the
''' ExportForConstruction command and works the panel it opens.
''' </summary>
Public Class ExportForConstructionTests
    Implements IDisposable

    Const Drawing As String = "layer Markings" & vbLf &
        "layer Edges" & vbLf &
        "layer Crowns" & vbLf &
        "style EdgeStyle Edges" & vbLf &
        "style CrownStyle Crowns" & vbLf &
        "corridor Road_A" & vbLf &
        "featureline ETW EdgeStyle 0,0,0 10,0,0" & vbLf &
        "featureline Crown CrownStyle 0,5,0 10,5,0" & vbLf &
        "baseline" & vbLf &
        "featureline ETW EdgeStyle 10,0,0 20,0,1" & vbLf &
        "corridor Road_B" & vbLf &
        "featureline Crown CrownStyle 10,5,0 20,5,1" & vbLf &
        "featureline Ditch EdgeStyle 0,-5,0 20,-5,0" & vbLf

    ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ReadOnly Panel As ExportForConstruction.UC_ExportMarkeringen

    Public Sub New()
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "drawing.txt"), Drawing)
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Open(Path.Combine(Folder, "drawing.txt"))
        Call New ExportForConstruction.Commands().ExportForConstruction()
        Panel = Application.OpenForms.OfType(Of Autodesk.AutoCAD.Windows.PaletteSet)().Single().Controls.OfType(Of ExportForConstruction.UC_ExportMarkeringen)().Single()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Panel.ParentForm.Close()
        Directory.Delete(Folder, True)
    End Sub

    Private Function Find(Of T As Control)(Name As String) As T
        Return CType(Panel.Controls(Name), T)
    End Function

    Private Function Codes() As String()
        Return Find(Of ListView)("LST_Codes").Items.Cast(Of ListViewItem)().Select(Function(Item) Item.Text).ToArray()
    End Function

    Private Sub Check(ParamArray Names As String())
        For Each Item As ListViewItem In Find(Of ListView)("LST_Codes").Items
            Item.Checked = Names.Contains(Item.Text)
        Next
    End Sub

    ''' <summary>The active drawing's polylines, as the stand-in prints them.</summary>
    Private Shared Function Polylines() As String()
        Return Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Database.ToString().
            Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(Line) Line.StartsWith("polyline")).ToArray()
    End Function

    Private Shared Function Field(Owner As Object, Type As Type, Name As String) As Object
        Return Type.GetField(Name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Owner)
    End Function

    ''' <summary>
    ''' Clicks a button of the panel; the message boxes that it shows (MsgBox is modal) are closed
    ''' by a timer, and their texts returned. A save dialog that it opens is given FileName and
    ''' confirmed.
    ''' </summary>
    Private Function Click(Name As String, Optional FileName As String = Nothing) As List(Of String)
        Dim Messages As New List(Of String)
        Dim Dialog As Object = Panel.GetType().GetProperty("SaveFileDialog2", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Panel)
        Dim NameBox As ComboBox = Field(Dialog, GetType(FileDialog), "fileNameComboBox")
        Using Closer As New Timer With {.Interval = 50}
            AddHandler Closer.Tick,
                Sub()
                    For Each Box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(Open) Open.GetType().Name = "MessageBoxForm").ToList()
                        Messages.Add(Field(Box, Box.GetType(), "msgbox_text"))
                        Box.Close()
                    Next
                    If NameBox.Visible Then
                        NameBox.Text = FileName
                        CType(Field(Dialog, GetType(FileDialog), "openSaveButton"), Button).PerformClick()
                    End If
                End Sub
            Closer.Start()
            Find(Of Button)(Name).PerformClick()
        End Using
        Return Messages
    End Function

    <Fact>
    Public Sub StartListsEveryCorridor()
        Assert.Equal({"---", "All Corridors", "Road_A", "Road_B"}, Find(Of ComboBox)("CBO_Corridors").Items.Cast(Of String)())
        Assert.Equal("---", Find(Of ComboBox)("CBO_Corridors").SelectedItem)
        Assert.Empty(Codes())
    End Sub

    <Fact>
    Public Sub ChoosingACorridorListsItsCodesUnchecked()
        Find(Of ComboBox)("CBO_Corridors").SelectedItem = "Road_B"
        Assert.Equal({"Crown", "Ditch"}, Codes())
        Assert.True(Find(Of ListView)("LST_Codes").CheckBoxes)

        Find(Of ListView)("LST_Codes").Items(0).Checked = True
        Find(Of ComboBox)("CBO_Corridors").SelectedItem = "All Corridors"
        Assert.Equal({"ETW", "Crown", "Ditch"}, Codes())
        Assert.DoesNotContain(Find(Of ListView)("LST_Codes").Items.Cast(Of ListViewItem)(), Function(Item) Item.Checked)
    End Sub

    <Fact>
    Public Sub ExistingLayerBoxShowsTheDrawingsLayers()
        Find(Of CheckBox)("CHK_ExistingLayer").Checked = True
        Assert.True(Find(Of ComboBox)("CBO_ACADLayer").Visible)
        Assert.Equal({"0", "Markings", "Edges", "Crowns"}, Find(Of ComboBox)("CBO_ACADLayer").Items.Cast(Of String)())

        Find(Of CheckBox)("CHK_ExistingLayer").Checked = False
        Assert.False(Find(Of ComboBox)("CBO_ACADLayer").Visible)
        Assert.Empty(Find(Of ComboBox)("CBO_ACADLayer").Items)
    End Sub

    <Fact>
    Public Sub ExportOfOneCorridorCollectsItsCheckedCodes()
        Find(Of ComboBox)("CBO_Corridors").SelectedItem = "Road_A"
        Check("ETW")

        Assert.Empty(Click("BTN_Export"))
        Assert.Equal({"polyline 0 0,0,0 10,0,0", "polyline 0 10,0,0 20,0,1"}, Polylines())

        Check("Crown")
        Find(Of CheckBox)("CHK_ExistingLayer").Checked = True
        Find(Of ComboBox)("CBO_ACADLayer").SelectedItem = "Markings"
        Assert.Empty(Click("BTN_Export"))
        Assert.Equal("polyline Markings 0,5,0 10,5,0", Polylines().Last())
    End Sub

    <Fact>
    Public Sub ExportOfAllCorridorsPutsPolylinesOnTheStylesOrTheChosenLayer()
        Find(Of ComboBox)("CBO_Corridors").SelectedItem = "All Corridors"
        Check("Crown")
        Assert.Empty(Click("BTN_Export"))
        Assert.Equal({"polyline Crowns 0,5,0 10,5,0", "polyline Crowns 10,5,0 20,5,1"}, Polylines())

        Check("Ditch")
        Find(Of CheckBox)("CHK_ExistingLayer").Checked = True
        Find(Of ComboBox)("CBO_ACADLayer").SelectedItem = "Markings"
        Assert.Empty(Click("BTN_Export"))
        Assert.Equal("polyline Markings 0,-5,0 20,-5,0", Polylines().Last())
    End Sub

    <Fact>
    Public Sub ExportWithExistingLayerCheckedAndNoneChosenUsesTheStylesLayer()
        Find(Of ComboBox)("CBO_Corridors").SelectedItem = "All Corridors"
        Check("Crown")
        Find(Of CheckBox)("CHK_ExistingLayer").Checked = True

        Assert.Empty(Click("BTN_Export"))
        Assert.Equal({"polyline Crowns 0,5,0 10,5,0", "polyline Crowns 10,5,0 20,5,1"}, Polylines())
    End Sub

    <Fact>
    Public Sub JoinJoinsOnlyPolylinesWhoseEndsMeet()
        Find(Of ComboBox)("CBO_Corridors").SelectedItem = "All Corridors"
        Check("ETW", "Crown", "Ditch")
        Find(Of CheckBox)("CHK_Join").Checked = True

        Assert.Equal({"Export For Construction completed succesfully!"}, Click("BTN_Export"))
        Assert.Equal({"polyline Edges 0,0,0 10,0,0 20,0,1", "polyline Crowns 0,5,0 10,5,0 20,5,1", "polyline Edges 0,-5,0 20,-5,0"}, Polylines())
    End Sub

    <Fact>
    Public Sub SaveInANewDrawingWritesTheExportedPolylinesThere()
        Dim NewDrawing As String = Path.Combine(Folder, "new.txt")
        Find(Of CheckBox)("CHK_NewDrawing").Checked = True
        Click("BTN_CreateDWG", NewDrawing)
        Assert.Equal(NewDrawing, Find(Of TextBox)("TXT_NewDWG").Text)
        Find(Of ComboBox)("CBO_Corridors").SelectedItem = "Road_A"
        Check("ETW", "Crown")
        Find(Of CheckBox)("CHK_Join").Checked = True

        Assert.Equal({"Export For Construction completed succesfully!"}, Click("BTN_Export"))
        Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.Open(NewDrawing)
        Assert.Equal({"polyline 0 0,0,0 10,0,0 20,0,1", "polyline 0 0,5,0 10,5,0"}, Polylines())
    End Sub

    <Fact>
    Public Sub SaveInANewDrawingWithNoPathShowsTheErrorAndWritesNothing()
        Find(Of CheckBox)("CHK_NewDrawing").Checked = True
        Find(Of ComboBox)("CBO_Corridors").SelectedItem = "Road_A"
        Check("ETW")

        Assert.Single(Click("BTN_Export"))
        Assert.Equal({Path.Combine(Folder, "drawing.txt")}, Directory.GetFiles(Folder))
    End Sub
End Class
