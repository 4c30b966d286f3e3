' Toolbox tool for parts and assemblies that shows planes and sketches again. It passes the work
' to SketchPlane in Unhide mode. Settings round-trip as XML and are reset before each load. Run
' reports any exception as a message and raises RunEnd in every case.
Namespace HideUnhideSketchPlane
Public Class UnhideSketchPlane
    Implements IToolBoxWood

    Sub New()
        _settings = New UnhideSketchPlaneSettings
    End Sub

    Event RunEnd As IToolBoxWood.RunEndEventHandler Implements IToolBoxWood.RunEnd
    Private _settings As UnhideSketchPlaneSettings


    ReadOnly Property Settings As ISettings Implements IToolBoxWood.Settings
        Get
            Return _settings
        End Get
    End Property

    ReadOnly Property SettingsControl As ISettingsControl Implements IToolBoxWood.SettingsControl
        Get
            ' No settings control is offered for this tool.
            Return Nothing
        End Get
    End Property

    ReadOnly Property DocumentsEnabled As IToolBoxWood.Document Implements IToolBoxWood.DocumentsEnabled
        Get
            ' The flags are combined, so the tool is enabled for both document kinds.
            Return IToolBoxWood.Document.Assembly Or IToolBoxWood.Document.Part
        End Get
    End Property

    ReadOnly Property Name As String Implements IToolBoxWood.Name
        Get
            Return "Referenzgeometrie einblenden"
        End Get
    End Property

    ReadOnly Property ToolTip As String Implements IToolBoxWood.ToolTip
        Get
            Return "Referenzgeometrie einblenden"
        End Get
    End Property

    ReadOnly Property Hint As String Implements IToolBoxWood.Hint
        Get
            Return "Blendet alle Ebenen und Skizzen auf oberster Ebene ein."
        End Get
    End Property

    ReadOnly Property Guid As String Implements IToolBoxWood.Guid
        Get
            Return "{C91E9EB0-E208-47C7-92DD-A13FE64C5942}"
        End Get
    End Property

    ReadOnly Property IconRessourceName As String Implements IToolBoxWood.IconRessourceName
        Get
            Return "UnhideSketchPlane.svg"
        End Get
    End Property

    ReadOnly Property Order As Integer Implements IToolBoxWood.Order
        Get
            Return 5
        End Get
    End Property

    Sub LoadSettingsXml(xml As String) Implements IToolBoxWood.LoadSettingsXml

        ' The reset means null or empty XML leaves default settings and not the old ones.
        _settings = New UnhideSketchPlaneSettings
        If Not String.IsNullOrEmpty(xml) Then
            'Einstellungen einlesen
            Dim sr As New System.IO.StringReader(xml)
            Dim mySerializer As New Xml.Serialization.XmlSerializer(_settings.GetType)
            ' Deserialize returns Object, and the assignment relies on an implicit conversion to
            ' the settings type.
            _settings = mySerializer.Deserialize(sr)
            sr.Close()
        End If

    End Sub

    Function SaveSettingsXml() As String Implements IToolBoxWood.SaveSettingsXml
        'Einstellungen als String serialisieren
        Dim sw As New System.IO.StringWriter
        Dim mySerializer As New Xml.Serialization.XmlSerializer(_settings.GetType)
        mySerializer.Serialize(sw, _settings)
        sw.Close()
        Return sw.ToString
    End Function


    Public Sub Run(context As IContext) Implements IToolBoxWood.Run
        Try
            ' All of the document work happens in this single call; this class only wraps it with
            ' error handling.
            HideUnhideSketchPlane.SketchPlane(context, HideUnhideSketchPlane.HideUnhide.Unhide)
        Catch ex As Exception
            context.IoService.SendMessage(String.Format("Es ist eine Fehler bei {0} aufgetreten: {1}", Me.Name, ex.Message))
        Finally
            ' Raised in Finally, so listeners are told the run ended even after an error.
            RaiseEvent RunEnd(Me, EventArgs.Empty)
        End Try
    End Sub


End Class
End Namespace
