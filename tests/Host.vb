Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports Xunit

' The settings file is shared by all tests, so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the host as the example does: a stand-in host with a document, the add-in connected to it.
''' The settings file the connect writes is removed before and after.
''' </summary>
Public Class Host
    Implements IDisposable

    Public ReadOnly SwApp As New SldWorks() With {.Revision = "30.1.0"}
    Public ReadOnly Addin As New SwAddin()

    Public Sub New(Optional docType As swDocumentTypes_e = swDocumentTypes_e.swDocPART)
        DeleteSettings()
        SwApp.NewDocument(docType, "Dokument1")
        Assert.True(Addin.ConnectToSW(SwApp, 7))
    End Sub

    Public ReadOnly Property Group As CommandGroup
        Get
            Return SwApp.CommandManager.Groups.Single()
        End Get
    End Property

    Public Shared Sub DeleteSettings()
        If IO.File.Exists(Settings.File) Then IO.File.Delete(Settings.File)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteSettings()
    End Sub
End Class
