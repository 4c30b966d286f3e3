Imports SOLROTIA.FrameWork.MVVM

Namespace RotateHatches
''' <summary>
''' Empty settings type, kept so the tool has an object to serialize as XML.
''' </summary>
<Serializable>
<Runtime.InteropServices.ClassInterface(Runtime.InteropServices.ClassInterfaceType.None)>
Public Class RotateHatchesSettings
    Inherits ViewModelBase.ViewModel
    Implements ISettings

End Class
End Namespace
