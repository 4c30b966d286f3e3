Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports Xunit

' The settings file and the log are shared by all tests, so they run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays the host as the example does: a stand-in host with a document, the add-in connected to it,
''' callbacks called by the strings the add-in gave. The settings file is removed afterwards.
''' </summary>
Public Class Host
    Implements IDisposable

    Public ReadOnly SwApp As New SldWorks()
    Public ReadOnly Addin As New SwAddin()

    Public Sub New(Optional docType As swDocumentTypes_e = swDocumentTypes_e.swDocPART, Optional revision As String = "30.1.0", Optional keepSettings As Boolean = False)
        If Not keepSettings Then DeleteSettings()
        SwApp.Revision = revision
        If docType <> swDocumentTypes_e.swDocNONE Then SwApp.NewDocument(docType, "Dokument1")
        Assert.True(Addin.ConnectToSW(SwApp, 7))
    End Sub

    Public ReadOnly Property Group As CommandGroup
        Get
            Return SwApp.CommandManager.Groups.Single()
        End Get
    End Property

    ''' <summary>Calls a callback string such as "RunAddin({guid})" on the callback object.</summary>
    Public Function CallBack(callbackString As String) As Object
        Dim open = callbackString.IndexOf("("c)
        If open < 0 Then Return CallByName(SwApp.CallbackTarget, callbackString, CallType.Method)
        Return CallByName(SwApp.CallbackTarget, callbackString.Substring(0, open), CallType.Method, callbackString.Substring(open + 1).TrimEnd(")"c))
    End Function

    ''' <summary>The tools as the add-in loads them.</summary>
    Public Shared Function LoadTools() As List(Of AddinItem)
        Dim tools As New List(Of AddinItem)
        Call New SwAddin().LoadAddins(tools)
        Return tools
    End Function

    Public Shared Sub DeleteSettings()
        If IO.File.Exists(Settings.File) Then IO.File.Delete(Settings.File)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        DeleteSettings()
    End Sub
End Class

''' <summary>
''' A tool joined as AddAddinFromAssembly joins it, run through its AddinItem with the program's
''' Context; its RunEnd events are counted.
''' </summary>
Public Class ToolRun
    Public ReadOnly Item As AddinItem
    Public RunEnds As Integer

    Public Sub New(tool As IToolBoxWood)
        AddHandler tool.RunEnd, Sub(sender, e) RunEnds += 1
        Item = New AddinItem(tool, GetType(SwAddin).Assembly)
        Settings.LoadSettings(New List(Of AddinItem) From {Item})
    End Sub

    Public Sub Run(swApp As SolidWorks.Interop.sldworks.SldWorks)
        Item.Run(New Context(swApp, New IoService(swApp)))
    End Sub
End Class
