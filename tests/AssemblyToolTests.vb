' Three page-driven assembly tools are exercised on the in-memory host: creating plates, mitering
' and butt-joining. Each test lays out boards as boxes in a fresh assembly and selects faces,
' planes or components. It then fills page controls, looked up by number, and closes the page or
' calls the handler's OnClose and AfterClose itself. Last, it checks the features, saved settings,
' host messages and RunEnds. xUnit builds a new instance of the class for every test, so swApp and
' asm start empty each time, and Dispose clears the settings a test may have saved.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports ToolBox.Wood.CreatePlates
Imports Xunit

''' <summary>
''' Page-driven tools in an assembly. The test plays the host: it selects as the user does, sets
''' the page's controls and closes the page, which calls OnClose and AfterClose.
''' </summary>
Public Class AssemblyToolTests
    Implements IDisposable

    ''' <summary>
    ''' One host per test instance, so documents, pages and message boxes from one test never reach
    ''' another.
    ''' </summary>
    Private ReadOnly swApp As New SldWorks()
    ''' <summary>
    ''' Created as a field initializer, so the assembly is the host's active document before any
    ''' ToolRun starts.
    ''' </summary>
    Private ReadOnly asm As AssemblyDoc = DirectCast(swApp.NewDocument(swDocumentTypes_e.swDocASSEMBLY, "Schrank.SLDASM"), AssemblyDoc)

    ''' <summary>A board from xMin to xMax, 0.1 deep and 0.02 thick, placed in the assembly.</summary>
    Private Function Board(name As String, xMin As Double, xMax As Double) As Component2
        ' The part title ends in .SLDPRT, so the host's ActivateDoc3 can find the part by title
        ' among the components of the open assembly.
        Dim part As New PartDoc(swApp, name & ".SLDPRT")
        ' The two points bound the box: Board("Korpus", 0, 0.6) gives a body 0.6 long, 0.1 deep
        ' and 0.02 thick.
        part.AddBody(name, {xMin, 0, 0}, {xMax, 0.1, 0.02})
        Return asm.AddComponent(part)
    End Function

    ''' <summary>A run that changed a setting saved the settings file.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Without this, an offset saved by one test (0.02 below) would become the start value of
        ' another, such as the 0.03 expected after Cancel.
        Host.DeleteSettings()
    End Sub

    ''' <summary>
    ''' Single() requires the part to have exactly one body; Component is set so the face is tied to
    ''' this placed instance and not only to the part.
    ''' </summary>
    Private Shared Function FaceOf(comp As Component2, axis As Integer, positive As Boolean) As Face2
        Dim face = DirectCast(comp.Document, PartDoc).Bodies.Single().BoxFace(axis, positive)
        face.Component = comp
        Return face
    End Function

    ''' <summary>
    ''' Handed straight to Handler.OnClose to act as the user pressing Escape without going through
    ''' page.Close.
    ''' </summary>
    Private Const Escape As Integer = swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_UserEscape

    ''' <summary>
    ''' Reads a private instance field by reflection so handler state can be checked after OnClose;
    ''' a renamed field fails only at run time, with GetField returning Nothing.
    ''' </summary>
    Private Shared Function Field(Of T)(handler As Object, name As String) As T
        Return DirectCast(handler.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(handler), T)
    End Function

    <Fact>
    Public Sub CreatePlates_OkMakesAPlateForEachPreselectedFace()
        Dim comp = Board("Korpus", 0, 0.6)
        Dim faces = {FaceOf(comp, 1, True), FaceOf(comp, 0, True)}
        ' Select4 with False starts a new selection and True appends, so the faces are picked in
        ' order.
        faces(0).Select4(False, Nothing)
        faces(1).Select4(True, Nothing)
        ' The component is appended as well, yet the selection box below counts only the 2 faces.
        comp.Select(True)
        Dim run As New ToolRun(New CreatePlates.CreatePlates())
        Dim settings = DirectCast(run.Item.Settings, CreatePlatesSettings)
        ' Set before Run: the stored value -0.01 must show as amount 0.01 with checkbox 12 ticked.
        settings.Offset = -0.01

        run.Run(swApp)
        Dim page = swApp.Pages.Single()
        ' The preselected faces land in the page; the stored offset shows as amount and sign.
        Assert.Equal(2, DirectCast(page.Control(2), PropertyManagerPageSelectionbox).ItemCount)
        Assert.Equal(0.01, DirectCast(page.Control(11), PropertyManagerPageNumberbox).Value)
        Assert.True(DirectCast(page.Control(12), PropertyManagerPageCheckbox).Checked)
        Assert.True(DirectCast(page.Control(14), PropertyManagerPageOption).Checked)

        ' The user's edits: amount 0.02, sign box cleared, and option 15 chosen in place of 14.
        DirectCast(page.Control(11), PropertyManagerPageNumberbox).Value = 0.02
        DirectCast(page.Control(12), PropertyManagerPageCheckbox).Checked = False
        DirectCast(page.Control(14), PropertyManagerPageOption).Checked = False
        DirectCast(page.Control(15), PropertyManagerPageOption).Checked = True
        page.Close(okay:=True)

        ' With the sign box cleared, the amount 0.02 is saved as +0.02.
        Assert.Equal((0.02, False), (settings.Offset, settings.FlipDirectionOfDischarge))
        ' Skip(1) drops the board; the plates follow in face order, which is why plates(i) is
        ' matched with faces(i).
        Dim plates = asm.Components.Skip(1).ToList()
        Assert.Equal(2, plates.Count)
        For i = 0 To 1
            Dim doc = plates(i).Document
            ' The helper plane is gone; the extrusion holds the offset sketch of the face.
            Assert.Equal({"Ebene vorne", "Ebene oben", "Ebene rechts", "Extrusion1"}, doc.Features.Select(Function(f) f.Name))
            Dim extrusion = doc.Features.Last()
            Dim definition = DirectCast(extrusion.GetDefinition(), ExtrudeFeatureData2)
            Assert.True(definition.LinkToThickness)
            Assert.False(definition.ReverseDirection)
            ' The extrusion's only child sketch holds one offset of the face, at the 0.02 set on
            ' the page.
            Dim offset = extrusion.Children.Single().SketchOffsets.Single()
            Assert.Same(faces(i), offset.Face)
            Assert.Equal(0.02, offset.Offset)
            ' The custom property is an equation string quoting the Thickness dimension of that
            ' plate's own component.
            Assert.Equal($"""Thickness@{plates(i).Name2}""", doc.CustomProperties.Item("Dicke"))
        Next
        Assert.Null(asm.EditComponent)
        Assert.Empty(swApp.Messages)
        ' The first OK ended one run, although the page is still open.
        Assert.Equal(1, run.RunEnds)

        ' The pinned page stays open: Escape makes nothing, and OK with an emptied box warns
        ' instead of making the last plates again.
        page.Handler.OnClose(Escape)
        page.Handler.AfterClose()
        DirectCast(page.Control(2), PropertyManagerPageSelectionbox).Items.Clear()
        ' OK with an empty box is refused: the close throws instead of closing the page.
        Assert.Throws(Of COMException)(Sub() page.Close(okay:=True))
        ' 3 components: the board plus the two plates, so neither Escape nor the refused OK added
        ' any.
        Assert.Equal(3, asm.Components.Count)
    End Sub

    <Fact>
    Public Sub CreatePlates_CancelChangesNothingAndOkWithoutFaceWarns()
        Board("Korpus", 0, 0.6)
        Dim run As New ToolRun(New CreatePlates.CreatePlates())
        run.Run(swApp)
        DirectCast(swApp.Pages.Last().Control(11), PropertyManagerPageNumberbox).Value = 0.05
        swApp.Pages.Last().Close(okay:=False)
        ' Cancel keeps the 0.05 out of the settings: Offset still has its start value.
        Assert.Equal(0.03, DirectCast(run.Item.Settings, CreatePlatesSettings).Offset)

        run.Run(swApp)
        Dim page = swApp.Pages.Last()
        ' Nothing is selected in this run, so OK throws and the host shows the warning checked
        ' next.
        Assert.Throws(Of COMException)(Sub() page.Close(okay:=True))
        Assert.Equal("Es sind keine Flächen ausgewählt.", swApp.Messages.Single().Text)
        Assert.Equal(CInt(swMessageBoxIcon_e.swMbWarning), swApp.Messages.Single().Icon)
        ' Cancel closes the page left open by the refused OK.
        page.Close(okay:=False)
        Assert.Single(asm.Components)
        Assert.Equal(2, run.RunEnds)
    End Sub

    <Fact>
    Public Sub Miter_PageGapRulesUpToProcess()
        ' One face per board, on opposite sides of axis 0: Links spans 0 to 0.6 and Rechts 0.6 to
        ' 1.2.
        Dim faces = {FaceOf(Board("Links", 0, 0.6), 0, True), FaceOf(Board("Rechts", 0.6, 1.2), 0, False)}
        Dim run As New ToolRun(New Miter.Miter())
        run.Run(swApp)
        Dim page = swApp.Pages.Single()
        Dim handler = page.Handler
        Dim combo = DirectCast(page.Control(4), PropertyManagerPageCombobox)
        Dim gap = DirectCast(page.Control(7), PropertyManagerPageNumberbox)
        Dim gap2 = DirectCast(page.Control(16), PropertyManagerPageNumberbox)
        ' AfterActivation: gap off, its boxes disabled, the second one hidden.
        Assert.Equal((False, False, False, True, False), (page.Group(17).Checked, combo.Enabled, gap.Enabled, gap.Visible, gap2.Visible))

        faces(0).Select4(False, Nothing)
        faces(1).Select4(True, Nothing)
        ' Box items are 1-based selection marks: box 3 takes the first face and box 6 the second,
        ' as the _face1 and _face2 checks confirm.
        DirectCast(page.Control(3), PropertyManagerPageSelectionbox).Items.Add(1)
        DirectCast(page.Control(6), PropertyManagerPageSelectionbox).Items.Add(2)
        gap.Value = 0.004
        gap2.Value = 0.001
        ' Calls OnClose with the Okay reason on the open page and reads the computed gaps, so one
        ' page can be sampled in several states.
        Dim gaps = Function()
                       handler.OnClose(CInt(swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay))
                       Return (Field(Of Double)(handler, "_gap1"), Field(Of Double)(handler, "_gap2"))
                   End Function

        ' Unchecked gives 0 at both faces.
        Assert.Equal((0.0, 0.0), gaps())
        Assert.Same(faces(0), Field(Of Face2)(handler, "_face1"))
        Assert.Same(faces(1), Field(Of Face2)(handler, "_face2"))
        ' Checked and centred: the value is split in two.
        page.Group(17).Checked = True
        handler.OnGroupCheck(17, True)
        Assert.Equal((True, True, False), (combo.Enabled, gap.Enabled, gap2.Visible))
        ' Centred: box 7's 0.004 is halved to 0.002 per face, and box 16's 0.001 is unused.
        Assert.Equal((0.002, 0.002), gaps())
        ' Uneven: each box for its face.
        combo.CurrentSelection = 1
        handler.OnComboboxSelectionChanged(4, 1)
        Assert.Equal((True, True), (gap2.Enabled, gap2.Visible))
        ' Style index 1: box 7 gives 0.004 for the first face and box 16 gives 0.001 for the
        ' second.
        Assert.Equal((0.004, 0.001), gaps())
        ' Unchecking resets the style and hides the second box.
        handler.OnGroupCheck(17, False)
        ' 0S is a Short, matching the combobox's CurrentSelection.
        Assert.Equal((0S, False, False, False), (combo.CurrentSelection, combo.Enabled, gap.Enabled, gap2.Visible))

        ' Process names a WPF type and cannot run under Mono. After the OKs above, Escape ends the
        ' run without it, as Cancel does.
        handler.OnClose(Escape)
        handler.AfterClose()
        page.Close(okay:=False)
        Assert.Equal(2, run.RunEnds)
    End Sub

    <Fact>
    Public Sub Miter_OffsetPlaneGoesTowardTheCentreOfMassForAPositiveGap()
        Dim comp = Board("Brett", 0, 0.6)
        ' The board is selected before EditPart, so the assembly edits this component while the
        ' plane is added to its part.
        comp.Select(False)
        asm.EditPart()
        Dim mid = comp.Document.AddPlane("Mittelebene", {0.5, 0, 0}, {1, 0, 0})
        Dim miter As New Miter.Miter()

        ' The mid plane lies at x = 0.5 and the body's centre of mass at x = 0.3. A gap of +0.002
        ' gives 0.5 - 0.002 = 0.498, and -0.002 gives 0.502; 9 is the number of decimal places
        ' compared.
        Dim toward = DirectCast(miter.CreateOffsetRefPlane(swApp, asm, asm, mid, 0.002), RefPlane)
        Dim away = DirectCast(miter.CreateOffsetRefPlane(swApp, asm, asm, mid, -0.002), RefPlane)
        Assert.Equal(0.498, toward.Plane.Origin(0), 9)
        Assert.Equal(0.502, away.Plane.Origin(0), 9)
        ' The source plane is hidden once the offset planes exist.
        Assert.False(mid.Feature.Visible)
    End Sub

    <Fact>
    Public Sub ButtJoint_CutsEachComponentWithTheGapOffTheKeptPart()
        Dim left = Board("Links", 0, 0.6)
        Dim right = Board("Rechts", 0.5, 1.0)
        ' The boards overlap from 0.5 to 0.6, and the joint plane cuts the overlap at 0.55.
        Dim joint = asm.AddPlane("Stoßebene", {0.55, 0, 0}, {1, 0, 0})
        Dim run As New ToolRun(New ButtJoint.ButtJoint())
        run.Run(swApp)
        Dim page = swApp.Pages.Single()
        Dim gap = DirectCast(page.Control(7), PropertyManagerPageNumberbox)
        Assert.Equal((True, False, False, True), (page.Group(17).Visible, page.Group(17).Checked, gap.Enabled, gap.Visible))

        joint.Select4(False, Nothing)
        left.Select(True)
        right.Select(True)
        DirectCast(page.Control(3), PropertyManagerPageSelectionbox).Items.Add(1)
        ' Box 3 takes selection 1 (the plane) and box 6 takes selections 2 and 3 (both boards).
        DirectCast(page.Control(6), PropertyManagerPageSelectionbox).Items.AddRange({2, 3})
        page.Group(17).Checked = True
        page.Handler.OnGroupCheck(17, True)
        Assert.True(gap.Enabled)
        gap.Value = 0.002
        page.Close(okay:=True)

        ' Each part loses the gap at the joint on the side it keeps.
        Dim leftBody = DirectCast(left.Document, PartDoc).Bodies.Single()
        Dim rightBody = DirectCast(right.Document, PartDoc).Bodies.Single()
        ' Left now ends between 0.547 and 0.549, near 0.55 - 0.002 = 0.548; right now starts
        ' between 0.551 and 0.553.
        Assert.Equal((True, False), (leftBody.Contains({0.547, 0.05, 0.01}), leftBody.Contains({0.549, 0.05, 0.01})))
        Assert.Equal((False, True), (rightBody.Contains({0.551, 0.05, 0.01}), rightBody.Contains({0.553, 0.05, 0.01})))
        ' 0.548 × 0.1 × 0.02 = 0.548 × 0.002, with ±3% tolerance.
        Assert.InRange(DirectCast(left.Document.Extension.CreateMassProperty(), MassProperty).Volume, 0.548 * 0.002 * 0.97, 0.548 * 0.002 * 1.03)
        ' Cut and offset surface stand in one folder a part; the flipped-away cut is gone.
        For Each comp In {left, right}
            Dim folder = comp.Document.Features.Single(Function(f) f.GetTypeName2() = "FtrFolder")
            Assert.Equal("Stoß1", folder.Name)
            ' Sorted by name, descending, so the comparison does not depend on child order.
            Assert.Equal({"SurfaceOffset", "SurfaceCut"}, folder.Children.Select(Function(f) f.GetTypeName2()).OrderByDescending(Function(n) n))
            Assert.Equal(3, comp.Document.AllFeatures().Count())
        Next
        Assert.Null(asm.EditComponent)
        ' Exactly one host command ran on the assembly; the test pins its id.
        Assert.Equal({2555}, asm.Extension.Commands)
        Assert.Empty(swApp.Messages)
        Assert.Equal(1, run.RunEnds)
    End Sub

    <Fact>
    Public Sub ButtJoint_APinnedPageJoinsOnlyItsNewPicksAndEscapeJoinsNothing()
        Dim left = Board("Links", 0, 0.6)
        Dim right = Board("Rechts", 0.5, 1.0)
        Dim joint = asm.AddPlane("Stoßebene", {0.55, 0, 0}, {1, 0, 0})
        Dim run As New ToolRun(New ButtJoint.ButtJoint())
        run.Run(swApp)
        Dim page = swApp.Pages.Single()
        ' Each call picks afresh, refills both boxes from scratch and presses OK on the same page,
        ' without a new Run.
        Dim confirm = Sub(comp As Component2, gapChecked As Boolean)
                          joint.Select4(False, Nothing)
                          comp.Select(True)
                          DirectCast(page.Control(3), PropertyManagerPageSelectionbox).Items.Clear()
                          DirectCast(page.Control(3), PropertyManagerPageSelectionbox).Items.Add(1)
                          DirectCast(page.Control(6), PropertyManagerPageSelectionbox).Items.Clear()
                          DirectCast(page.Control(6), PropertyManagerPageSelectionbox).Items.Add(2)
                          page.Group(17).Checked = gapChecked
                          DirectCast(page.Control(7), PropertyManagerPageNumberbox).Value = 0.002
                          page.Close(okay:=True)
                      End Sub

        confirm(left, True)
        ' Confirmed again without a new Show: the right board alone, with the gap unchecked.
        confirm(right, False)
        Assert.Single(left.Document.Features, Function(f) f.GetTypeName2() = "FtrFolder")
        ' The gap was unchecked for the right board, so its folder holds the cut but no offset
        ' surface.
        Assert.Equal({"SurfaceCut"}, right.Document.Features.Single(Function(f) f.GetTypeName2() = "FtrFolder").Children.Select(Function(f) f.GetTypeName2()))

        page.Handler.OnClose(Escape)
        page.Handler.AfterClose()
        ' Escape added no second folder.
        Assert.Single(right.Document.Features, Function(f) f.GetTypeName2() = "FtrFolder")
        Assert.Empty(swApp.Messages)
        Assert.Equal(3, run.RunEnds)
    End Sub

    <Fact>
    Public Sub ButtJoint_WrongSelectionIsReportedAndAFailingComponentDoesNotStopTheNext()
        Dim board1 = Board("Brett", 0, 0.6)
        Dim joint = asm.AddPlane("Stoßebene", {0.3, 0, 0}, {1, 0, 0})
        Dim run As New ToolRun(New ButtJoint.ButtJoint())

        ' No plane picked.
        run.Run(swApp)
        board1.Select(False)
        ' Only box 6 is filled; with no plane picked the host reports a wrong selection and the
        ' board stays untouched.
        DirectCast(swApp.Pages.Last().Control(6), PropertyManagerPageSelectionbox).Items.Add(1)
        swApp.Pages.Last().Close(okay:=True)
        Assert.Equal("Selektion nicht korrekt.", swApp.Messages.Single().Text)
        Assert.Empty(board1.Document.Features)

        ' The first component entry names nothing: it fails with its number, the board is cut.
        run.Run(swApp)
        joint.Select4(False, Nothing)
        board1.Select(True)
        DirectCast(swApp.Pages.Last().Control(3), PropertyManagerPageSelectionbox).Items.Add(1)
        ' Entry 99 matches no selection and fails as number 0, its 0-based place in the box; entry
        ' 2 still cuts the board.
        DirectCast(swApp.Pages.Last().Control(6), PropertyManagerPageSelectionbox).Items.AddRange({99, 2})
        swApp.Pages.Last().Close(okay:=True)
        Assert.StartsWith("Es ist ein Fehler bei der Verarbeitung (Selektion Nr. 0) aufgetreten.", swApp.Messages.Last().Text)
        Assert.Single(DirectCast(board1.Document, PartDoc).Bodies.Single().Cuts)
        Assert.Null(asm.EditComponent)
        Assert.Equal(2, run.RunEnds)
    End Sub

    <Fact>
    Public Sub Pages_HelpButtonOpensTheManual()
        For Each tool As IToolBoxWood In {New CreatePlates.CreatePlates(), New Miter.Miter(), New ButtJoint.ButtJoint()}
            ' Call is needed because a Visual Basic statement cannot begin with New.
            Call New ToolRun(tool).Run(swApp)
            ' Mono hands the manual to no viewer (see CallbackTests): the attempt ends in Access denied.
            Assert.Throws(Of ComponentModel.Win32Exception)(Function() swApp.Pages.Last().Handler.OnHelp())
        Next
    End Sub

End Class
