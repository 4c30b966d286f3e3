' Node of the settings tree: a label, a tooltip, an optional settings page and observable child
' nodes.
Imports SOLROTIA.FrameWork.MVVM.ViewModelBase

Public Class TvItem
    Inherits ViewModel

    Public Property Name As String
    Public Property ToolTip As String
    Public Property Control As ISettingsControl
    Public Property Items As New ObjectModel.ObservableCollection(Of TvItem)()


End Class
