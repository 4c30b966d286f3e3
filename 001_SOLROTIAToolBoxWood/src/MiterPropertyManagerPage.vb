Imports System.Collections.Generic
Imports System.Runtime.InteropServices
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished

''' <summary>
''' Handler for the miter page. OnClose copies the two faces and the gaps into fields, and
''' AfterClose passes them to Miter.Process unless the page was cancelled.
''' </summary>
<ComVisible(True)> _
Public Class MiterPropertyManagerPage
    Implements PropertyManagerPage2Handler9

#Region "Private Members"

    Private _swApp As SldWorks
    Private _swModel As ModelDoc2

    Private _miter As Miter.Miter

    Private pm_Page As PropertyManagerPage2
    Private pm_Group As PropertyManagerPageGroup

    Private pm_GroupGap As PropertyManagerPageGroup

    Private pm_Selection As PropertyManagerPageSelectionbox

    Private pm_Selection2 As PropertyManagerPageSelectionbox

    Private pm_Label As PropertyManagerPageLabel
    Private pm_Combo As PropertyManagerPageCombobox
    Private pm_List As PropertyManagerPageListbox
    Private pm_Number As PropertyManagerPageNumberbox
    Private pm_Number2 As PropertyManagerPageNumberbox
    Private pm_Radio As PropertyManagerPageOption
    Private pm_Slider As PropertyManagerPageSlider
    Private pm_Button As PropertyManagerPageButton
    Private pm_BMPButton As PropertyManagerPageBitmapButton
    Private pm_BMPButton2 As PropertyManagerPageBitmapButton
    Private pm_Bitmap As PropertyManagerPageBitmap
    Private pm_ActiveX As PropertyManagerPageActiveX

    ''' <summary>
    ''' Control IDs must be unique on the page. NumberID2 and GroupIDGap take 16 and 17 because
    ''' 1 to 15 are already in use.
    ''' </summary>
    Private Const GroupID As Integer = 1
    Private Const GroupIDGap As Integer = 17
    Private Const LabelID As Integer = 2
    Private Const SelectionID As Integer = 3
    Private Const ComboID As Integer = 4
    Private Const ListID As Integer = 5
    Private Const Selection2ID As Integer = 6
    Private Const NumberID As Integer = 7
    Private Const NumberID2 As Integer = 16
    Private Const RadioID As Integer = 8

    Private Const SliderID As Integer = 9
    Private Const TabID As Integer = 10
    Private Const ButtonID As Integer = 11
    Private Const BMPButtonID As Integer = 12
    Private Const BMPButtonID2 As Integer = 13
    Private Const BitmapID As Integer = 14
    Private Const ActiveXID As Integer = 15
    Private ClickedCancel As Boolean
    Private _retVal As Integer

