' Implements the "Autoplatte" tool, which builds a new plate part for every chosen face of an
' assembly. Run passes the tool to a CreatePlatesPropertyManagerPage and shows it, while the
' tool's settings are loaded and saved as XML through XmlSerializer. For every face, Process
' creates a virtual part, edits it in context and finds its sketch and a reference plane. It then
' adds a temporary offset plane whose dimension is named Thickness, offsets the face into the
' sketch by Offset, and extrudes the sketch in the direction set by FlipDirectionOfDischarge with
' a thickness link. Finally it deletes the temporary plane, writes a "Dicke" custom property and
' returns to assembly editing. Any exception ends the loop and is reported as a message.
Imports SolidWorks.Interop.swconst

Namespace CreatePlates

    Public Class CreatePlates
        Implements IToolBoxWood
        ''' <summary>
        ''' Starts with the defaults from CreatePlatesSettings; LoadSettingsXml replaces this
        ''' instance.
        ''' </summary>
        Private _settings As New CreatePlatesSettings

        ''' <summary>
        ''' Tritt auf, wenn das addin durchgelaufen ist.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Public Event RunEnd(sender As Object, e As EventArgs) Implements IToolBoxWood.RunEnd

        Public ReadOnly Property Settings As ISettings Implements IToolBoxWood.Settings
            Get
                Return _settings
            End Get
        End Property

        Public ReadOnly Property SettingsControl As ISettingsControl Implements IToolBoxWood.SettingsControl
            Get
                ' The tool has no settings control, so callers get Nothing here.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The tool is offered only for assembly documents, because Process treats the model as an
        ''' AssemblyDoc.
        ''' </summary>
        Public ReadOnly Property DocumentsEnabled As IToolBoxWood.Document Implements IToolBoxWood.DocumentsEnabled
            Get
                Return IToolBoxWood.Document.Assembly
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IToolBoxWood.Name
            Get
                Return "Autoplatte"
            End Get
        End Property

        Public ReadOnly Property ToolTip As String Implements IToolBoxWood.ToolTip
            Get
                Return "Autoplatte"
            End Get
        End Property

        Public ReadOnly Property Hint As String Implements IToolBoxWood.Hint
            Get
                Return "Erstellt eine neue Platte mit der Geometrie der ausgewählten Fläche. Wählen Sie eine oder mehrere Flächen aus. Legen Sie die Optionen für den Offset und dessen Richtung im PropertyManager fest."
            End Get
        End Property

        Public ReadOnly Property Guid As String Implements IToolBoxWood.Guid
            Get
                Return "{A2EE8C0B-C907-4761-A8C3-3F245A08CC87}"
            End Get
        End Property

        Public ReadOnly Property IconRessourceName As String Implements IToolBoxWood.IconRessourceName
            Get
                Return "CreatePlates.svg"
            End Get
        End Property

        Public ReadOnly Property Order As Integer Implements IToolBoxWood.Order
            Get
                Return 1
            End Get
        End Property
        ''' <summary>
        ''' Defaults are restored first, so null or empty XML leaves the settings at their default
        ''' values instead of the earlier ones.
        ''' </summary>
        Public Sub LoadSettingsXml(xml As String) Implements IToolBoxWood.LoadSettingsXml
            Me._settings = New CreatePlatesSettings
            If String.IsNullOrEmpty(xml) Then
                Exit Sub
            End If
            Dim stringReader As System.IO.StringReader = New System.IO.StringReader(xml)
            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(Me._settings.GetType)
            Me._settings = CType(serializer.Deserialize(stringReader), CreatePlatesSettings)
            stringReader.Close()
        End Sub

        ''' <summary>
        ''' Serializes the current settings; ToString still returns the written text after Close,
        ''' because StringWriter keeps its buffer.
        ''' </summary>
        Public Function SaveSettingsXml() As String Implements IToolBoxWood.SaveSettingsXml
            Dim stringWriter As System.IO.StringWriter = New System.IO.StringWriter
            Dim serializer As System.Xml.Serialization.XmlSerializer = New System.Xml.Serialization.XmlSerializer(Me._settings.GetType)
            serializer.Serialize(stringWriter, Me._settings)
            stringWriter.Close()
            Return stringWriter.ToString
        End Function

        ''' <summary>
        ''' The page receives this instance; Process and OnRunEnd are the methods reached from
        ''' outside.
        ''' </summary>
        Public Sub Run(context As IContext) Implements IToolBoxWood.Run
            Dim pm As New CreatePlatesPropertyManagerPage(context, Me)
            pm.Show()
        End Sub

        ''' <summary>
        ''' Expects an assembly model and faces that can be selected in it; every SOLIDWORKS call
        ''' runs inside one Try, so the first exception stops the remaining faces.
        ''' </summary>
        Public Sub Process(context As IContext, swModel As SolidWorks.Interop.sldworks.ModelDoc2, lstFaces As List(Of SolidWorks.Interop.sldworks.Face2))
            Try
                Dim swAssy As SolidWorks.Interop.sldworks.AssemblyDoc = swModel
                Dim swModelDocExt As SolidWorks.Interop.sldworks.ModelDocExtension = swModel.Extension
                ' The root component's Name2 completes the selection strings below, which have the
                ' form "feature@component@assembly", for example "Plane2@Part1-1@Assy1".
                Dim swRefComp As SolidWorks.Interop.sldworks.Component2 = swModel.ConfigurationManager.ActiveConfiguration.GetRootComponent3(True)
                Dim swSelMgr As SolidWorks.Interop.sldworks.SelectionMgr = swModel.SelectionManager

                For Each face In lstFaces

                    Dim swSelData As SolidWorks.Interop.sldworks.SelectData = Nothing
                    Dim swFaceEnt As SolidWorks.Interop.sldworks.Entity

                    swFaceEnt = face
                    ' Passing False replaces the current selection with this face only.
                    swFaceEnt.Select4(False, swSelData)
                    swModelDocExt.RunCommand(169, "")

                    Dim swFace As SolidWorks.Interop.sldworks.Face2 = Nothing
                    Dim swComp As SolidWorks.Interop.sldworks.Component2 = Nothing
                    Dim iRstat As Long
                    ' The status in iRstat is not read; the new component comes back through
                    ' swComp, and the following lines work on it.
                    iRstat = swAssy.InsertNewVirtualPart(swFace, swComp)

                    swComp.Select(False)
                    Dim iStatus As Integer
                    ' Editing the new part in context makes the sketch and feature calls below act
                    ' inside it.
                    swAssy.EditPart2(True, True, iStatus)

                    Dim swFeat As SolidWorks.Interop.sldworks.Feature
                    Dim sketchName As String = "Skizze1"
                    swFeat = swComp.GetModelDoc2.FirstFeature()
                    Dim refPlaneName As String = String.Empty

                    Dim counter As Integer = 0
                    'Iterate through all features
                    Do Until swFeat Is Nothing
                        ' The walk keeps the name of the last ProfileFeature (otherwise "Skizze1"
                        ' stays) and the name of the second RefPlane, counting from the first
                        ' feature.
                        Dim featTypeName As String = swFeat.GetTypeName2()

                        Select Case featTypeName
                            Case "ProfileFeature"
                                sketchName = swFeat.Name

                            Case "RefPlane"
                                'Need to skip the default Reference planes - have names like "Top Plane", "Front Plane", etc.
                                counter += 1
                                ' With RefPlane features A, B and C, refPlaneName becomes B; with
                                ' fewer than two, it stays empty.
                                If counter = 2 Then
                                    refPlaneName = swFeat.Name
                                End If
                                Exit Select
                        End Select

                        swFeat = swFeat.GetNextFeature
                    Loop
                    Dim swCompDoc As SolidWorks.Interop.sldworks.ModelDoc2 = swComp.GetModelDoc2
                    ' Append is True here, so the plane is added to the current selection before
                    ' InsertRefPlane uses it.
                    swModelDocExt.SelectByID2(String.Format("{0}@{1}@{2}", refPlaneName, swComp.Name, swRefComp.Name2),
                                              "PLANE", 0, 0, 0, True, 0, Nothing, 0)

                    ' Creates a plane at distance 0.019 (metres) from the selected plane. Its
                    ' dimension only carries the Thickness name, and the plane is deleted again
                    ' further down.
                    Dim refPlane As SolidWorks.Interop.sldworks.RefPlane = swModel.FeatureManager.InsertRefPlane(swRefPlaneReferenceConstraints_e.swRefPlaneReferenceConstraint_Distance, 0.019, 0, 0, 0, 0)
                    Dim refPlaneEntName As String = swModel.GetEntityName(refPlane)
                    ' Looks up the plane's first dimension as "D1@<plane>@<component>".
                    Dim thicknessDimension As SolidWorks.Interop.sldworks.Dimension = swModel.Parameter(String.Format("D1@{0}@{1}", refPlaneEntName, swComp.Name))
                    swFeat = thicknessDimension.GetFeatureOwner
                    'Find the display dimension corresponding to D1 that was just found and named
                    Dim swDisplayDim As SolidWorks.Interop.sldworks.DisplayDimension
                    swDisplayDim = swFeat.GetFirstDisplayDimension()
                    ' Scans the feature's display dimensions until it finds the one for
                    ' thicknessDimension, then gives it the linked name Thickness, which the
                    ' extrusion link and the property expression refer to.
                    While (Not swDisplayDim Is Nothing)
                        If swDisplayDim.GetDimension() Is thicknessDimension Then

                            swDisplayDim.SetLinkedText("Thickness")
                            Exit While
                        End If
                        swDisplayDim = swFeat.GetNextDisplayDimension(swDisplayDim)
                    End While

                    'Edit (open the sketch for edit)
                    swModelDocExt.SelectByID2(String.Format("{0}@{1}@{2}", sketchName, swComp.Name, swRefComp.Name2),
                                              "SKETCH", 0, 0, 0, False, 0, Nothing, 0)
                    ' Opens the sketch selected just above (Append False) for editing.
                    swModel.EditSketch()

                    swFaceEnt.Select4(False, swSelData)
                    ' Reselects the face and offsets its edges into the open sketch by Offset; the
                    ' default 0.03 offsets by 30 mm.
                    swModel.SketchOffsetEntities2(_settings.Offset, False, False)
                    ' Closes the sketch again before the extrusion.
                    swModel.SketchManager.InsertSketch(True)

                    ' If closing the sketch left the assembly itself as the edit target, the
                    ' component is edited again so the extrusion goes into the part.
                    If CType(swAssy.GetEditTarget, SolidWorks.Interop.sldworks.ModelDoc2).GetTitle.Equals(swModel.GetTitle) Then
                        swComp.Select(False)
                        swAssy.EditPart2(True, True, iStatus)
                    End If
                    'Select sketch and extrude
                    swModelDocExt.SelectByID2(String.Format("{0}@{1}@{2}", sketchName, swComp.Name, swRefComp.Name2),
                                              "SKETCH", 0, 0, 0, True, 0, Nothing, 0)
                    ' Creates a blind extrusion (end condition 0) with depth 0.02 in the direction
                    ' chosen by FlipDirectionOfDischarge; the definition is then edited to link it
                    ' to the thickness.
                    swFeat = swModel.FeatureManager.FeatureExtrusion3(True,
                                                                         False,
                                                                         _settings.FlipDirectionOfDischarge,
                                                                         0,
                                                                         0,
                                                                         0.02,
                                                                         0.001,
                                                                         False,
                                                                         False,
                                                                         False,
                                                                         False,
                                                                         0.0,
                                                                         0.0,
                                                                         False,
                                                                         False,
                                                                         False,
                                                                         False,
                                                                         True,
                                                                         True,
                                                                         True,
                                                                         0,
                                                                         0.0,
                                                                         False)

                    ' A missing feature is only reported; the loop still deletes the plane and
                    ' writes the property for this face.
                    If swFeat Is Nothing Then
                        context.IoService.SendMessage("Feature wurde durch SOLIDWORKS nicht erzeugt.", Me.Name, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.OkOnly, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Error)
                    Else
                        Dim swFeatDef As SolidWorks.Interop.sldworks.ExtrudeFeatureData2 = TryCast(swFeat.GetDefinition, SolidWorks.Interop.sldworks.ExtrudeFeatureData2)
                        If swFeatDef IsNot Nothing Then
                            ' AccessSelections and ReleaseSelectionAccess enclose the definition
                            ' change as the API requires, with the assembly and the component as
                            ' context.
                            swFeatDef.AccessSelections(swModel, swComp)
                            swFeatDef.LinkToThickness = True
                            swFeat.ModifyDefinition(swFeatDef, swModel, swComp)
                            swFeatDef.ReleaseSelectionAccess()
                        End If
                    End If
                    ' Removes the temporary plane through its entity name now that the extrusion
                    ' exists.
                    swModelDocExt.SelectByID2(String.Format("{0}@{1}@{2}", refPlaneEntName, swComp.Name, swRefComp.Name2),
                                              "PLANE", 0, 0, 0, False, 0, Nothing, 0)
                    swModel.EditDelete()

                    'Anstelle der Maße schreiben wir die Custom-Property
                    Dim swCustomPropManager As SolidWorks.Interop.sldworks.CustomPropertyManager = swCompDoc.Extension.CustomPropertyManager("")

                    Dim quote As Char = Chr(34)
                    ' For a component named "Part1-1", the expression becomes "Thickness@Part1-1"
                    ' including the double quotes.
                    Dim swExpression As String = String.Format("{0}Thickness@{1}{2}", quote, swComp.Name, quote)

                    Dim swPropType As SolidWorks.Interop.swconst.swCustomInfoType_e = SolidWorks.Interop.swconst.swCustomInfoType_e.swCustomInfoText
                    Dim propName As String = "Dicke"

                    ' DeleteAndAdd replaces any existing "Dicke" property instead of failing on a
                    ' duplicate.
                    Dim propErrString As Long = swCustomPropManager.Add3(propName, swPropType, swExpression, swCustomPropertyAddOption_e.swCustomPropertyDeleteAndAdd)
                    ' Returns to assembly editing before the next face, so the next selection and
                    ' InsertNewVirtualPart act on the assembly.
                    swAssy.EditAssembly()

                Next

                ' Runs once after all faces: the isometric standard view, followed by zoom to fit.
                swModel.ShowNamedView2("*Isometrisch", 7)
                swModel.ViewZoomtofit2()

            Catch ex As Exception
                ' Only the exception text reaches the user; faces processed before the error keep
                ' their plates.
                context.IoService.SendMessage($"Es ist eine Fehler bei {Name} aufgetreten: {ex.Message}")
            End Try

        End Sub

        ''' <summary>
        ''' Raises RunEnd for listeners; Friend limits the callers to this assembly.
        ''' </summary>
        Friend Sub OnRunEnd()
            RaiseEvent RunEnd(Me, New EventArgs)
        End Sub

    End Class

End Namespace
