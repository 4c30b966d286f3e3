''' <summary>
''' Provides this settings control's name, the fixed text Autoplatte.
''' </summary>
Friend Class CreatePlateSettingsControl
    Implements ISettingsControl

    Public ReadOnly Property SettingName As String Implements ISettingsControl.SettingName
        Get
            Return "Autoplatte"
        End Get
    End Property
End Class
