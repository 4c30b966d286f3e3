Imports SolidWorks.Interop.sldworks

Partial Public Class SwAddin

    ''' <summary>
    ''' Handle of the host's main window, taken from its frame. Dialogs and the splash screen are
    ''' owned by it.
    ''' </summary>
    Private Function GetSolidWorksWindowHandle() As IntPtr
        Dim swFrame As Frame = DirectCast(SwApp.Frame(), Frame)
        Return New IntPtr(swFrame.GetHWndx64())
    End Function

End Class
