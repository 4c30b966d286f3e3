Imports SOLROTIA.FrameWork.MVVM

Partial Public Class CreatePlateSettingsControl
    Implements ISettingsControl

#Region "Constructors"

    ''' <summary>
    ''' InitializeComponent must run before any control defined in the XAML is used.
    ''' </summary>
    Public Sub New()


        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

#End Region


    Public ReadOnly Property SettingName As String Implements ISettingsControl.SettingName
        Get
            Return "Autoplatte"
        End Get
    End Property
End Class
