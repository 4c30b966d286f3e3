' Adapts a SolidWorks application object and a message service to IContext, so callers reach both
' through one object. Both Log overloads forward to LogHelper after converting the interface's log
' level into LogHelper's own enum, and ShowManual opens a PDF lying next to the program.
Imports SOLROTIA.FrameWork.MVVM.IOService

Friend Class Context
    Implements IContext

    Public Sub New(swApp As SolidWorks.Interop.sldworks.SldWorks, ioService As IMessageService)
        Me.SwApp = swApp
        _IoService = ioService
    End Sub

    Public ReadOnly Property IoService As IMessageService Implements IContext.IoService
    Public Property SwApp As SolidWorks.Interop.sldworks.SldWorks Implements IContext.SwApp

    Public Sub Log(level As IContext.LogLevel, message As String) Implements IContext.Log
        Call LogHelper.Log(GetLogLevel(level), message)
    End Sub

    Public Sub Log(level As IContext.LogLevel, message As String, exception As Exception) Implements IContext.Log
        Call LogHelper.Log(GetLogLevel(level), message, exception)
    End Sub

    ''' <summary>
    ''' Opens Manual.pdf from the application's directory through the shell's default handler; when
    ''' the file is absent the call does nothing and shows no message.
    ''' </summary>
    Public Sub ShowManual() Implements IContext.ShowManual

        Dim manualPath As String = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "Manual.pdf")

        If IO.File.Exists(manualPath) Then
            Diagnostics.Process.Start(manualPath)
        End If

    End Sub

    ''' <summary>
    ''' Maps each IContext.LogLevel member to the LogHelper level of the same name; a value matching
    ''' no case keeps the starting value Off.
    ''' </summary>
    Private Function GetLogLevel(level As IContext.LogLevel) As LogHelper.LogLevel
        Dim ll As LogHelper.LogLevel = LogHelper.LogLevel.Off
        Select Case level
            Case IContext.LogLevel.Off
                ll = LogHelper.LogLevel.Off
            Case IContext.LogLevel.Trace
                ll = LogHelper.LogLevel.Trace
            Case IContext.LogLevel.Debug
                ll = LogHelper.LogLevel.Debug
            Case IContext.LogLevel.Info
                ll = LogHelper.LogLevel.Info
            Case IContext.LogLevel.Warn
                ll = LogHelper.LogLevel.Warn
            Case IContext.LogLevel.Error
                ll = LogHelper.LogLevel.Error
            Case IContext.LogLevel.Fatal
                ll = LogHelper.LogLevel.Fatal
        End Select
        Return ll
    End Function

End Class
