Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SOLROTIA.FrameWork.MVVM.IOService
Imports Xunit

''' <summary>Logging through NLog and messages through the host's message box.</summary>
Public Class ServiceTests

    ''' <summary>
    ''' Each message carries a fresh GUID, so only this run's lines are picked from the log, which
    ''' other runs also write to. In each picked line, the third space-separated field holds NLog's
    ''' upper-case level. The fifth field is the enum name that was written into the message. The
    ''' lines are expected in enum order, Trace to Fatal. Last comes the call with an exception,
    ''' logged at ERROR with the exception's type and text on its line.
    ''' </summary>
    <Fact>
    Public Sub Log_EachContextLevelReachesTheSameNLogLevelInTheProductsFile()
        Using host As New Host()
            Dim context As New Context(host.SwApp, New IoService(host.SwApp))
            Dim tag = Guid.NewGuid().ToString()
            For Each level In [Enum].GetValues(GetType(IContext.LogLevel)).Cast(Of IContext.LogLevel)()
                context.Log(level, $"{tag} {level}")
            Next
            context.Log(IContext.LogLevel.Error, $"{tag} mit Ausnahme", New InvalidOperationException("kaputt"))

            Dim file = IO.Path.Combine(IO.Path.GetTempPath(), App.ProductName & ".log")
            Dim lines = IO.File.ReadAllLines(file).Where(Function(l) l.Contains(tag)).ToList()
            Assert.Equal({"TRACE", "DEBUG", "INFO", "WARN", "ERROR", "FATAL", "ERROR"}, lines.Select(Function(l) l.Split(" "c)(2)))
            Assert.Equal({"Trace", "Debug", "Info", "Warn", "Error", "Fatal"}, lines.Take(6).Select(Function(l) l.Split(" "c)(4)))
            Assert.Contains("InvalidOperationException: kaputt", lines.Last())
        End Using
    End Sub

    ''' <summary>
    ''' The message type picks the host's icon: Success shares the Information icon, and Errors maps
    ''' to the stop icon. The reaction picks the buttons, and None falls back to OK. The
    ''' one-argument overload gives the Information icon with OK.
    ''' </summary>
    <Fact>
    Public Sub Message_TypeAndReactionBecomeTheHostsIconAndButtons()
        Dim swApp As New SldWorks()
        Dim io As New IoService(swApp)
        For Each pair In {(MessageType.Warning, swMessageBoxIcon_e.swMbWarning), (MessageType.Errors, swMessageBoxIcon_e.swMbStop),
                          (MessageType.Question, swMessageBoxIcon_e.swMbQuestion), (MessageType.Information, swMessageBoxIcon_e.swMbInformation),
                          (MessageType.Success, swMessageBoxIcon_e.swMbInformation)}
            io.SendMessage("Text", "Titel", MessageReaction.Ok, pair.Item1)
            Assert.Equal(CInt(pair.Item2), swApp.Messages.Last().Icon)
        Next
        For Each pair In {(MessageReaction.Ok, swMessageBoxBtn_e.swMbOk), (MessageReaction.OkCancel, swMessageBoxBtn_e.swMbOkCancel),
                          (MessageReaction.YesNo, swMessageBoxBtn_e.swMbYesNo), (MessageReaction.YesNoCancel, swMessageBoxBtn_e.swMbYesNoCancel),
                          (MessageReaction.None, swMessageBoxBtn_e.swMbOk)}
            io.SendMessage("Text", "Titel", pair.Item1)
            Assert.Equal(CInt(pair.Item2), swApp.Messages.Last().Buttons)
        Next
        io.SendMessage("Nur Text")
        Assert.Equal({CInt(swMessageBoxIcon_e.swMbInformation), CInt(swMessageBoxBtn_e.swMbOk)}, {swApp.Messages.Last().Icon, swApp.Messages.Last().Buttons})
    End Sub

    ''' <summary>
    ''' Each answer is queued before its call and consumed by that call. Cancel, No, OK and Yes come
    ''' back as the matching results. Abort is outside the mapped answers, so it returns the default
    ''' passed in, Cancel. Retry with no default passed returns Undocumented.
    ''' </summary>
    <Fact>
    Public Sub Message_HostsAnswerComesBackAsResultElseTheDefault()
        Dim swApp As New SldWorks()
        Dim io As New IoService(swApp)
        For Each pair In {(swMessageBoxResult_e.swMbHitCancel, MessageResult.Cancel), (swMessageBoxResult_e.swMbHitNo, MessageResult.No),
                          (swMessageBoxResult_e.swMbHitOk, MessageResult.Ok), (swMessageBoxResult_e.swMbHitYes, MessageResult.Yes)}
            swApp.MessageAnswers.Enqueue(pair.Item1)
            Assert.Equal(pair.Item2, io.SendMessage("Frage", "Titel", MessageReaction.YesNoCancel, MessageType.Question, MessageResult.None))
        Next
        swApp.MessageAnswers.Enqueue(swMessageBoxResult_e.swMbHitAbort)
        Assert.Equal(MessageResult.Cancel, io.SendMessage("Frage", "Titel", MessageReaction.YesNo, MessageType.Question, MessageResult.Cancel))
        swApp.MessageAnswers.Enqueue(swMessageBoxResult_e.swMbHitRetry)
        Assert.Equal(MessageResult.Undocumented, io.SendMessage("Frage", "Titel", MessageReaction.YesNo, MessageType.Question))
    End Sub

End Class
