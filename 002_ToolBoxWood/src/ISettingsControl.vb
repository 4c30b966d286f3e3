''' <summary>
''' Supplies the label a settings page shows under in the settings tree.
''' </summary>
Public Interface ISettingsControl

    ReadOnly Property SettingName As String
End Interface
