' Stand-in for the CAD host's published add-in interfaces (SolidWorks.Interop.swpublished).
' A CAD system is not rebuilt here: these are the two interfaces the add-in implements.

Namespace SolidWorks.Interop.swpublished

    Public Interface SwAddin
        Function ConnectToSW(ThisSW As Object, Cookie As Integer) As Boolean
        Function DisconnectFromSW() As Boolean
    End Interface

    ''' <summary>Callbacks of a PropertyManager page; the host calls them on the handler it was given.</summary>
    Public Interface PropertyManagerPage2Handler9
        Function OnActiveXControlCreated(Id As Integer, Status As Boolean) As Integer
        Function OnHelp() As Boolean
        Function OnKeystroke(Wparam As Integer, Message As Integer, Lparam As Integer, Id As Integer) As Boolean
        Function OnNextPage() As Boolean
        Function OnPreview() As Boolean
        Function OnPreviousPage() As Boolean
        Function OnSubmitSelection(Id As Integer, Selection As Object, SelType As Integer, ByRef ItemText As String) As Boolean
        Function OnTabClicked(Id As Integer) As Boolean
        Function OnWindowFromHandleControlCreated(Id As Integer, Status As Boolean) As Integer
        Sub AfterActivation()
        Sub AfterClose()
        Sub OnButtonPress(Id As Integer)
        Sub OnCheckboxCheck(Id As Integer, Checked As Boolean)
        Sub OnClose(Reason As Integer)
        Sub OnComboboxEditChanged(Id As Integer, Text As String)
        Sub OnComboboxSelectionChanged(Id As Integer, Item As Integer)
        Sub OnGainedFocus(Id As Integer)
        Sub OnGroupCheck(Id As Integer, Checked As Boolean)
        Sub OnGroupExpand(Id As Integer, Expanded As Boolean)
        Sub OnListboxRMBUp(Id As Integer, posX As Integer, posY As Integer)
        Sub OnListboxSelectionChanged(Id As Integer, Item As Integer)
        Sub OnLostFocus(Id As Integer)
        Sub OnNumberBoxTrackingCompleted(Id As Integer, Value As Double)
        Sub OnNumberboxChanged(Id As Integer, Value As Double)
        Sub OnOptionCheck(Id As Integer)
        Sub OnPopupMenuItem(Id As Integer)
        Sub OnPopupMenuItemUpdate(Id As Integer, ByRef retval As Integer)
        Sub OnRedo()
        Sub OnSelectionboxCalloutCreated(Id As Integer)
        Sub OnSelectionboxCalloutDestroyed(Id As Integer)
        Sub OnSelectionboxFocusChanged(Id As Integer)
        Sub OnSelectionboxListChanged(Id As Integer, Count As Integer)
        Sub OnSliderPositionChanged(Id As Integer, Value As Double)
        Sub OnSliderTrackingCompleted(Id As Integer, Value As Double)
        Sub OnTextboxChanged(Id As Integer, Text As String)
        Sub OnUndo()
        Sub OnWhatsNew()
    End Interface

End Namespace
