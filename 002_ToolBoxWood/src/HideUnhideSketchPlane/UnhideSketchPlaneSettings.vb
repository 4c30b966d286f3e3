' Defines an empty settings class for the unhide command that can be serialized and used wherever
' ISettings is expected.
Imports System.Xml.Serialization
Imports SOLROTIA.FrameWork.MVVM
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Namespace HideUnhideSketchPlane
    <System.Serializable(),
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
    Public Class UnhideSketchPlaneSettings
        Inherits ViewModelBase.ViewModel
        Implements ISettings
    End Class
End Namespace
