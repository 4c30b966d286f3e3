' Wraps one loaded add-in and the assembly it came from, and passes the add-in's descriptive
' properties through unchanged. The constructor subscribes to the add-in's settings
' PropertyChanged event and to its RunEnd event. Any change to the settings marks the item dirty.
' When a run ends, the shared global Settings object is saved only if something changed. Run
' clears the dirty flag before delegating, so only changes made during that run cause a save.
' SetSettings must have been called before a run ends with changes, because OnRunEnd saves through
' the stored global settings.
Imports System.ComponentModel

Public Class AddinItem
    Private _Addin As IToolBoxWood
    Private _globalSettings As Settings
    Private _settingsChanged As Boolean = False

    Private ReadOnly Property Addin As IToolBoxWood
        Get
            Return _Addin
        End Get
    End Property
    Property AssemblyAddin As Reflection.Assembly
    Property CommandId As Integer
    Property UserId As Integer


    Public Sub New(addin As IToolBoxWood, assembly As Reflection.Assembly)
        _Addin = addin
        AssemblyAddin = assembly

        If Not Me.Addin Is Nothing Then
            ' DirectCast requires the settings object to implement INotifyPropertyChanged and
            ' throws InvalidCastException otherwise.
            AddHandler (DirectCast(Me.Addin.Settings, INotifyPropertyChanged)).PropertyChanged, AddressOf OnPropertyChangedSettings
            AddHandler Me.Addin.RunEnd, AddressOf OnRunEnd
        End If
    End Sub

    Public ReadOnly Property DocumentsEnabled As IToolBoxWood.Document
        Get
            Return Addin.DocumentsEnabled
        End Get
    End Property

    Public ReadOnly Property Guid As String
        Get
            Return Addin.Guid
        End Get
    End Property

    Public ReadOnly Property Hint As String
        Get
            Return Addin.Hint
        End Get
    End Property

    Public ReadOnly Property IconRessourceName As String
        Get
            Return Addin.IconRessourceName
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return Addin.Name
        End Get
    End Property

    Public ReadOnly Property Settings As ISettings
        Get
            Return Addin.Settings
        End Get
    End Property

    Public ReadOnly Property SettingsControl As ISettingsControl
        Get
            Return Addin.SettingsControl
        End Get
    End Property

    Public ReadOnly Property ToolTip As String
        Get
            Return Addin.ToolTip
        End Get
    End Property

    Public ReadOnly Property Order As Integer
        Get
            Return Addin.Order
        End Get
    End Property

    Private Sub OnPropertyChangedSettings(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        _settingsChanged = True
    End Sub

    Private Sub OnRunEnd(sender As Object, e As EventArgs)
        If _settingsChanged Then
            _globalSettings.Save()
        End If
    End Sub

    Public Sub Run(context As IContext)
        _settingsChanged = False

        Addin.Run(context)
    End Sub

    Public Sub LoadXmlSettings(xml As String)
        ' The handler is detached from the current settings object because LoadSettingsXml may
        ' replace that instance. Reattaching through Addin.Settings afterwards binds to whatever
        ' instance the add-in now returns.
        RemoveHandler (DirectCast(Addin.Settings, INotifyPropertyChanged)).PropertyChanged, AddressOf OnPropertyChangedSettings

        Addin.LoadSettingsXml(xml)

        AddHandler (DirectCast(Addin.Settings, INotifyPropertyChanged)).PropertyChanged, AddressOf OnPropertyChangedSettings

        ' Freshly loaded values are the baseline, not a user change, so they never trigger a save
        ' on their own.
        _settingsChanged = False
    End Sub

    Public Function SaveXmlSettings() As String
        Return Addin.SaveSettingsXml
    End Function

    Public Sub SetSettings(globalSettings As Settings)
        _globalSettings = globalSettings
    End Sub
End Class
