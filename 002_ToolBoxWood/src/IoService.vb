' Shows messages for the shared message-service interface in the SolidWorks message box. The
' overloads form a chain, each adding one default, down to the full form. That form converts the
' message type to an icon and the allowed reactions to a button set, waits for the user, and
' converts the pressed button back into a MessageResult.
Imports SOLROTIA.FrameWork.MVVM.IOService

Friend Class IoService
    Implements IMessageService

    Public Sub New(swApp As SolidWorks.Interop.sldworks.SldWorks)
        _swApp = swApp
    End Sub

    Private _swApp As SolidWorks.Interop.sldworks.SldWorks

    ''' <summary>
    ''' Each shorter overload fills in one default and calls the next; SendMessage("Saved") arrives
    ''' at the full form with an empty title, reactions Nothing, type Information and default result
    ''' Undocumented.
    ''' </summary>
    Public Function SendMessage(message As String) As MessageResult Implements IMessageService.SendMessage
        Return SendMessage(message, "")
    End Function

    Public Function SendMessage(message As String, title As String) As MessageResult Implements IMessageService.SendMessage
        ' Nothing becomes the enum's zero value; a reaction matching no case below keeps the OK
        ' button.
        Return SendMessage(message, title, Nothing)
    End Function

    Public Function SendMessage(message As String, title As String, possibleReactions As MessageReaction) As MessageResult Implements IMessageService.SendMessage
        Return SendMessage(message, title, possibleReactions, MessageType.Information)
    End Function

    Public Function SendMessage(message As String, title As String, possibleReactions As MessageReaction, messageType As MessageType) As MessageResult Implements IMessageService.SendMessage
        Return SendMessage(message, title, possibleReactions, messageType, MessageResult.Undocumented)
    End Function

    Public Function SendMessage(message As String, title As String, possibleReactions As MessageReaction, messageType As MessageType, defaultResult As MessageResult) As MessageResult Implements IMessageService.SendMessage
        Return SendMessage(message, title, possibleReactions, messageType, defaultResult, Nothing)
    End Function

    Public Function SendMessage(message As String, title As String, possibleReactions As MessageReaction, messageType As MessageType, defaultResult As MessageResult, messageOption As MessageOption) As MessageResult Implements IMessageService.SendMessage

        Dim ret As MessageResult
        ' OK button and information icon are the fallbacks: Information, Success and any unlisted
        ' type keep the icon, and any unlisted reaction, such as OkOnly, keeps the button.
        Dim butt As SolidWorks.Interop.swconst.swMessageBoxBtn_e = SolidWorks.Interop.swconst.swMessageBoxBtn_e.swMbOk
        Dim ico As SolidWorks.Interop.swconst.swMessageBoxIcon_e = SolidWorks.Interop.swconst.swMessageBoxIcon_e.swMbInformation

        Select Case messageType
            Case messageType.Warning : ico = SolidWorks.Interop.swconst.swMessageBoxIcon_e.swMbWarning
            Case messageType.Errors : ico = SolidWorks.Interop.swconst.swMessageBoxIcon_e.swMbStop
            Case messageType.Question : ico = SolidWorks.Interop.swconst.swMessageBoxIcon_e.swMbQuestion
            Case messageType.Information
                ' Nothing todo
            Case messageType.Success
                ' Nothing todo
        End Select

        Select Case possibleReactions
            Case MessageReaction.Ok : butt = SolidWorks.Interop.swconst.swMessageBoxBtn_e.swMbOk
            Case MessageReaction.OkCancel : butt = SolidWorks.Interop.swconst.swMessageBoxBtn_e.swMbOkCancel
            Case MessageReaction.YesNo : butt = SolidWorks.Interop.swconst.swMessageBoxBtn_e.swMbYesNo
            Case MessageReaction.YesNoCancel : butt = SolidWorks.Interop.swconst.swMessageBoxBtn_e.swMbYesNoCancel
        End Select

        ' Only the text, icon and buttons reach SendMsgToUser2; title and messageOption are not
        ' passed on. A return value other than the four listed yields defaultResult.
        Select Case _swApp.SendMsgToUser2(message, ico, butt)
            Case SolidWorks.Interop.swconst.swMessageBoxResult_e.swMbHitCancel : ret = MessageResult.Cancel
            Case SolidWorks.Interop.swconst.swMessageBoxResult_e.swMbHitNo : ret = MessageResult.No
            Case SolidWorks.Interop.swconst.swMessageBoxResult_e.swMbHitOk : ret = MessageResult.Ok
            Case SolidWorks.Interop.swconst.swMessageBoxResult_e.swMbHitYes : ret = MessageResult.Yes
            Case Else
                ret = defaultResult
        End Select

        Return ret
    End Function

End Class
