' A toolbox tool for assembly documents that turns each chosen face into a new virtual part
' holding a plate: the face outline is offset in a sketch and extruded. Run opens the property
' page with this tool and its settings. Process does the modelling for a list of faces, one pass
' per face, and returns to assembly editing after each pass. The offset and extrusion direction
' come from CreatePlatesSettings, which LoadSettingsXml and SaveSettingsXml turn to and from XML.
' OnRunEnd raises RunEnd to announce that a run is over.
Imports System.IO
Imports System.Xml.Serialization
Imports SOLROTIA.FrameWork.MVVM
Imports SOLROTIA.FrameWork.MVVM.ViewModelBase
Imports SolidWorks.Interop.swconst
Imports Solid = SolidWorks.Interop.sldworks

Namespace CreatePlates
    Public Class CreatePlates
        Implements IToolBoxWood

        ''' <summary>
        ''' LoadSettingsXml replaces this instance, so a reference taken earlier from Settings keeps
        ''' the old object.
        ''' </summary>
        Private _settings As New CreatePlatesSettings

        Public Event RunEnd As IToolBoxWood.RunEndEventHandler Implements IToolBoxWood.RunEnd

        Public ReadOnly Property Settings As ISettings Implements IToolBoxWood.Settings
            Get
                Return _settings
            End Get
        End Property

        Public ReadOnly Property SettingsControl As ISettingsControl Implements IToolBoxWood.SettingsControl
            Get
                ' This tool supplies no settings control of its own.
                Return Nothing
            End Get
        End Property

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
        ''' Starts from defaults, so a null or empty string leaves Offset at 0.03 and
        ''' FlipDirectionOfDischarge True; values missing from the XML also keep their defaults.
        ''' </summary>
        Public Sub LoadSettingsXml(xml As String) Implements IToolBoxWood.LoadSettingsXml
            _settings = New CreatePlatesSettings()

            If Not String.IsNullOrEmpty(xml) Then
                Dim strReader As New StringReader(xml)
                Dim xmlSerial As New XmlSerializer(_settings.[GetType]())
                _settings = DirectCast(xmlSerial.Deserialize(strReader), CreatePlatesSettings)
                strReader.Close()
            End If

        End Sub

        ''' <summary>
        ''' Serializes the current settings; the StringWriter still returns its text after Close.
        ''' </summary>
        Public Function SaveSettingsXml() As String Implements IToolBoxWood.SaveSettingsXml

            Dim serializer As XmlSerializer
            Dim xmlString As StringWriter

            xmlString = New StringWriter()
            serializer = New XmlSerializer(_settings.[GetType]())
            serializer.Serialize(xmlString, _settings)
            xmlString.Close()

            Return xmlString.ToString()

        End Function

        Public Sub Run(context As IContext) Implements IToolBoxWood.Run
            ' The page gets the same settings instance that Process later reads from _settings.
            Dim propertyManagerPage As New CreatePlatesPropertyManagerPage(context, context.SwApp, Me, _settings)
            propertyManagerPage.Show()
        End Sub

        ''' <summary>
        ''' For each face, creates a virtual part, offsets the face outline into its sketch,
        ''' extrudes it, and links the thickness to a custom property; any exception stops the
        ''' remaining faces.
        ''' </summary>
        Public Sub Process(ByVal context As IContext, ByVal swModel As Solid.ModelDoc2, lstFaces As List(Of Solid.Face2))

            Try
                Dim swAssy As Solid.AssemblyDoc = swModel
                Dim swModelDocExt As Solid.ModelDocExtension = swModel.Extension
                ' The root component's name is the last part of each name@component@assembly
                ' selection string below.
                Dim swRootComponent As Solid.Component2 = swModel.ConfigurationManager.ActiveConfiguration.GetRootComponent3(True)
                Dim swSelMgr As Solid.SelectionMgr = swModel.SelectionManager

                For Each swSelectedFace As Solid.Face2 In lstFaces
                    Dim selData As Solid.SelectData = Nothing
                    Dim swEntity As Solid.Entity = swSelectedFace
                    ' Selecting without append clears earlier selections, so the command works on
                    ' this face alone.
                    swEntity.Select4(False, selData)

                    swModelDocExt.RunCommand(169, "")

                    Dim swFace As Solid.Face2 = Nothing
                    Dim component As Solid.Component2 = Nothing
                    ' The new part's component comes back through the ByRef argument, then is
                    ' selected and opened for in-context editing.
                    Dim lError As Long = swAssy.InsertNewVirtualPart(swFace, component)
                    component.Select(False)

                    Dim errors As Integer = 0
                    swAssy.EditPart2(True, True, errors)

                    ' Fallback sketch name, used if the walk below finds no profile feature.
                    Dim skizzenName As String = "Skizze1"

                    Dim feature As Solid.Feature = component.GetModelDoc2.FirstFeature()
                    Dim planeName As String = String.Empty
                    Dim count As Integer = 0

                    ' Walks the new part's feature tree: the last sketch found sets skizzenName,
                    ' and the second reference plane sets planeName. Example: with planes A, B and
                    ' C in tree order, count reaches 2 at B, so planeName is B.
                    While Not feature Is Nothing
                        Select Case feature.GetTypeName2()
                            Case "ProfileFeature"
                                skizzenName = feature.Name
                            Case "RefPlane"
                                count += 1
                                If count = 2 Then
                                    planeName = feature.Name
                                End If
                        End Select
                        feature = feature.GetNextFeature()
                    End While

                    Dim modelDoc As Solid.ModelDoc2 = component.GetModelDoc2

                    ' Appends that plane to the selection, which the reference plane below is
                    ' built from.
                    swModelDocExt.SelectByID2(String.Format("{0}@{1}@{2}", planeName, component.Name, swRootComponent.Name2), "PLANE", 0, 0, 0, True, 0, Nothing, 0)

                    Dim swRefPlane1 As Solid.RefPlane = CType(swModel.FeatureManager.InsertRefPlane(swRefPlaneReferenceConstraints_e.swRefPlaneReferenceConstraint_Distance, 0.019, 0, 0.0, 0, 0.0), Solid.RefPlane)
                    Dim NamePlane2 As String = swModel.GetEntityName(swRefPlane1)

                    ' Dimension D1 of the new plane is found by name, and the matching display
                    ' dimension gets the linked text Thickness.
                    Dim myDim As Solid.Dimension = swModel.Parameter(String.Format("D1@{0}@{1}", NamePlane2, component.Name))
                    feature = CType(myDim.GetFeatureOwner(), Solid.Feature)
                    Dim DispDim As Solid.DisplayDimension = feature.GetFirstDisplayDimension()

                    While Not DispDim Is Nothing
                        If DispDim.GetDimension() Is myDim Then
                            DispDim.SetLinkedText("Thickness")
                            Exit While
                        End If
                        DispDim = feature.GetNextDisplayDimension(DispDim)
                    End While

                    ' The sketch is selected alone and opened, and the original face is reselected
                    ' so the offset follows its edges.
                    swModelDocExt.SelectByID2(String.Format("{0}@{1}@{2}", skizzenName, component.Name, swRootComponent.Name2), "SKETCH", 0, 0, 0, False, 0, Nothing, 0)

                    swModel.EditSketch()
                    swEntity.Select4(False, selData)

                    ' The offset distance comes from the settings, with a default of 0.03;
                    ' InsertSketch(True) then closes the sketch.
                    swModel.SketchOffsetEntities2(_settings.Offset, False, False)
                    swModel.SketchManager.InsertSketch(True)

                    ' Closing the sketch can leave the assembly as the edit target; the title
                    ' comparison detects that and reopens the part so the extrusion lands in it.
                    Dim editTargetTitle As String = CType(swAssy.GetEditTarget, Solid.ModelDoc2).GetTitle
                    Dim modelTitle As String = swModel.GetTitle

                    If editTargetTitle.Equals(modelTitle) Then
                        component.Select(False)
                        swAssy.EditPart2(True, True, errors)
                    End If

                    swModelDocExt.SelectByID2(String.Format("{0}@{1}@{2}", skizzenName, component.Name, swRootComponent.Name2), "SKETCH", 0, 0, 0, True, 0, Nothing, 0)
                    ' Single-direction blind extrusion 0.02 deep, with its direction taken from
                    ' FlipDirectionOfDischarge.
                    feature = swModel.FeatureManager.FeatureExtrusion3(True, False, _settings.FlipDirectionOfDischarge, 0, 0, 0.02, 0.001, False, False, False, False, 0.0, 0.0, False, False, False, False, True, True, True, 0, 0.0, False)

                    ' A failed extrusion is only reported; the pass still deletes the helper plane
                    ' and goes on.
                    If feature Is Nothing Then
                        context.IoService.SendMessage("Feature wurde durch SOLIDWORKS nicht erzeugt.", Name, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.OkOnly, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Error)
                    Else
                        Dim swExtrudedFeatureData As Solid.ExtrudeFeatureData2 = TryCast(feature.GetDefinition, Solid.ExtrudeFeatureData2)
                        If swExtrudedFeatureData IsNot Nothing Then
                            ' ModifyDefinition needs AccessSelections before it and
                            ' ReleaseSelectionAccess after it to change the extrusion's
                            ' definition.
                            swExtrudedFeatureData.AccessSelections(swModel, component)
                            swExtrudedFeatureData.LinkToThickness = True

                            feature.ModifyDefinition(swExtrudedFeatureData, swModel, component)
                            swExtrudedFeatureData.ReleaseSelectionAccess()
                        End If
                    End If

                    ' Removes the helper plane by selecting it alone by name.
                    swModelDocExt.SelectByID2(String.Format("{0}@{1}@{2}", NamePlane2, component.Name, swRootComponent.Name2), "PLANE", 0, 0, 0, False, 0, Nothing, 0)
                    swModel.EditDelete()

                    Dim swCustPropMgr As Solid.CustomPropertyManager = modelDoc.Extension.CustomPropertyManager("")
                    ' Example: for a component named P1 the value is "Thickness@P1", quotes
                    ' included; Add3 stores it under Dicke and replaces any existing value.
                    Dim partString As String = Chr(34) & "Thickness@" & component.Name & Chr(34)

                    Dim lProperty As Long = swCustPropMgr.Add3("Dicke", CType(swCustomInfoType_e.swCustomInfoText, Integer), partString, CType(swCustomPropertyAddOption_e.swCustomPropertyDeleteAndAdd, Integer))

                    ' Returns to assembly editing so the next face starts from the assembly.
                    swAssy.EditAssembly()
                Next

                ' After all faces, the model shows the named view *Isometrisch and zooms to fit.
                swModel.ShowNamedView2("*Isometrisch", 7)
                swModel.ViewZoomtofit2()
            Catch ex As Exception
                ' The message carries the tool name and the exception text.
                context.IoService.SendMessage($"Es ist eine Fehler bei {Name} aufgetreten: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Raises RunEnd with empty event data.
        ''' </summary>
        Friend Sub OnRunEnd()
            RaiseEvent RunEnd(Me, New EventArgs())
        End Sub
    End Class

    <Serializable>
    <System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class CreatePlatesSettings
        Inherits ViewModel
        Implements ISettings

        ''' <summary>
        ''' Defaults that stay in place when no XML is loaded or an element is missing.
        ''' </summary>
        Private _offset As Double = 0.03
        Private _flipDirectionOfDischarge As Boolean = True

        Public Property Offset As Double
            Get
                Return _offset
            End Get
            Set(value As Double)
                ' PropertyChanged fires only on a real change, so setting the same value twice
                ' raises it once.
                If Not value.Equals(_offset) Then
                    _offset = value
                    OnPropertyChanged("Offset")
                End If
            End Set
        End Property

        Public Property FlipDirectionOfDischarge As Boolean
            Get
                Return _flipDirectionOfDischarge
            End Get
            Set(value As Boolean)
                If Not value.Equals(_flipDirectionOfDischarge) Then
                    _flipDirectionOfDischarge = value
                    OnPropertyChanged("FlipDirectionOfDischarge")
                End If
            End Set
        End Property

    End Class
End Namespace
