''' <summary>
''' Shows IMessageService messages as SOLIDWORKS message boxes and turns the clicked button back
''' into a MessageResult.
''' </summary>
Friend Class IoService
    Implements SOLROTIA.FrameWork.MVVM.IOService.IMessageService

    Private _swApp As SolidWorks.Interop.sldworks.SldWorks

    ''' <summary>
    ''' Keeps the application object that every SendMessage call uses to show its box; it is set
    ''' only here and the class never replaces it.
    ''' </summary>
    Public Sub New(swApp As SolidWorks.Interop.sldworks.SldWorks)
        _swApp = swApp
    End Sub

    Public Function SendMessage(ByVal message As String) As SOLROTIA.FrameWork.MVVM.IOService.MessageResult Implements SOLROTIA.FrameWork.MVVM.IOService.IMessageService.SendMessage
        ' The overloads chain down with these defaults: empty title, reaction None, type
        ' Information, default result None and option None.
        Return SendMessage(message, "")
    End Function

    Public Function SendMessage(ByVal message As String, ByVal title As String) As SOLROTIA.FrameWork.MVVM.IOService.MessageResult Implements SOLROTIA.FrameWork.MVVM.IOService.IMessageService.SendMessage
        Return SendMessage(message, title, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.None)
    End Function

    Public Function SendMessage(ByVal message As String, ByVal title As String, ByVal possibleReactions As SOLROTIA.FrameWork.MVVM.IOService.MessageReaction) As SOLROTIA.FrameWork.MVVM.IOService.MessageResult Implements SOLROTIA.FrameWork.MVVM.IOService.IMessageService.SendMessage
        Return SendMessage(message, title, possibleReactions, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Information)
    End Function

    Public Function SendMessage(ByVal message As String, ByVal title As String, ByVal possibleReactions As SOLROTIA.FrameWork.MVVM.IOService.MessageReaction, ByVal messageType As SOLROTIA.FrameWork.MVVM.IOService.MessageType) As SOLROTIA.FrameWork.MVVM.IOService.MessageResult Implements SOLROTIA.FrameWork.MVVM.IOService.IMessageService.SendMessage
        Return SendMessage(message, title, possibleReactions, messageType, SOLROTIA.FrameWork.MVVM.IOService.MessageResult.None)
    End Function

    ''' <summary>
    ''' Only the final overload does any work, so a caller that passes defaultResult without
    ''' messageOption still gets MessageOption.None.
    ''' </summary>
    Public Function SendMessage(ByVal message As String, ByVal title As String, ByVal possibleReactions As SOLROTIA.FrameWork.MVVM.IOService.MessageReaction, ByVal messageType As SOLROTIA.FrameWork.MVVM.IOService.MessageType, ByVal defaultResult As SOLROTIA.FrameWork.MVVM.IOService.MessageResult) As SOLROTIA.FrameWork.MVVM.IOService.MessageResult Implements SOLROTIA.FrameWork.MVVM.IOService.IMessageService.SendMessage
        Return SendMessage(message, title, possibleReactions, messageType, defaultResult, SOLROTIA.FrameWork.MVVM.IOService.MessageOption.None)
    End Function

    ''' <summary>
    ''' Builds the icon from messageType and the buttons from possibleReactions, shows the box
    ''' through SendMsgToUser2, then converts the clicked button back into a MessageResult.
    ''' </summary>
    Public Function SendMessage(ByVal message As String, ByVal title As String, ByVal possibleReactions As SOLROTIA.FrameWork.MVVM.IOService.MessageReaction, ByVal messageType As SOLROTIA.FrameWork.MVVM.IOService.MessageType, ByVal defaultResult As SOLROTIA.FrameWork.MVVM.IOService.MessageResult, ByVal messageOption As SOLROTIA.FrameWork.MVVM.IOService.MessageOption) As SOLROTIA.FrameWork.MVVM.IOService.MessageResult Implements SOLROTIA.FrameWork.MVVM.IOService.IMessageService.SendMessage
        Dim result As SolidWorks.Interop.swconst.swMessageBoxResult_e
        ' OK is the starting value, so a possibleReactions value that none of the cases below
        ' matches still gets a box with a single OK button.
        Dim msgBoxButtons As SolidWorks.Interop.swconst.swMessageBoxBtn_e = SolidWorks.Interop.swconst.swMessageBoxBtn_e.swMbOk
        ' Starting with the information icon means a messageType that none of the cases below
        ' matches still shows a valid icon.
        Dim msgBoxIcon As SolidWorks.Interop.swconst.swMessageBoxIcon_e = SolidWorks.Interop.swconst.swMessageBoxIcon_e.swMbInformation

        ' None and Information keep the information icon set above.
        Select Case messageType
            Case SOLROTIA.FrameWork.MVVM.IOService.MessageType.Error
                msgBoxIcon = SolidWorks.Interop.swconst.swMessageBoxIcon_e.swMbStop
            Case SOLROTIA.FrameWork.MVVM.IOService.MessageType.Warning
                msgBoxIcon = SolidWorks.Interop.swconst.swMessageBoxIcon_e.swMbWarning
            Case SOLROTIA.FrameWork.MVVM.IOService.MessageType.Question
                msgBoxIcon = SolidWorks.Interop.swconst.swMessageBoxIcon_e.swMbQuestion
            Case SOLROTIA.FrameWork.MVVM.IOService.MessageType.None
            Case SOLROTIA.FrameWork.MVVM.IOService.MessageType.Information
        End Select

        ' The cases match one exact value each, so a combined or unlisted reaction value keeps the
        ' OK button set above.
        Select Case possibleReactions
            ' None gives an OK button only, while Ok gives OK plus Cancel.
            Case SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.None
                msgBoxButtons = SolidWorks.Interop.swconst.swMessageBoxBtn_e.swMbOk
            Case SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.Ok
                msgBoxButtons = SolidWorks.Interop.swconst.swMessageBoxBtn_e.swMbOkCancel
            Case SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.YesNo
                msgBoxButtons = SolidWorks.Interop.swconst.swMessageBoxBtn_e.swMbYesNo
            Case SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.YesNoCancel
                msgBoxButtons = SolidWorks.Interop.swconst.swMessageBoxBtn_e.swMbYesNoCancel
        End Select

        ' The call blocks until the user clicks a button.
        result = _swApp.SendMsgToUser2(message, msgBoxIcon, msgBoxButtons)
        ' Translates the clicked button back into a MessageResult. For example, with YesNoCancel
        ' the user clicks No, the box returns swMbHitNo and the caller gets MessageResult.No. The
        ' icon plays no part in the result.
        Select Case result
            Case SolidWorks.Interop.swconst.swMessageBoxResult_e.swMbHitCancel
                Return SOLROTIA.FrameWork.MVVM.IOService.MessageResult.Cancel
            Case SolidWorks.Interop.swconst.swMessageBoxResult_e.swMbHitNo
                Return SOLROTIA.FrameWork.MVVM.IOService.MessageResult.No
            Case SolidWorks.Interop.swconst.swMessageBoxResult_e.swMbHitOk
                Return SOLROTIA.FrameWork.MVVM.IOService.MessageResult.Ok
            Case SolidWorks.Interop.swconst.swMessageBoxResult_e.swMbHitYes
                Return SOLROTIA.FrameWork.MVVM.IOService.MessageResult.Yes
            ' A button result without a mapping above returns the caller's defaultResult.
            Case Else
                Return defaultResult
        End Select

    End Function
