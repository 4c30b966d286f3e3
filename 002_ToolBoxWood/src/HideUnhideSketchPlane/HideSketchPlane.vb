' Provides the toolbox command that hides sketches and reference planes in the active document by
' calling the shared SketchPlane routine with Hide. Its empty settings class is stored and
' restored through XmlSerializer in the same way as the other commands. Run raises RunEnd in its
' Finally block, so listeners learn the run finished even after an error.
Imports System.IO
Imports System.Xml.Serialization
Imports SOLROTIA.FrameWork.MVVM
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Namespace HideUnhideSketchPlane

    <System.Serializable(),
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class HideSketchPlaneSettings
        Inherits ViewModelBase.ViewModel
        Implements ISettings

    End Class

    Public Class HideSketchPlane
        Implements IToolBoxWood

        Private _settings As New HideSketchPlaneSettings

        Public Event RunEnd As IToolBoxWood.RunEndEventHandler Implements IToolBoxWood.RunEnd

        Public ReadOnly Property Settings As ISettings Implements IToolBoxWood.Settings
            Get
                Return _settings
            End Get
        End Property

        Public ReadOnly Property SettingsControl As ISettingsControl Implements IToolBoxWood.SettingsControl
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property DocumentsEnabled As IToolBoxWood.Document Implements IToolBoxWood.DocumentsEnabled
            Get
                ' The combined flags make the command available in both assemblies and parts.
                Return IToolBoxWood.Document.Assembly Or IToolBoxWood.Document.Part
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IToolBoxWood.Name
            Get
                Return "Referenzgeometrie ausblenden"
            End Get
        End Property

        Public ReadOnly Property ToolTip As String Implements IToolBoxWood.ToolTip
            Get
                Return "Referenzgeometrie ausblenden"
            End Get
        End Property

        Public ReadOnly Property Hint As String Implements IToolBoxWood.Hint
            Get
                Return "Blendet alle Ebenen und Skizzen auf oberster Ebene aus."
            End Get
        End Property

        Public ReadOnly Property Guid As String Implements IToolBoxWood.Guid
            Get
                Return "{02F57F85-C8D8-472C-9397-680736EF1DF6}"
            End Get
        End Property

        Public ReadOnly Property IconRessourceName As String Implements IToolBoxWood.IconRessourceName
            Get
                Return "HideSketchPlane.svg"
            End Get
        End Property

        Public ReadOnly Property Order As Integer Implements IToolBoxWood.Order
            Get
                Return 6
            End Get
        End Property

        Public Sub LoadSettingsXml(xml As String) Implements IToolBoxWood.LoadSettingsXml
            ' A default instance replaces the old one before parsing, so null or empty XML resets
            ' the settings.
            _settings = New HideSketchPlaneSettings

            If Not String.IsNullOrEmpty(xml) Then
                Dim sr As New StringReader(xml)
                Dim x As New XmlSerializer(_settings.GetType)

                ' The serializer is built from the runtime type of the fresh instance, which
                ' matches the cast target.
                _settings = DirectCast(x.Deserialize(sr), HideSketchPlaneSettings)
                sr.Close()
            End If
        End Sub

        Public Function SaveSettingsXml() As String Implements IToolBoxWood.SaveSettingsXml
            Dim sw As New StringWriter()
            Dim x As New XmlSerializer(_settings.GetType)

            x.Serialize(sw, _settings)
            ' The StringWriter's contents survive Close, so the ToString call below still returns
            ' the XML.
            sw.Close()

            Return sw.ToString()
        End Function

        Public Sub Run(context As IContext) Implements IToolBoxWood.Run
            Try

                ' All feature walking happens in the shared routine; this class only chooses the
                ' Hide mode.
                HideUnhideSketchPlane.SketchPlane(context, HideUnhideSketchPlane.HideUnhide.Hide)
            Catch ex As Exception
                ' Only the message text is passed here, so the IO service's default caption,
                ' reaction and type apply.
                context.IoService.SendMessage(String.Format("Es ist eine Fehler bei {0} aufgetreten: {1}", Name, ex.Message))
            Finally

                ' Raised after success or failure, which lets a subscribed AddinItem save any
                ' settings changed during the run.
                RaiseEvent RunEnd(Me, New EventArgs)
            End Try
        End Sub
    End Class
End Namespace
