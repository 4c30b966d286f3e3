' Cuts one or more assembly components with a picked plane or face, with an optional gap, and acts
' as a toolbox tool. Run only opens the property manager page and passes itself to it. Process
' then does the work for each component in turn: it edits the component in context, cuts it,
' checks which side was kept, and groups the new features into a folder. Settings round-trip
' through XML, and RunEnd is raised only through OnRunEnd.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Namespace ButtJoint
Public Class ButtJoint
    Implements IToolBoxWood

    Sub New()
        _settings = New ButtJointSettings
    End Sub

    Event RunEnd As IToolBoxWood.RunEndEventHandler Implements IToolBoxWood.RunEnd
    ''' <summary>
    ''' Replaced as a whole by LoadSettingsXml, so references to the old object go stale after a
    ''' load.
    ''' </summary>
    Private _settings As ButtJointSettings


    ReadOnly Property Settings As ISettings Implements IToolBoxWood.Settings
        Get
            Return _settings
        End Get
    End Property

    ReadOnly Property SettingsControl As ISettingsControl Implements IToolBoxWood.SettingsControl
        Get
            ' The tool has no settings control of its own.
            Return Nothing
        End Get
    End Property
    ReadOnly Property DocumentsEnabled As IToolBoxWood.Document Implements IToolBoxWood.DocumentsEnabled
        Get
            ' Process casts the active document to AssemblyDoc, so it works only in assemblies.
            Return IToolBoxWood.Document.Assembly
        End Get
    End Property
    ReadOnly Property Name As String Implements IToolBoxWood.Name
        Get
            ' Also used as the sender of every message and as the base name of the feature
            ' folders.
            Return "Stoß"
        End Get
    End Property
    ReadOnly Property ToolTip As String Implements IToolBoxWood.ToolTip
        Get
            Return "Stoß"
        End Get
    End Property
    ReadOnly Property Hint As String Implements IToolBoxWood.Hint
        Get
            Return "Schneidet ein oder mehrere Komponenten entlang der ausgewählten Referenz. Wählen Sie das Schneidewerkzeug (Ebene, Fläche oder Oberfläche) und die zu schneidenden Komponenten aus. Legen Sie die Option für den Spalt im PropertyManager fest."
        End Get
    End Property
    ReadOnly Property Guid As String Implements IToolBoxWood.Guid
        Get
            Return "{21707F94-9375-4426-AFDB-B74A908F42EB}"
        End Get
    End Property
    ReadOnly Property IconRessourceName As String Implements IToolBoxWood.IconRessourceName
        Get
            Return "ButtJoint.svg"
        End Get
    End Property
    ReadOnly Property Order As Integer Implements IToolBoxWood.Order
        Get
            Return 3
        End Get
    End Property

    Sub LoadSettingsXml(xml As String) Implements IToolBoxWood.LoadSettingsXml
        ' On null or empty XML the current settings stay in place; they are not reset to defaults.
        If Not String.IsNullOrEmpty(xml) Then
            Dim sr As New StringReader(xml)
            Dim mySerializer As New XmlSerializer(_settings.GetType)
            ' Deserialize returns Object, and the assignment relies on an implicit conversion to
            ' ButtJointSettings.
            _settings = mySerializer.Deserialize(sr)
            sr.Close()
        End If
    End Sub

    Function SaveSettingsXml() As String Implements IToolBoxWood.SaveSettingsXml
        Dim sw As New StringWriter
        Dim mySerializer As New XmlSerializer(_settings.GetType)
        mySerializer.Serialize(sw, _settings)
        sw.Close()
        ' StringWriter still returns its text after Close, so the order of these two lines does
        ' not matter.
        Return sw.ToString
    End Function

    Public Sub Run(context As IContext) Implements IToolBoxWood.Run

        Dim pm As New ButtJointPropertyManagerPage(context, Me)
        ' Run raises no RunEnd itself; it only opens the page.
        pm.Show()


    End Sub

    ''' <summary>
    ''' Cuts each component along the picked face or plane. With a gap, an offset surface of the
    ''' reference at the gap's distance is the cutting tool. A cut that leaves less than half of the
    ''' volume is redone on the other side with the offset surface flipped, so the gap always comes
    ''' off the part that is kept. Cut and offset surface go into one folder per component.
    ''' </summary>
    Public Sub Process(context As IContext, face1 As Entity, compList As List(Of Component2), gap As Double)
        Try
            Dim swModel As ModelDoc2 = context.SwApp.ActiveDoc
            ' If the active document is not an assembly, this cast fails and the outer Catch
            ' reports it.
            Dim swAssy As AssemblyDoc = swModel
            Dim nFeatures As Integer

            ' Stops with a single message before any editing when the tool or the component list
            ' is missing or empty.
            If face1 Is Nothing OrElse compList Is Nothing OrElse compList.Count = 0 Then
                context.IoService.SendMessage("Selektion nicht korrekt.", Me.Name)
                Exit Sub
            End If
            ' The reference is reselected after every switch between part and assembly editing.
            Dim reference As Entity = face1.GetSafeEntity

            For i As Integer = 0 To compList.Count - 1
                Try
                    swModel.ClearSelection2(True)
                    ' Editing in context needs the component to be the only selection, so the
                    ' selection is cleared first.
                    compList(i).Select4(False, Nothing, False)
                    swAssy.EditPart()

                    Dim swFeatMgr As FeatureManager = swModel.FeatureManager
                    Dim swCompoDoc As ModelDoc2 = swAssy.GetEditTarget
                    ' The volume before cutting is the reference for the side check below.
                    Dim volume As Double = swCompoDoc.Extension.CreateMassProperty.Volume

                    swModel.ClearSelection2(True)
                    ' With no gap, this selection is the cutting tool; with a gap, it is the input
                    ' of the offset surface.
                    reference.Select4(True, Nothing)

                    Dim swOffsetFeat As Feature = Nothing
                    If gap <> 0.0 Then
                        ' The sign of the gap picks the side of the offset surface.
                        swOffsetFeat = swFeatMgr.InsertOffsetSurface(Math.Abs(gap), gap < 0)
                        If swOffsetFeat Is Nothing Then
                            context.IoService.SendMessage("Versatzfläche konnte nicht eingefügt werden.", Me.Name)
                            Continue For
                        End If
                        swModel.ClearSelection2(True)
                        ' The offset surface replaces the reference as the selection, so the cut
                        ' uses the offset and not the original face.
                        swOffsetFeat.Select2(False, 0)
                    End If

                    ' nFeatures only receives an output count; its value is not read afterwards.
                    Dim swCutFeat As Feature = swFeatMgr.InsertCutSurface(False, 0, False, True, Nothing, nFeatures)
                    If swCutFeat Is Nothing Then
                        context.IoService.SendMessage("Oberflächenschnitt konnte nicht eingefügt werden.", Me.Name)
                        Continue For
                    End If

                    ' Less than half of the volume left: the wrong side was kept.
                    If swCompoDoc.Extension.CreateMassProperty.Volume < volume / 2 Then
                        swModel.ClearSelection2(True)
                        ' The wrong cut is deleted before the other side is cut, so only one cut
                        ' per component remains.
                        swCutFeat.Select2(False, 0)
                        swModel.EditDelete()

                        swModel.ClearSelection2(True)
                        If swOffsetFeat IsNot Nothing Then
                            ' The offset is flipped to the other side of the reference as well, so
                            ' the gap still comes off the kept part.
                            FlipOffsetFeature(swModel, compList(i), swOffsetFeat)
                            swOffsetFeat.Select2(False, 0)
                        Else
                            reference.Select4(False, Nothing)
                        End If

                        ' The first argument now asks for the flipped side. Example: 2.0 before,
                        ' 0.6 after the first cut gives 0.6 < 1.0, so this branch runs.
                        swCutFeat = swFeatMgr.InsertCutSurface(True, 0, False, True, Nothing, nFeatures)
                        If swCutFeat Is Nothing Then
                            context.IoService.SendMessage("Oberflächenschnitt konnte nicht eingefügt werden.", Me.Name)
                            Continue For
                        End If
                    End If

                    ' The containing folder takes the current selection.
                    swModel.ClearSelection2(True)
                    swCutFeat.Select2(True, 0)
                    If swOffsetFeat IsNot Nothing Then swOffsetFeat.Select2(True, 0)
                    ' Without a folder the features stay ungrouped; the folder is only renamed
                    ' when it was created.
                    Dim swFeatFolder As Feature = swFeatMgr.InsertFeatureTreeFolder2(swFeatureTreeFolderType_e.swFeatureTreeFolder_Containing)
                    If swFeatFolder IsNot Nothing Then SetFoldername(swFeatFolder, Me.Name)
                    swModel.ClearSelection2(True)
                Catch ex As Exception
                    ' A failure on one component is reported, and the next one is still cut.
                    context.IoService.SendMessage($"Es ist ein Fehler bei der Verarbeitung (Selektion Nr. {i.ToString}) aufgetreten.{vbCrLf}Fehler: {ex.Message}", Me.Name)
                Finally
                    ' Also runs on Continue For, so editing always returns to the assembly.
                    swAssy.EditAssembly()
                End Try
            Next
            ' Runs once after all components, whatever happened to each one.
            swModel.Extension.RunCommand(2555, "")
        Catch ex As Exception
            context.IoService.SendMessage($"Es ist eine Fehler bei {Me.Name} aufgetreten: {ex.Message}")
        End Try
    End Sub

    Private Sub SetFoldername(swFeat As SolidWorks.Interop.sldworks.Feature, name As String)
        ' Tries Name1, Name2 and so on, for example "Stoß1" and then "Stoß2" if the first is
        ' taken. The name counts as accepted only when reading it back gives the same text.
        For i As Integer = 1 To 9999
            Dim featureName As String = name & i.ToString
            swFeat.Name = featureName
            If swFeat.Name.Equals(featureName) Then
                Exit For
            End If
        Next
    End Sub

    Friend Sub OnRunEnd()
        RaiseEvent RunEnd(Me, EventArgs.Empty)
    End Sub

    Private Sub FlipOffsetFeature(swModel As ModelDoc2, comp As Component2, swFeat As Feature)
        Dim swSurfOffsetFeat As SurfaceOffsetFeatureData = swFeat.GetDefinition()
        ' Only the flip flag changes; distance and faces keep their values.
        swSurfOffsetFeat.Flip = Not swSurfOffsetFeat.Flip
        ' The component is passed because the feature is edited inside the assembly.
        swFeat.ModifyDefinition(swSurfOffsetFeat, swModel, comp)
    End Sub
End Class
End Namespace