End Class

''' <summary>
''' Passes the SOLIDWORKS application, the message service, logging and the manual to the
''' features.
''' </summary>
Friend Class Context
    Implements IContext

    ''' <summary>
    ''' The message service is stored once by the constructor and exposed only through the read-only
    ''' IoService property, so features cannot swap it out.
    ''' </summary>
    Private _IoService As SOLROTIA.FrameWork.MVVM.IOService.IMessageService

    ''' <summary>
    ''' SwApp is assigned through its property, so it can be replaced later, while the message
    ''' service stays fixed for the life of this context.
    ''' </summary>
    Public Sub New(swApp As SolidWorks.Interop.sldworks.SldWorks, ioService As SOLROTIA.FrameWork.MVVM.IOService.IMessageService)
        Me.SwApp = swApp
        _IoService = ioService
    End Sub

    ''' <summary>
    ''' Returns the service given to the constructor, such as an IoService built around the same
    ''' SOLIDWORKS application.
    ''' </summary>
    Public ReadOnly Property IoService As SOLROTIA.FrameWork.MVVM.IOService.IMessageService Implements IContext.IoService
        Get
            Return _IoService
        End Get
    End Property

    ''' <summary>
    ''' This auto-property has a setter, so code holding a Context can replace the application
    ''' object after construction.
    ''' </summary>
    Public Property SwApp As SolidWorks.Interop.sldworks.SldWorks Implements IContext.SwApp

    ''' <summary>
    ''' Levels are translated to LogHelper levels before logging.
    ''' </summary>
    Public Sub Log(level As IContext.LogLevel, message As String) Implements IContext.Log
        LogHelper.Log(GetLogLevel(level), message)
    End Sub

    ''' <summary>
    ''' Translates the level the same way as the overload above. It then hands the exception to
    ''' LogHelper together with the message.
    ''' </summary>
    Public Sub Log(level As IContext.LogLevel, message As String, exception As Exception) Implements IContext.Log
        LogHelper.Log(GetLogLevel(level), message, exception)
    End Sub

    ''' <summary>
    ''' Looks for the manual only in the application folder and gives no feedback either way.
    ''' </summary>
    Public Sub ShowManual() Implements IContext.ShowManual
        ' Manual.pdf is expected in the add-in assembly's folder.
        Dim fName = IO.Path.Combine(My.Application.Info.DirectoryPath, "Manual.pdf")
        ' When the file is missing nothing happens and no message is shown.
        If IO.File.Exists(fName) Then
            ' Opens the PDF with the program Windows associates with PDF files.
            System.Diagnostics.Process.Start(fName)
        End If
    End Sub

    ''' <summary>
    ''' Maps each IContext level to the LogHelper level with the same name. For example,
    ''' IContext.LogLevel.Warn becomes LogHelper.LogLevel.Warn. This keeps the features independent
    ''' of the LogHelper enum.
    ''' </summary>
    Private Function GetLogLevel(level As IContext.LogLevel) As LogHelper.LogLevel
        ' Off is the fallback for any level not listed below.
        Dim retVal As LogHelper.LogLevel = LogHelper.LogLevel.Off
        Select Case level
            Case IContext.LogLevel.Off
                retVal = LogHelper.LogLevel.Off
            Case IContext.LogLevel.Trace
                retVal = LogHelper.LogLevel.Trace
            Case IContext.LogLevel.Debug
                retVal = LogHelper.LogLevel.Debug
            Case IContext.LogLevel.Info
                retVal = LogHelper.LogLevel.Info
            Case IContext.LogLevel.Warn
                retVal = LogHelper.LogLevel.Warn
            Case IContext.LogLevel.Error
                retVal = LogHelper.LogLevel.Error
            Case IContext.LogLevel.Fatal
                retVal = LogHelper.LogLevel.Fatal
        End Select
        ' For an unlisted level, retVal still holds Off from the start. The message is then passed
        ' to LogHelper at level Off instead of raising an error.
        Return retVal
    End Function
End Class
