' Cuts two assembly components on a miter along the plane midway between one picked face on each.
' Run opens a property manager page, and Process then makes two passes over a two-entry list of
' SelectedObject records. In the first pass it edits each component in context and inserts a
' mid-plane between the two faces, plus an offset plane from CreateOffsetRefPlane when that side's
' gap is nonzero. In the second pass it cuts each component with its plane, keeps the larger part,
' hides the planes and groups plane and cut in a named feature tree folder. Both passes depend on
' the current selection list and edit mode, so their error exits return to assembly editing.
Imports System.Runtime.InteropServices
Imports SOLROTIA.FrameWork.MVVM
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Namespace Miter

Public Class Miter
    Implements IToolBoxWood
    ''' <summary>
    ''' Starts as default settings and is replaced wholesale by LoadSettingsXml.
    ''' </summary>
    Private _settings As MiterSettings = New MiterSettings
    Public Event RunEnd As IToolBoxWood.RunEndEventHandler Implements IToolBoxWood.RunEnd

    ReadOnly Property Settings As ISettings Implements IToolBoxWood.Settings
        Get
            Return _settings
        End Get
    End Property

    ReadOnly Property SettingsControl As ISettingsControl Implements IToolBoxWood.SettingsControl
        Get
            ' No custom settings control is supplied for this tool.
            Return Nothing
        End Get
    End Property

    ReadOnly Property DocumentsEnabled As IToolBoxWood.Document Implements IToolBoxWood.DocumentsEnabled
        Get
            ' The tool is offered only for assembly documents, since it edits components in
            ' context.
            Return IToolBoxWood.Document.Assembly
        End Get
    End Property

    ReadOnly Property Name As String Implements IToolBoxWood.Name
        Get
            Return "Gehrung"
        End Get
    End Property

    ReadOnly Property ToolTip As String Implements IToolBoxWood.ToolTip
        Get
            Return "Gehrung"
        End Get
    End Property

    ReadOnly Property Hint As String Implements IToolBoxWood.Hint
        Get
            Return "Schneidet zwei Komponenten auf Gehrung. Wählen Sie jeweils eine Fläche der zu schneidenden Komponente aus. Legen Sie die Optionen für den Spalt im PropertyManager fest."
        End Get
    End Property

    ReadOnly Property Guid As String Implements IToolBoxWood.Guid
        Get
            Return "{84DE323F-749E-4CA0-8CD7-38AB19C04AFC}"
        End Get
    End Property

    ReadOnly Property IconRessourceName As String Implements IToolBoxWood.IconRessourceName
        Get
            Return "Miter.svg"
        End Get
    End Property

    ReadOnly Property Order As Integer Implements IToolBoxWood.Order
        Get
            Return 2
        End Get
    End Property

    Public Sub LoadSettingsXml(xml As String) Implements IToolBoxWood.LoadSettingsXml
        ' Resetting first means a null or empty string leaves fresh default settings instead of
        ' the previous ones.
        Me._settings = New MiterSettings
        If Not String.IsNullOrEmpty(xml) Then
            Dim reader = New System.IO.StringReader(xml)
            Dim serializer = New System.Xml.Serialization.XmlSerializer(Me._settings.GetType)
            Me._settings = CType(serializer.Deserialize(reader), MiterSettings)
            reader.Close()
        End If
    End Sub

    Public Function SaveSettingsXml() As String Implements IToolBoxWood.SaveSettingsXml
        Dim writer = New System.IO.StringWriter
        Dim serializer = New System.Xml.Serialization.XmlSerializer(Me._settings.GetType)
        serializer.Serialize(writer, Me._settings)
        writer.Close()
        ' StringWriter keeps its text after Close, so ToString still returns the serialized XML.
        Return writer.ToString
    End Function

    Public Sub Run(context As IContext) Implements IToolBoxWood.Run
        Dim miterPropertyManagerPage As New MiterPropertyManagerPage(context, Me)
        miterPropertyManagerPage.Show()
    End Sub

    ''' <summary>
    ''' Gaps are lengths in the document's model units. The sign of a gap, together with which side
    ''' of the mid-plane the component's centre of mass lies on, decides which way its cutting plane
    ''' is shifted.
    ''' </summary>
    Public Sub Process(context As IContext, face1 As Face2, gap1 As Double, face2 As Face2, gap2 As Double)
        Try
            Dim swModel As ModelDoc2 = context.SwApp.ActiveDoc
            Dim swAssy As AssemblyDoc = swModel
            Dim swSelMgr As SelectionMgr = swModel.SelectionManager

            ' Index 0 holds face1 and its gap and index 1 holds face2; both loops rely on exactly
            ' two entries.
            Dim selectedObjects As List(Of SelectedObject) = {New SelectedObject, New SelectedObject}.ToList
            Dim swSelData As SelectData
            Dim reference As IEntity
            Dim swFeat As Feature
            Dim nFeatures As Integer
            Dim i As Integer
            Dim refPlaneShift As Double


            ' Both faces are needed, because the mid-plane is defined by the pair.
            If face1 Is Nothing Or face2 Is Nothing Then
                System.Windows.MessageBox.Show("Selektion nicht korrekt.")
                Exit Sub
            End If
            ' Safe entities are stored so the face references stay usable across the repeated
            ' EditPart and EditAssembly switches below.
            selectedObjects.Item(0).SelObject = DirectCast(face1, Entity).GetSafeEntity
            selectedObjects.Item(0).Gap = gap1
            selectedObjects.Item(1).SelObject = DirectCast(face2, Entity).GetSafeEntity
            selectedObjects.Item(1).Gap = gap2


            ' Empty the current selection list
            swModel.ClearSelection2(True)

            Try
                ' Each pass edits component i and builds that component's own cutting plane inside
                ' it.
                For i = 0 To 1
                    ' Select the components (one at a time). We will not call
                    ' ClearSelection2 after each selection, so the current selection
                    ' list will get longer with each EditPart
                    selectedObjects.Item(i).SelObject.Select4(True, Nothing)

                    swAssy.EditPart()

                    ' Pre-populate the selection list
                    swModel.ClearSelection2(True)
                    ' Mark 0 and mark 1 make the two faces the first and second references of the
                    ' plane inserted next.
                    swSelData = swSelMgr.CreateSelectData

                    Dim j As Integer
                    For j = 0 To 1
                        swSelData.Mark = j
                        selectedObjects.Item(j).SelObject.Select4(True, swSelData)
                    Next

                    ' Insert the reference plane
                    reference = DirectCast(swModel.FeatureManager.InsertRefPlane(swRefPlaneReferenceConstraints_e.swRefPlaneReferenceConstraint_MidPlane, 0.0#, swRefPlaneReferenceConstraints_e.swRefPlaneReferenceConstraint_MidPlane, 0.0#, 0, 0.0), RefPlane) 'Offset 0

                    ' On failure the code leaves part editing before exiting, so the assembly is
                    ' not left in edit-part mode.
                    If reference Is Nothing Then
                        context.IoService.SendMessage("Referenzebene konnte nicht eingefügt werden.", Me.Name)
                        swAssy.EditAssembly()
                        Exit Sub
                    End If
                    If i = 0 Then
                        refPlaneShift = gap1
                    ElseIf i = 1 Then
                        refPlaneShift = gap2
                    End If

                    Dim refPlaneOrig As IEntity = Nothing
                    ' With a zero gap the mid-plane itself is the cutting plane, and RefPlaneOrig
                    ' stays Nothing.
                    If refPlaneShift <> 0.0 Then
                        refPlaneOrig = reference
                        reference = CreateOffsetRefPlane(context.SwApp, swModel, swAssy, reference, refPlaneShift)
                    End If
                    selectedObjects(i).RefPlane = reference
                    selectedObjects(i).RefPlaneOrig = refPlaneOrig
                    swAssy.EditAssembly()
                Next i
            Catch ex As Exception
                context.IoService.SendMessage($"Es ist ein Fehler bei der Erstellung der Referenzebene aufgetreten.{vbCrLf}Fehler: {ex.Message}", Me.Name)
                swAssy.EditAssembly()
                Exit Sub
            End Try

            Dim i2 As Integer
            ' One SelectData with mark 0 is reused for every component selection in this pass.
            swSelData = swSelMgr.CreateSelectData
            For i2 = 0 To 1
                Try
                    ' Start the part editing mode
                    swSelData.Mark = 0
                    selectedObjects(i2).SelObject.Select4(True, swSelData)
                    swAssy.EditPart()

                    Dim swFeatMgr As FeatureManager = swModel.FeatureManager
                    Dim swCompoDoc As ModelDoc2 = swAssy.GetEditTarget
                    ' Volume before the cut, compared below to tell which side the cut removed.
                    Dim Volume As Double = swCompoDoc.Extension.CreateMassProperty.Volume

                    swModel.ClearSelection2(True)

                    ' Position of reference plane. Must be selected
                    Dim refName As String = swModel.GetEntityName(selectedObjects(i2).RefPlane)
                    ' Plane names are qualified as name@component so SelectByID2 on the assembly
                    ' finds the plane inside the edited component.
                    Dim compoIDString As String = DirectCast(selectedObjects(i2).SelObject.GetComponent, Component2).GetSelectByIDString

                    If Not swModel.Extension.SelectByID2(refName & "@" & compoIDString, "PLANE", 0, 0, 0, False, 0, Nothing, 0) Then
                        context.IoService.SendMessage("Ebene konnte nicht ausgewählt werden.", Me.Name)
                        Exit Sub
                    End If

                    swFeat = swFeatMgr.InsertCutSurface(False, 0, False, True, Nothing, nFeatures)
                    If swFeat Is Nothing Then
                        context.IoService.SendMessage("Oberflächenschnitt konnte nicht eingefügt werden.", Me.Name)
                        Exit Sub
                    End If
                    ' If more than half the material vanished, the wrong side was removed. For
                    ' example, 1000 before and 300 after gives 300 < 500, so the cut is deleted
                    ' and redone with the flip flag True, while 700 after would be kept.
                    If swCompoDoc.Extension.CreateMassProperty.Volume < Volume / 2 Then
                        swModel.ClearSelection2(True)
                        swModel.Extension.SelectByID2(swFeat.GetNameForSelection(swSelectType_e.swSelBODYFEATURES) & "@" & compoIDString, "BODYFEATURE", 0, 0, 0, False, 0, Nothing, 0)
                        swModel.EditDelete()

                        selectedObjects.Item(i2).SelObject.Select4(True, swSelData)
                        swAssy.EditPart()

                        swModel.ClearSelection2(True)
                        swModel.Extension.SelectByID2(refName & "@" & compoIDString, "PLANE", 0, 0, 0, False, 0, Nothing, 0)

                        swFeat = swFeatMgr.InsertCutSurface(True, 0, False, True, Nothing, nFeatures)
                        If swFeat Is Nothing Then
                            context.IoService.SendMessage("Oberflächenschnitt konnte nicht eingefügt werden.", Me.Name)
                            Exit Sub
                        End If
                    End If


                    ' BlankRefPlane has to be selected
                    swModel.ClearSelection2(True)
                    ' The cutting plane is selected so BlankRefGeom hides it.
                    selectedObjects.Item(i2).RefPlane.Select4(True, Nothing)


                    swModel.BlankRefGeom()
                    swModel.ClearSelection2(True)
                    ' Plane, cut feature and, if present, the original mid-plane are selected
                    ' together so the folder inserted below contains all of them.
                    If Not swModel.Extension.SelectByID2(refName & "@" & compoIDString, "PLANE", 0, 0, 0, False, 0, Nothing, 0) Then
                        context.IoService.SendMessage("Ebene konnte nicht ausgewählt werden.", Me.Name)
                        Exit Sub
                    End If

                    If Not swModel.Extension.SelectByID2(swFeat.GetNameForSelection(swSelectType_e.swSelBODYFEATURES) & "@" & compoIDString, "BODYFEATURE", 0, 0, 0, True, 0, Nothing, 0) Then
                        swModel.EditDelete()
                        context.IoService.SendMessage("Oberflächenschnitt konnte nicht eingefügt werden.", Me.Name)
                        Exit Sub
                    End If

                    ' Only set when an offset plane was created, that is, when the gap was
                    ' nonzero.
                    If Not selectedObjects.Item(i2).RefPlaneOrig Is Nothing Then
                        swModel.Extension.SelectByID2(swCompoDoc.GetEntityName(selectedObjects.Item(i2).RefPlaneOrig) & "@" & compoIDString, "PLANE", 0, 0, 0, True, -1, Nothing, 0)
                    End If

                    Dim swFeatFolder As Feature = swModel.FeatureManager.InsertFeatureTreeFolder2(swFeatureTreeFolderType_e.swFeatureTreeFolder_Containing)
                    Call SetFoldername(swFeatFolder, Me.Name)
                    swCompoDoc.ClearSelection2(True)
                Catch ex As Exception
                    ' An error here is reported for this component only; the loop continues with
                    ' the next one.
                    context.IoService.SendMessage($"Es ist ein Fehler bei der Verarbeitung (Selektion Nr. {i2.ToString}) aufgetreten.{vbCrLf}Fehler: {ex.Message}", Me.Name)
                Finally
                    ' Runs on every exit from the Try, including the Exit Sub branches, so editing
                    ' always returns to the assembly.
                    swAssy.EditAssembly()
                End Try
            Next i2
            swModel.Extension.RunCommand(2555, "")
        Catch ex As Exception
            context.IoService.SendMessage($"Es ist eine Fehler bei {Me.Name} aufgetreten: {ex.Message}")

        End Try
    End Sub
    ''' <summary>
    ''' Tries the names name1, name2, and so on. The first name that reads back unchanged after
    ''' assignment is kept; if none of 1 to 9999 sticks, the folder keeps its previous name.
    ''' </summary>
    Private Sub SetFoldername(ByVal swFeat As Feature, ByVal name As String)
        Dim newName As String
        For i = 1 To 9999
            newName = $"{name}{i.ToString}"
            swFeat.Name = newName
            If swFeat.Name.Equals(newName) Then

                Exit Sub
            End If
        Next

    End Sub

    ''' <summary>
    ''' Raises RunEnd with this tool as sender so listeners learn that the run has finished.
    ''' </summary>
    Friend Sub OnRunEnd()
        RaiseEvent RunEnd(Me, New System.EventArgs)
    End Sub

    ''' <summary>
    ''' Expects the assembly to be editing the component that owns refPlaneEnt. The new plane is
    ''' inserted at Math.Abs(gap) from refPlaneEnt, and refPlaneEnt itself is hidden.
    ''' </summary>
    Public Function CreateOffsetRefPlane(swApp As SldWorks, swModel As ModelDoc2, swAssy As AssemblyDoc, refPlaneEnt As IEntity, gap As Double) As IEntity
        Dim swMathUtil As MathUtility = swApp.GetMathUtility()
        ' The component being edited supplies the centre of mass used to choose the offset side.
        Dim swBase As ModelDoc2 = DirectCast(swAssy.GetEditTarget(), PartDoc)
        Dim swRefPlane As RefPlane = refPlaneEnt
        Dim vPRefPlaneNormalVector As MathVector
        vPRefPlaneNormalVector = GetNormalVectorOfPRefPlane(swApp, swRefPlane)
        Dim CenterOfMass = swBase.Extension.CreateMassProperty.CenterOfMass
        Dim dCoM(2) As Double
        dCoM(0) = CenterOfMass(0) : dCoM(1) = CenterOfMass(1) : dCoM(2) = CenterOfMass(2)
        Dim swMathPoint As MathPoint = swMathUtil.CreatePoint(dCoM)
        ' Expressed in the plane's local frame, the point's z coordinate is its signed distance
        ' from the plane along the plane normal.
        Dim localMathPoint = DirectCast(swMathPoint.MultiplyTransform(swRefPlane.Transform.Inverse), MathPoint)

        Dim reverseFlag As Integer
        ' A flip is added when the signs of z and gap differ. For example, z = -0.01 with gap =
        ' 0.002 flips, and so does z = 0.01 with gap = -0.002; matching signs insert the plane
        ' without the flip option.
        If (localMathPoint.ArrayData(2) < 0 And gap > 0) Or (localMathPoint.ArrayData(2) > 0 And gap < 0) Then
            reverseFlag = swRefPlaneReferenceConstraints_e.swRefPlaneReferenceConstraint_OptionFlip
        Else
            reverseFlag = 0
        End If

        swModel.ClearSelection2(True)

        refPlaneEnt.Select4(True, Nothing)
        Dim refPlaneEntOffset As Entity
        ' Only the magnitude of the gap is passed as the distance; its direction comes solely from
        ' the flip flag.
        refPlaneEntOffset = swModel.FeatureManager.InsertRefPlane(swRefPlaneReferenceConstraints_e.swRefPlaneReferenceConstraint_Distance + reverseFlag, Math.Abs(gap), 0, 0.0, 0, 0.0)
        refPlaneEnt.Select4(True, Nothing)
        swModel.BlankRefGeom()
        swModel.ClearSelection2(True)

        refPlaneEnt = refPlaneEntOffset

        Return refPlaneEnt

    End Function
    ''' <summary>
    ''' Maps the local unit z axis through the plane's transform, giving the plane normal in model
    ''' coordinates.
    ''' </summary>
    Private Function GetNormalVectorOfPRefPlane(swApp As SldWorks, swRefPlane As RefPlane) As MathVector

        Dim swMathUtil = swApp.GetMathUtility()
        Dim origin(2) As Double
        Dim RefPlaneTransform As MathTransform
        Dim AxisRefPlaneCenter As Object
        Dim newVector(2) As Double
        Dim AxisRefPlaneZvector As Object
        RefPlaneTransform = swRefPlane.Transform
        origin(0) = 0 : origin(1) = 0 : origin(2) = 0
        AxisRefPlaneCenter = origin
        Dim centerPoint As MathPoint = swMathUtil.CreatePoint(AxisRefPlaneCenter)
        AxisRefPlaneCenter = DirectCast(centerPoint.MultiplyTransform(RefPlaneTransform), MathPoint).ArrayData
        newVector(0) = 0 : newVector(1) = 0 : newVector(2) = 1
        AxisRefPlaneZvector = newVector
        Dim zVector As MathVector = swMathUtil.CreateVector(AxisRefPlaneZvector)
        Return DirectCast(zVector.MultiplyTransform(RefPlaneTransform), MathVector)

    End Function

    ''' <summary>
    ''' Per-component state carried from the plane-building pass to the cutting pass.
    ''' </summary>
    Private Class SelectedObject

        Public Property SelObject As Entity
        ''' <summary>
        ''' The plane actually used for the cut: the mid-plane, or the offset plane when the gap is
        ''' nonzero.
        ''' </summary>
        Public Property RefPlane As Entity
        Public Property RefPlaneOrig As Entity
        Public Property Gap As Double

    End Class
End Class

''' <summary>
''' Holds no options of its own; it exists so the tool's settings can be serialized to and from XML.
''' </summary>
<Serializable>
<ClassInterface(ClassInterfaceType.None)>
Public Class MiterSettings
    Inherits ViewModelBase.ViewModel
    Implements ISettings

End Class
End Namespace
