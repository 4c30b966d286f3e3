''' <summary>
''' Settings page whose SettingName is a fixed title for the cut-list folder options.
''' </summary>
Friend Class CutListFolderRenamerSettingsControl
    Implements ISettingsControl
    Public ReadOnly Property SettingName As String Implements ISettingsControl.SettingName
        Get
            Return "Zuschnittslistenordner"
        End Get
    End Property
End Class
