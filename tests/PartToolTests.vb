Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports ToolBox.Wood.CutListFolderRenamer
Imports Xunit

''' <summary>Tools on a part or an assembly, run on a stand-in document the test builds.</summary>
Public Class PartToolTests

    ''' <summary>
    ''' Creates a cut-list folder feature and links it in both directions: its Parent is set and it
    ''' is added to the parent's Children, so a search from either end finds it. It then adds one
    ''' body per name, each a box at the origin with 0.1 edges. The folder is returned so the test
    ''' can read its name and bodies after the run.
    ''' </summary>
    Private Shared Function CutListFolder(parent As Feature, part As PartDoc, name As String, ParamArray bodies As String()) As Feature
        Dim folder As New Feature(part, name, "CutListFolder") With {.Parent = parent}
        parent.Children.Add(folder)
        For Each b In bodies
            folder.Bodies.Add(part.AddBody(b, {0, 0, 0}, {0.1, 0.1, 0.1}))
        Next
        Return folder
    End Function

    ''' <summary>
    ''' Expected names are built from property values joined by "-": PNummer, then Material, then a
    ''' counter padded to two digits. PNummer is already in the renamer's default list, and the test
    ''' adds Material to it. For PNummer, the configuration's "K7" wins over the document's "P12",
    ''' so Element1 becomes "K7-Eiche-01". Element2 is excluded. Element3 would get "K7-Eiche-02",
    ''' but a feature already holds that name, so it becomes "K7-Eiche-03".
    ''' </summary>
    <Fact>
    Public Sub CutListFolderRenamer_NamesFoldersAboveFirstPlaneAndTheirBodies()
        Dim swApp As New SldWorks()
        Dim part = DirectCast(swApp.NewDocument(swDocumentTypes_e.swDocPART, "Schrank.SLDPRT"), PartDoc)
        part.ConfigurationManager.ActiveConfiguration.CustomPropertyManager.Add3("PNummer", 30, "K7", 1)
        part.CustomProperties.Add3("PNummer", 30, "P12", 1)
        part.CustomProperties.Add3("Material", 30, "Eiche", 1)
        ' Only folders of the solid-body folder that comes before the first reference plane (added
        ' below) are renamed. The second solid-body folder, added after the plane, must stay
        ' unchanged.
        Dim list = part.AddFeature("Zuschnittsliste", "SolidBodyFolder")
        Dim first = CutListFolder(list, part, "Element1", "B1", "B2")
        Dim excluded = CutListFolder(list, part, "Element2", "B3")
        excluded.ExcludeFromCutList = True
        Dim third = CutListFolder(list, part, "Element3", "B4")
        ' This feature takes the name that the next counted folder would get, so the renamer has
        ' to skip to 03.
        part.AddFeature("K7-Eiche-02", "ProfileFeature")
        part.AddFeature("Ebene vorne", "RefPlane")
        Dim below = CutListFolder(part.AddFeature("Weitere Körper", "SolidBodyFolder"), part, "Element4", "B5")

        ' The constructor of ToolRun loads the settings and hooks the RunEnd counter. The settings
        ' edits below come after that load, so the load does not replace them.
        Dim run As New ToolRun(New CutListFolderRenamer.CutListFolderRenamer())
        Dim settings = DirectCast(run.Item.Settings, CutListFolderRenamerSettings)
        settings.PropertyNames.Add(New CustomProperty With {.Name = "Material"})
        settings.PropertySeperator = "-"
        ' Two digits pad the counter: 1 becomes "01" and 3 becomes "03". The padded counter is the
        ' value that ends up in "LfdNummer".
        settings.Digits = 2
        run.Run(swApp)

        ' Configuration value first, then the document's; a name in use is skipped.
        Assert.Equal("K7-Eiche-01", first.Name)
        ' Each body is named after its folder plus ".1", ".2" and so on, in the order the bodies
        ' were added.
        Assert.Equal({"K7-Eiche-01.1", "K7-Eiche-01.2"}, first.Bodies.Select(Function(b) b.Name))
        Assert.Equal("K7-Eiche-03", third.Name)
        Assert.Equal("K7-Eiche-03.1", third.Bodies.Single().Name)
        ' The full folder name goes into the folder property "Zuschnittselement" and the padded
        ' counter alone into "LfdNummer". These are the default property names that the renamer
        ' settings fall back to.
        Assert.Equal("K7-Eiche-03", third.CustomPropertyManager.Item("Zuschnittselement"))
        Assert.Equal("03", third.CustomPropertyManager.Item("LfdNummer"))
        ' Excluded folders and folders below the first plane keep their names.
        Assert.Equal(("Element2", "B3"), (excluded.Name, excluded.Bodies.Single().Name))
        Assert.Equal(("Element4", "B5"), (below.Name, below.Bodies.Single().Name))
        Assert.Empty(swApp.Messages)
        ' One RunEnd and no messages mark a run that succeeded.
        Assert.Equal(1, run.RunEnds)
    End Sub

    ''' <summary>
    ''' Two bodies with the same name make the run fail as a whole. The result is one message with
    ''' the stop icon, the folder keeps its old name, and RunEnd is still raised exactly once.
    ''' </summary>
    <Fact>
    Public Sub CutListFolderRenamer_TwoBodiesOfOneNameEndInTheErrorMessage()
        Dim swApp As New SldWorks()
        Dim part = DirectCast(swApp.NewDocument(swDocumentTypes_e.swDocPART, "Schrank.SLDPRT"), PartDoc)
        Dim folder = CutListFolder(part.AddFeature("Zuschnittsliste", "SolidBodyFolder"), part, "Element1", "Brett", "Brett")
        Dim run As New ToolRun(New CutListFolderRenamer.CutListFolderRenamer())
        run.Run(swApp)
        Assert.StartsWith("Es ist eine Fehler bei Zuschnittslistenordner umbenennen aufgetreten:", swApp.Messages.Single().Text)
        Assert.Equal(CInt(swMessageBoxIcon_e.swMbStop), swApp.Messages.Single().Icon)
        Assert.Equal("Element1", folder.Name)
        Assert.Equal(1, run.RunEnds)
    End Sub

    ''' <summary>
    ''' Hiding and unhiding act only on top-level sketches, 3D sketches and planes. The extrusion
    ''' stays visible. Its nested sketch starts hidden and stays hidden after unhiding, which shows
    ''' that child features are not walked.
    ''' </summary>
    <Fact>
    Public Sub HideThenUnhide_TopLevelSketchesAndPlanesOnly()
        Dim swApp As New SldWorks()
        Dim doc = swApp.NewDocument(swDocumentTypes_e.swDocASSEMBLY, "Baugruppe.SLDASM")
        Dim shown = {doc.AddFeature("Skizze1", "ProfileFeature"), doc.AddFeature("3DSkizze1", "3DProfileFeature"), doc.AddFeature("Ebene vorne", "RefPlane")}
        Dim other = doc.AddFeature("Extrusion1", "Extrusion")
        Dim nested As New Feature(doc, "Skizze2", "ProfileFeature") With {.Parent = other, .Visible = False}
        other.Children.Add(nested)

        Dim hide As New ToolRun(New HideUnhideSketchPlane.HideSketchPlane())
        hide.Run(swApp)
        Assert.All(shown, Sub(f) Assert.False(f.Visible))
        Assert.True(other.Visible)
        Assert.Equal({2555}, doc.Extension.Commands)

        Dim unhide As New ToolRun(New HideUnhideSketchPlane.UnhideSketchPlane())
        unhide.Run(swApp)
        Assert.All(shown, Sub(f) Assert.True(f.Visible))
        Assert.False(nested.Visible)
        Assert.Equal((1, 1), (hide.RunEnds, unhide.RunEnds))
        Assert.Empty(swApp.Messages)
    End Sub

    ''' <summary>
    ''' Every display state of the part is removed. SaveFlag is set, so the document counts as
    ''' changed.
    ''' </summary>
    <Fact>
    Public Sub ClearDisplayState_OnAPartRemovesItsStates()
        Dim swApp As New SldWorks()
        Dim part = DirectCast(swApp.NewDocument(swDocumentTypes_e.swDocPART, "Brett.SLDPRT"), PartDoc)
        part.AddBody("Brett", {0, 0, 0}, {1, 1, 1})
        part.DisplayStates.AddRange({"Anzeigestatus-1", "Anzeigestatus-2"})
        Dim run As New ToolRun(New ClearDisplayState.ClearDisplayState())
        run.Run(swApp)
        Assert.Empty(part.DisplayStates)
        Assert.True(part.SaveFlag)
        Assert.Empty(swApp.Messages)
        Assert.Equal(1, run.RunEnds)
    End Sub

    ''' <summary>
    ''' Side appears twice, once as a lightweight component. Shelf is added lightweight, and the
    ''' third part refuses to have its display states removed. The first run is answered No and must
    ''' leave every state and both lightweight components as they were.
    ''' </summary>
    <Fact>
    Public Sub ClearDisplayState_OnAnAssemblyEachPartOnceAfterYes()
        Dim swApp As New SldWorks()
        Dim asm = DirectCast(swApp.NewDocument(swDocumentTypes_e.swDocASSEMBLY, "Schrank.SLDASM"), AssemblyDoc)
        Dim side As New PartDoc(swApp, "Seite.SLDPRT")
        Dim shelf As New PartDoc(swApp, "Boden.SLDPRT")
        Dim locked As New PartDoc(swApp, "Rückwand.SLDPRT") With {.DisplayStatesRemovable = False}
        For Each p In {side, shelf, locked}
            p.AddBody("Körper", {0, 0, 0}, {1, 1, 1})
            p.DisplayStates.Add("Anzeigestatus-1")
        Next
        asm.AddComponent(side)
        asm.AddComponent(side, lightweight:=True)
        asm.AddComponent(shelf, lightweight:=True)
        asm.AddComponent(locked)

        ' No: nothing is touched.
        swApp.MessageAnswers.Enqueue(swMessageBoxResult_e.swMbHitNo)
        Dim run As New ToolRun(New ClearDisplayState.ClearDisplayState())
        run.Run(swApp)
        Assert.Equal(1, side.DisplayStates.Count)
        Assert.Equal(2, asm.GetLightWeightComponentCount())

        ' Yes: every part is opened, cleared once and closed; a failure is named.
        run.Run(swApp)
        Assert.Empty(side.DisplayStates)
        Assert.Empty(shelf.DisplayStates)
        ' Side appears twice in the assembly but is cleared once, so each part is handled once,
        ' not each component.
        Assert.Equal((1, 1), (side.DisplayStateRemovals, shelf.DisplayStateRemovals))
        Assert.Equal(0, asm.GetLightWeightComponentCount())
        ' The lightweight components are resolved, and every part the tool opened is closed again.
        ' Only the assembly is left open.
        Assert.Equal({asm}, swApp.Documents)
        Assert.Equal("Anzeigestatus von Rückwand.SLDPRT konnte nicht gelöscht werden.", swApp.Messages.Last().Text)
        ' One RunEnd per run, including the run that was answered No.
        Assert.Equal(2, run.RunEnds)
    End Sub

    ''' <summary>
    ''' A part without bodies gets a message saying so, and RunEnd still fires.
    ''' </summary>
    <Fact>
    Public Sub ClearDisplayState_WithoutAnyBodySaysSo()
        Dim swApp As New SldWorks()
        swApp.NewDocument(swDocumentTypes_e.swDocPART, "Leer.SLDPRT")
        Dim run As New ToolRun(New ClearDisplayState.ClearDisplayState())
        run.Run(swApp)
        Assert.Equal("Es ist kein Körper vorhanden.", swApp.Messages.Single().Text)
        Assert.Equal(1, run.RunEnds)
    End Sub

    ''' <summary>
    ''' Vector {0,2,0} is drawn from the origin to {0,0.2,0}, so it is scaled by 0.1. The point
    ''' becomes a single segment with a start and no end. For the transform, the first nine values
    ''' are the rotation and the next three the origin {1,2,3}. Its first row {0,1,0} turns the x
    ''' axis into +Y, which ends at {1,2.1,3}. The row {-1,0,0} turns y into -X, which ends at
    ''' {0.9,2,3}. Z stays, which ends at {1,2,3.1}. Each axis is 0.1 long.
    ''' </summary>
    <Fact>
    Public Sub Visualize_DrawsVectorPointAndTransformAs3DSketches()
        Dim swApp As New SldWorks()
        Dim part = swApp.NewDocument(swDocumentTypes_e.swDocPART, "Teil.SLDPRT")
        Dim mathUtil = DirectCast(swApp.GetMathUtility(), MathUtility)
        Dim visualize As New Visualize(swApp, part)

        visualize.CreateVector(DirectCast(mathUtil.CreateVector(New Double() {0, 2, 0}), MathVector))
        visualize.CreatePoint(DirectCast(mathUtil.CreatePoint(New Double() {0.1, 0.2, 0.3}), MathPoint))
        visualize.CreateTransForm(DirectCast(mathUtil.CreateTransform(New Double() {0, 1, 0, -1, 0, 0, 0, 0, 1, 1, 2, 3, 1}), MathTransform))

        Dim sketches = part.Features.ToList()
        Assert.All(sketches, Sub(f) Assert.Equal("3DProfileFeature", f.GetTypeName2()))
        ' The transform's sketch would be named "-Normal" too; the host keeps it under its own name.
        Assert.Equal({"-Normal", "-Punkt", "3DSkizze1"}, sketches.Select(Function(f) f.Name))
        Assert.Equal(New Double() {0, 0.2, 0}, sketches(0).Segments.Single().End)
        Assert.Equal(New Double() {0.1, 0.2, 0.3}, sketches(1).Segments.Single().Start)
        Assert.Null(sketches(1).Segments.Single().End)
        ' The ends are rounded to nine places because sums such as 2 + 0.1 are not exact in binary
        ' floating point.
        Assert.Equal({New Double() {1, 2.1, 3}, New Double() {0.9, 2, 3}, New Double() {1, 2, 3.1}}, sketches(2).Segments.Select(Function(s) s.End.Select(Function(v) Math.Round(v, 9)).ToArray()))
        Assert.All(sketches(2).Segments, Sub(s) Assert.Equal(New Double() {1, 2, 3}, s.Start))
    End Sub

End Class
