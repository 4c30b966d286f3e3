' Defines what a toolbox function must provide and the context it gets when run. Its read-only
' properties describe the function. Run receives an IContext offering logging, a message service
' and the SolidWorks application, and RunEnd can be raised afterwards. Settings travel as an XML
' string through LoadSettingsXml and SaveSettingsXml.
Imports SOLROTIA.FrameWork.MVVM.IOService.IIoService

Public Interface IToolBoxWood
  
    ReadOnly Property Settings As ISettings
    ReadOnly Property SettingsControl As ISettingsControl
    
    ''' <summary>
    ''' Values are bit flags and can be combined, e.g. Assembly Or Part = 3 enables both document
    ''' types.
    ''' </summary>
    <Flags>
    Enum Document As Integer
        [Assembly] = 1
        Part = 2
        Drawing = 4
        None = 8
    End Enum

    ReadOnly Property DocumentsEnabled As Document

    ReadOnly Property Name As String

    ReadOnly Property ToolTip As String

    ReadOnly Property Hint As String
    ReadOnly Property Guid As String
    
    ReadOnly Property IconRessourceName As String
    ReadOnly Property Order As Integer

    
    Sub Run(ByVal context As IContext)
    Event RunEnd(ByVal sender As Object, ByVal e As EventArgs)
    Sub LoadSettingsXml(ByVal xml As String)
    Function SaveSettingsXml() As String

End Interface

Public Interface IContext
    Enum LogLevel
        Off
        Trace
        Debug
        Info
        Warn
        [Error]
        Fatal

    End Enum

    ReadOnly Property IoService As SOLROTIA.FrameWork.MVVM.IOService.IMessageService
    ReadOnly Property SwApp As SolidWorks.Interop.sldworks.SldWorks

    Sub Log(ByVal level As LogLevel, message As String)
    Sub Log(ByVal level As LogLevel, message As String, exception As Exception)
    Sub ShowManual()
End Interface