#End Region

    Public Sub Show()

        ' The document is taken again on every Show, so OnClose reads selections from the
        ' document that was active when the page opened.
        _swModel = CType(_swApp.ActiveDoc, ModelDoc2)

        Dim swSelMgr As SelectionMgr
        swSelMgr = CType(_swModel.SelectionManager, SelectionMgr)

        'In case user has mouse curser over a face , the
        'selection manager will have preselected the face.
        'Clear the selection flag.
        If swSelMgr.GetSelectedObjectCount2(-1) > 1 Then
            swSelMgr.SetSelectedObjectMark(SelMark_e.SelMark_sel1, SelMark_e.SelMark_sel1, 0)
            swSelMgr.SetSelectedObjectMark(SelMark_e.SelMark_sel2, SelMark_e.SelMark_sel2, 0)
        End If

        ' The page is built once in New, and each Show reopens that same page with its
        ' controls.
        pm_Page.Show2(0)

    End Sub

    Public Sub New(context As IContext, miter As Miter.Miter)
        _context = context
        _swApp = context.SwApp
        _miter = miter

        Dim Title As String = _miter.Name

        Dim Options As Integer = CInt((swPropertyManagerPageOptions_e.swPropertyManagerOptions_OkayButton) Or (swPropertyManagerPageOptions_e.swPropertyManagerOptions_CancelButton) Or (swPropertyManagerPageOptions_e.swPropertyManagerOptions_LockedPage) Or (swPropertyManagerPageOptions_e.swPropertyManagerOptions_PushpinButton))

        Dim Errors As Integer

        ' Passing Me makes this instance receive every page callback below. Errors receives
        ' the creation status.
        pm_Page = _swApp.CreatePropertyManagerPage(Title, Options, Me, Errors)

        ' On failure only a message is shown, and the page and its controls stay unset.
        If Errors = CInt(swPropertyManagerPageStatus_e.swPropertyManagerPage_Okay) Then

            'Possible flags:

            'swPropertyManagerOptions_CancelButton 	You want Cancel button on your page.
            'swPropertyManagerOptions_GroupBoxExpanded 	You want the Groups to be expanded when the page displays.
            'swPropertyManagerOptions_GroupBoxExpandedFixed 	You want the Group expansion to be fixed.
            'swPropertyManagerOptions_GroupBoxNonCollapsible 	You do not want the Group to have a collapse/expand hot area.
            'swPropertyManagerOptions_OkayButton 	You want an OK (or Yes) button on your page.

            'Create the group box, specifying a unique Id, the group box name and visible and expandable status
            Dim caption As String = "Parameter"
            Dim iOpts As Integer

            iOpts = CInt((swAddGroupBoxOptions_e.swGroupBoxOptions_Visible) Or (swAddGroupBoxOptions_e.swGroupBoxOptions_Expanded))
            pm_Group = pm_Page.AddGroupBox(GroupID, caption, iOpts)
            Dim caption1 As String
            Dim caption2 As String
            Dim ctrlType As Integer
            Dim alignType As Integer
            Dim tip As String

            'Add a selectionboxcontrol to the group
            ctrlType = CInt(swPropertyManagerPageControlType_e.swControlType_Selectionbox)
            caption1 = "Fläche 1"
            caption2 = "Fläche 2"
            alignType = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent
            iOpts = CInt((swAddControlOptions_e.swControlOptions_Enabled) Or (swAddControlOptions_e.swControlOptions_Visible))
            tip = "Erste Fläche"

            ' OnSelectionboxListChanged tells the two boxes apart by SelectionID.
            pm_Selection = CType(pm_Group.AddControl2(SelectionID, ctrlType, caption1, alignType, iOpts, tip), PropertyManagerPageSelectionbox)
            tip = "Zweite Fläche"
            pm_Selection2 = CType(pm_Group.AddControl2(Selection2ID, ctrlType, caption2, alignType, iOpts, tip), PropertyManagerPageSelectionbox)


            'Set the entities to be selected as the box for this select box
            ' This is expecting an array of enumerations and a value for selmask
            Dim EntityTypes As Object

            ' Both boxes share this filter, so only faces can be picked.
            EntityTypes = New swSelectType_e() {swSelectType_e.swSelFACES}

            ' Each box holds at most one face, which is why OnClose reads only item 0.
            pm_Selection.SingleEntityOnly = True
            pm_Selection.AllowMultipleSelectOfSameEntity = False

            pm_Selection.Height = 15
            pm_Selection.SetSelectionFilters(EntityTypes)


            ' This is set on the first box only. The second box keeps the default.
            pm_Selection.AllowSelectInMultipleBoxes = False

            pm_Selection2.SingleEntityOnly = True
            pm_Selection2.AllowMultipleSelectOfSameEntity = False

            pm_Selection2.Height = 15
            pm_Selection2.SetSelectionFilters(EntityTypes)


            'Add the Gap Group Box
            caption = "Spalt hinzufügen"
            ' The Checkbox option puts a tick box on the group header. Its state raises
            ' OnGroupCheck and is read as Checked in OnClose.
            iOpts = CInt((swAddGroupBoxOptions_e.swGroupBoxOptions_Checkbox) Or (swAddGroupBoxOptions_e.swGroupBoxOptions_Visible))
            pm_GroupGap = pm_Page.AddGroupBox(GroupIDGap, caption, iOpts)


            'Add a combo box to the Gab group
            ctrlType = CInt(swPropertyManagerPageControlType_e.swControlType_Combobox)
            caption = "Art des Spaltes"
            alignType = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent
            iOpts = CInt((swAddControlOptions_e.swControlOptions_Enabled) Or (swAddControlOptions_e.swControlOptions_Visible))
            tip = "Art des Spaltes"
            pm_Combo =
                CType(
                    pm_GroupGap.AddControl2(ComboID, ctrlType, caption, alignType, iOpts, tip), PropertyManagerPageCombobox)

            If Not (pm_Combo Is Nothing) Then
                pm_Combo.Height = 15
                ' Item order must match GapStyle_e: index 0 is centred and index 1 is not.
                ' OnClose also compares against the literals 0 and 1.
                Dim gapStyles(1) As String
                gapStyles(0) = "Mittig"
                gapStyles(1) = "Nicht mittig"
                pm_Combo.AddItems(gapStyles)
                pm_Combo.CurrentSelection = GapStyle_e.GapStyle_mid
            End If

            'Add a control that allows you to change dimension values
            iOpts = CInt((swAddControlOptions_e.swControlOptions_Enabled) Or (swAddControlOptions_e.swControlOptions_Visible))

            pm_Number = CType(pm_GroupGap.AddControl2(NumberID, CInt(swPropertyManagerPageControlType_e.swControlType_Numberbox), "Spalt", swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent, iOpts, "Spalt"), PropertyManagerPageNumberbox)
            pm_Number2 = CType(pm_GroupGap.AddControl2(NumberID2, CInt(swPropertyManagerPageControlType_e.swControlType_Numberbox), "Spalt2", swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent, iOpts, "Spalt2"), PropertyManagerPageNumberbox)

            ' Length values are in metres. The range is -0.1 to 0.1 m, that is -100 to 100 mm,
            ' so a negative gap is accepted. The steps are 1 mm normal, 10 mm fast and 0.1 mm
            ' slow.
            pm_Number.SetRange2(CInt(swNumberboxUnitType_e.swNumberBox_Length), -0.1, 0.1, True, 0.001, 0.01, 0.0001)
            pm_Number2.SetRange2(CInt(swNumberboxUnitType_e.swNumberBox_Length), -0.1, 0.1, True, 0.001, 0.01, 0.0001)

        Else
            MsgBox("An error occurred while attempting to create the PropertyManager Page", MsgBoxStyle.Critical)
        End If
    End Sub

    ''' <summary>
    ''' Runs each time the page opens. The gap group starts unticked, so a gap entered in an
    ''' earlier run is not applied unless the user ticks it again.
    ''' </summary>
    Public Sub AfterActivation() Implements PropertyManagerPage2Handler9.AfterActivation

        pm_GroupGap.Checked = False

        pm_Combo.Enabled = False

        pm_Number.Enabled = False
        pm_Number.Visible = True

        pm_Number2.Enabled = False
        ' The second gap is only shown for the not-centred style.
        pm_Number2.Visible = False

    End Sub

    ''' <summary>
    ''' Runs after OnClose. Faces may be Nothing when a box was left empty, and they are passed
    ''' on as they are. OnRunEnd is called whether or not the page was cancelled.
    ''' </summary>
    Public Sub AfterClose() Implements PropertyManagerPage2Handler9.AfterClose

        ' Every close other than OK set ClickedCancel in OnClose.
        If Not ClickedCancel Then
            _miter.Process(_context, _face1, _gap1, _face2, _gap2)
        End If
        _miter.OnRunEnd()
    End Sub

    ''' <summary>
    ''' These are written in OnClose and read in AfterClose, so they live across the two
    ''' callbacks.
    ''' </summary>
    Private _face1 As Face2, _face2 As Face2, _gap1 As Double, _gap2 As Double, _context As IContext
    ''' <summary>
    ''' Marks 1 and 2 are cleared in Show.
    ''' </summary>
    Private Enum SelMark_e
        SelMark_sel1 = 1
        SelMark_sel2 = 2
    End Enum

    ''' <summary>
    ''' The values 0 and 1 equal the combo item indices.
    ''' </summary>
    Private Enum GapStyle_e
        GapStyle_mid
        GapStyle_notMid
    End Enum

    Public Sub OnClose(Reason As Integer) Implements PropertyManagerPage2Handler9.OnClose

        'The OnClose event fires whenever the page is closed(OK,Cancel,Save and X).This event is typically used to unload controls
        'If the page is closed via the OK button then "Reason" will be 1.
        'If the page is closed via the Cancel button or the 'X' button then Reason will be 2
        'If the page is closed via the Save button then Reason will be 3

        If Reason <> 1 Then   'Cancel clicked, or closed otherwise
            ClickedCancel = True

        Else '[OK] clicked

            Dim swSelMgr As SelectionMgr
            swSelMgr = CType(_swModel.SelectionManager, SelectionMgr)

            'Select or unselect the corresponding control
            If pm_Selection.ItemCount = 1 Then
                ' Read here, while the page's selections are still in the selection manager. A
                ' mark of -1 matches any mark.
                _face1 = CType(swSelMgr.GetSelectedObject6(pm_Selection.SelectionIndex(0), -1), Face2)
            Else
                _face1 = Nothing
            End If

            If pm_Selection2.ItemCount = 1 Then
                _face2 = CType(swSelMgr.GetSelectedObject6(pm_Selection2.SelectionIndex(0), -1), Face2)
            Else
                _face2 = Nothing
            End If

            If pm_GroupGap.Checked Then

                ' The centred style splits one total gap evenly between the faces, e.g. 2 mm
                ' gives 1 mm on each face. Any other combo index leaves the gaps from the
                ' previous run.
                If pm_Combo.CurrentSelection = 0 Then

                    _gap1 = pm_Number.Value / 2
                    _gap2 = _gap1
                ElseIf pm_Combo.CurrentSelection = 1 Then

                    ' For the not-centred style, each face gets its own number box.
                    _gap1 = pm_Number.Value
                    _gap2 = pm_Number2.Value
                End If
            Else
                ' With the group unticked the entered numbers are ignored.
                _gap1 = 0
                _gap2 = 0
            End If

            ClickedCancel = False
        End If
    End Sub

    ''' <summary>
    ''' Only the not-centred style shows and enables the second gap.
    ''' </summary>
    Public Sub OnComboboxSelectionChanged(Id As Integer, Item As Integer) Implements PropertyManagerPage2Handler9.OnComboboxSelectionChanged

        If pm_Combo.CurrentSelection = GapStyle_e.GapStyle_mid Then
            pm_Number2.Enabled = False
            pm_Number2.Visible = False
        ElseIf pm_Combo.CurrentSelection = GapStyle_e.GapStyle_notMid Then
            pm_Number2.Enabled = True
            pm_Number2.Visible = True
        End If

    End Sub

    Public Sub OnGroupCheck(Id As Integer, Checked As Boolean) Implements PropertyManagerPage2Handler9.OnGroupCheck

        If Id = GroupIDGap Then
            If Checked = True Then

                ' Ticking the group always falls back to the centred style, and the second box
                ' stays hidden.
                pm_Combo.CurrentSelection = GapStyle_e.GapStyle_mid

                pm_Combo.Enabled = True

                pm_Number.Enabled = True
                pm_Number.Visible = True

                pm_Number2.Enabled = False
                pm_Number2.Visible = False
            Else

                pm_Combo.CurrentSelection = GapStyle_e.GapStyle_mid
                pm_Combo.Enabled = False

                ' The box stays visible, and its value is kept but ignored while the group is
                ' unticked.
                pm_Number.Enabled = False

                pm_Number2.Enabled = False
                pm_Number2.Visible = False
            End If

        End If

    End Sub

    Public Sub OnSelectionboxListChanged(Id As Integer, Count As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxListChanged
        'The OnSelectionboxListChanged event fires when the user selects an item
        'in a Selectionbox list control

        'Set the cursor when it moves over the page
        pm_Page.SetCursor(2)

        'If user selects from a selection box then set the focus to the next selection box
        If Count > 0 AndAlso Id = SelectionID Then
            pm_Selection2.SetSelectionFocus()
        End If
    End Sub

    ''' <summary>
    ''' Every pick is accepted. The face filter on the boxes already limits what can be
    ''' selected.
    ''' </summary>
    Public Function OnSubmitSelection(Id As Integer, Selection As Object, SelType As Integer, ByRef ItemText As String) As Boolean Implements PropertyManagerPage2Handler9.OnSubmitSelection
        Return True
    End Function

    Public Function OnHelp() As Boolean Implements PropertyManagerPage2Handler9.OnHelp

        'Called when the Help button is clicked
        _context.ShowManual()
        ' True reports that the help request was handled.
        OnHelp = True
    End Function

    Public Function OnActiveXControlCreated(Id As Integer, Status As Boolean) As Integer Implements PropertyManagerPage2Handler9.OnActiveXControlCreated
        'Called as the page and its controls are being created

    End Function

    Public Sub OnButtonPress(Id As Integer) Implements PropertyManagerPage2Handler9.OnButtonPress
        'Called when a Button control is clicked

    End Sub

    Public Sub OnCheckboxCheck(Id As Integer, Checked As Boolean) Implements PropertyManagerPage2Handler9.OnCheckboxCheck

    End Sub

    Public Sub OnComboboxEditChanged(Id As Integer, Text As String) Implements PropertyManagerPage2Handler9.OnComboboxEditChanged
        'Called when the contents of a Combobox edit changes

    End Sub

    Public Sub OnGainedFocus(Id As Integer) Implements PropertyManagerPage2Handler9.OnGainedFocus
        'Called when a Control gains the focus

    End Sub

    Public Sub OnGroupExpand(Id As Integer, Expanded As Boolean) Implements PropertyManagerPage2Handler9.OnGroupExpand
        'Called when the Group is expanded or collapsed

    End Sub

    Public Function OnKeystroke(Wparam As Integer, Message As Integer, Lparam As Integer, Id As Integer) As Boolean Implements PropertyManagerPage2Handler9.OnKeystroke
        'Called when user enters keystrokes

    End Function

    Public Sub OnListboxSelectionChanged(Id As Integer, Item As Integer) Implements PropertyManagerPage2Handler9.OnListboxSelectionChanged
        'Called when a Listbox control item is selected

    End Sub

    Public Sub OnLostFocus(Id As Integer) Implements PropertyManagerPage2Handler9.OnLostFocus

        'Called when a control loses the focus

    End Sub

    Public Function OnNextPage() As Boolean Implements PropertyManagerPage2Handler9.OnNextPage
        'Called when the Next button is clicked.
        'The PropertyManagerPage is hidden when the Next button is clicked.
    End Function

    Public Sub OnNumberboxChanged(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnNumberboxChanged
        'Called when a Number control value is changed

    End Sub

    Public Sub OnOptionCheck(Id As Integer) Implements PropertyManagerPage2Handler9.OnOptionCheck
        'Called when option(radio button) is selected
    End Sub

    Public Sub OnPopupMenuItem(Id As Integer) Implements PropertyManagerPage2Handler9.OnPopupMenuItem
        'When you activate a context menu in the OnListboxRMBUp event, this event is called when an item in the context
        'menu is clicked.

    End Sub

    Public Sub OnPopupMenuItemUpdate(Id As Integer, ByRef retval As Integer) Implements PropertyManagerPage2Handler9.OnPopupMenuItemUpdate
        'When you activate a context menu in the OnListboxRMBUp event, this event is called when that context menu is about
        'to be activated to allow setting of the popup menu item

    End Sub

    Public Function OnPreview() As Boolean Implements PropertyManagerPage2Handler9.OnPreview
        'Called when the Preview button is clicked.
        'This event is no longer fired as of SW2006 and the callout
        'button has been removed from the PropertyManagerPage. Callout
        'functionality is now automatic and immediate with selection
    End Function

    Public Function OnPreviousPage() As Boolean Implements PropertyManagerPage2Handler9.OnPreviousPage
        'Called when the Previous button is clicked The PropertyManagerPage is hidden when the Previous button is clicked.
    End Function

    Public Sub OnRedo() Implements PropertyManagerPage2Handler9.OnRedo
        'Called when the user clicks Redo button

    End Sub

    Public Sub OnSelectionboxCalloutCreated(Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxCalloutCreated


    End Sub

    Public Sub OnSelectionboxCalloutDestroyed(Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxCalloutDestroyed

    End Sub

    Public Sub OnSelectionboxFocusChanged(Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxFocusChanged


    End Sub

    Public Sub OnSliderPositionChanged(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnSliderPositionChanged
        'Called when the slider is moved and has a new value as a parameter

    End Sub

    Public Sub OnSliderTrackingCompleted(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnSliderTrackingCompleted
        'Called when the slider control has completed it's tracking movement.
        'This event fires only at the end of tracking. It does not fire for each move.
    End Sub

    Public Function OnTabClicked(Id As Integer) As Boolean Implements PropertyManagerPage2Handler9.OnTabClicked

    End Function

    Public Sub OnTextboxChanged(Id As Integer, Text As String) Implements PropertyManagerPage2Handler9.OnTextboxChanged
        'Called when a Textbox control text entry value is changed

    End Sub

    Public Sub OnUndo() Implements PropertyManagerPage2Handler9.OnUndo
        'Called when the user clicks Undo button

    End Sub

    Public Sub OnWhatsNew() Implements PropertyManagerPage2Handler9.OnWhatsNew
        'Called when the user clicks WhatsNew button
    End Sub

    Public Sub OnListboxRMBUp(Id As Integer, posX As Integer, posY As Integer) Implements PropertyManagerPage2Handler9.OnListboxRMBUp
        'This event is called whenever you right click within a listbox control

    End Sub

    Public Function OnWindowFromHandleControlCreated(Id As Integer, Status As Boolean) As Integer Implements PropertyManagerPage2Handler9.OnWindowFromHandleControlCreated
        'Called as the page and its controls are being created

    End Function

    Public Sub OnNumberBoxTrackingCompleted(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnNumberBoxTrackingCompleted

    End Sub

End Class
