Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Namespace ButtJoint
''' <summary>
''' Assembly-only tool that cuts components along a chosen plane or face. Run only opens the
''' property manager page, and the finish is signalled later through OnRunEnd.
''' </summary>
Public Class ButtJoint
    Implements IToolBoxWood

    Sub New()
        _settings = New ButtJointSettings
    End Sub

    Event RunEnd As IToolBoxWood.RunEndEventHandler Implements IToolBoxWood.RunEnd
    Private _settings As ButtJointSettings


    ReadOnly Property Settings As ISettings Implements IToolBoxWood.Settings
        Get
            Return _settings
        End Get
    End Property

    ReadOnly Property SettingsControl As ISettingsControl Implements IToolBoxWood.SettingsControl
        Get
            Return Nothing
        End Get
    End Property
    ReadOnly Property DocumentsEnabled As IToolBoxWood.Document Implements IToolBoxWood.DocumentsEnabled
        Get
            Return IToolBoxWood.Document.Assembly
        End Get
    End Property
    ReadOnly Property Name As String Implements IToolBoxWood.Name
        Get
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
        ' Unlike the other tools, settings are not reset here, so null or empty XML keeps the
        ' current settings.
        If Not String.IsNullOrEmpty(xml) Then
            Dim sr As New StringReader(xml)
            Dim myMarerialSerializer As New XmlSerializer(_settings.GetType)
            _settings = myMarerialSerializer.Deserialize(sr)
            sr.Close()
        End If
    End Sub

    Function SaveSettingsXml() As String Implements IToolBoxWood.SaveSettingsXml
        Dim sw As New StringWriter
        Dim mySerializer As New XmlSerializer(_settings.GetType)
        mySerializer.Serialize(sw, _settings)
        sw.Close()
        Return sw.ToString
    End Function

    Public Sub Run(context As IContext) Implements IToolBoxWood.Run

        ' Run returns right after showing the page. RunEnd is not raised here.
        Dim pm As New ButtJointPropertyManagerPage(context, Me)
        pm.Show()


    End Sub

    ''' <summary>
    ''' Tries name1, name2 and so on, keeping the first name that reads back unchanged. A name
    ''' counts as rejected when Name differs after assignment. If all 9999 are rejected, the feature
    ''' keeps whatever name the last attempt left.
    ''' </summary>
    Private Sub SetFoldername(swFeat As SolidWorks.Interop.sldworks.Feature, name As String)
        For i As Integer = 1 To 9999
            Dim featureName As String = name & i.ToString
            swFeat.Name = featureName
            If swFeat.Name.Equals(featureName) Then
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Friend, so the property manager page can signal that the tool has finished.
    ''' </summary>
    Friend Sub OnRunEnd()
        RaiseEvent RunEnd(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Toggles the side of a surface offset. ModifyDefinition receives the component so the change
    ''' applies in that component's context.
    ''' </summary>
    Private Sub FlipOffsetFeature(swModel As ModelDoc2, comp As Component2, swFeat As Feature)
        Dim swSurfOffsetFeat As SurfaceOffsetFeatureData = swFeat.GetDefinition()
        swSurfOffsetFeat.Flip = Not swSurfOffsetFeat.Flip
        swFeat.ModifyDefinition(swSurfOffsetFeat, swModel, comp)
    End Sub
End Class
End Namespace
