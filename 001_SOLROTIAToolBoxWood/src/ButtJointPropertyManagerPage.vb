' Builds a SOLIDWORKS PropertyManager page for the butt joint tool and turns the user's input into
' one call of ButtJoint.Process. The constructor creates the page with a face or datum plane
' selection box, a multi-component selection box and a checkable gap group holding a length number
' box. Show records the active document, starts an empty component list and displays the page.
' When the page is confirmed with Okay, OnClose reads the face, the components and the gap while
' the selections still exist. AfterClose then runs Process with those values unless the page was
' cancelled, and calls OnRunEnd in both cases.
Imports System.Runtime.InteropServices
Imports SOLROTIA.ToolBox.Wood.ButtJoint
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished

''' <summary>
''' SOLIDWORKS calls the handler methods through COM, because the constructor passes Me as the
''' page's handler object.
''' </summary>
<ComVisible(True)>
Public Class ButtJointPropertyManagerPage
    Implements PropertyManagerPage2Handler9
    ''' <summary>
    ''' These IDs link callbacks to controls: OnGroupCheck compares its Id with GroupIDGap, and
    ''' OnSelectionboxListChanged compares its Id with SelectionID.
    ''' </summary>
    Const GroupID As Integer = 1
    Const GroupIDGap As Integer = 17
    Const LabelID As Integer = 2
    Const SelectionID As Integer = 3
    Const ComboID As Integer = 4
    Const ListID As Integer = 5
    Const Selection2ID As Integer = 6
    Const NumberID As Integer = 7
    Const NumberID2 As Integer = 16
    Const RadioID As Integer = 8
    Const SliderID As Integer = 9
    Const TabID As Integer = 10
    Const ButtonID As Integer = 11
    Const BMPButtonID As Integer = 12
    Const BMPButtonID2 As Integer = 13
    Const BitmapID As Integer = 14
    Const ActiveXID As Integer = 15
    ''' <summary>
    ''' Set in OnClose: every close other than Okay counts as cancelled in AfterClose.
    ''' </summary>
    Dim ClickedCancel As Boolean
    Private Enum SelMark_e
        SelMark_sel1 = 1
        SelMark_sel2 = 2
    End Enum

    ''' <summary>
    ''' The control references are filled in the constructor only when page creation reports Okay;
    ''' AfterActivation, OnClose and the check handlers read them later.
    ''' </summary>
    Dim pm_Page As PropertyManagerPage2
    Dim pm_Group As PropertyManagerPageGroup
    Dim pm_GroupGap As PropertyManagerPageGroup
    Dim pm_Selection As PropertyManagerPageSelectionbox
    Dim pm_Selection2 As PropertyManagerPageSelectionbox
    Dim pm_Label As PropertyManagerPageLabel
    Dim pm_Combo As PropertyManagerPageCombobox
    Dim pm_List As PropertyManagerPageListbox
    Dim pm_Number As PropertyManagerPageNumberbox
    Dim pm_Number2 As PropertyManagerPageNumberbox
    Dim pm_Radio As PropertyManagerPageOption
    Dim pm_Slider As PropertyManagerPageSlider
    Dim pm_Button As PropertyManagerPageButton
    Dim pm_BMPButton As PropertyManagerPageBitmapButton
    Dim pm_BMPButton2 As PropertyManagerPageBitmapButton
    Dim pm_Bitmap As PropertyManagerPageBitmap
    Dim pm_ActiveX As PropertyManagerPageActiveX
    Dim retVal As Integer
    Private ReadOnly _context As IContext
    Private ReadOnly _swApp As SldWorks
    Private ReadOnly _buttJoint As ButtJoint.ButtJoint
    ''' <summary>
    ''' Set by Show; OnClose reads its SelectionManager, so Show has to run before the page can be
    ''' confirmed.
    ''' </summary>
    Private _swModel As ModelDoc2
    ''' <summary>
    ''' _face1, _compList and _gap are written by OnClose on Okay and passed unchanged to
    ''' ButtJoint.Process by AfterClose.
    ''' </summary>
    Private _face1 As Entity
    Private _gap As Double
    Private _compList As List(Of Component2)

    ''' <summary>
    ''' Uses the document that is active at this moment and a new, empty component list for every
    ''' showing.
    ''' </summary>
    Public Sub Show()
        _swModel = _swApp.ActiveDoc
        _compList = New List(Of Component2)
        pm_Page.Show2(0)
    End Sub

    ''' <summary>
    ''' Creates the page once per instance, with the tool's Name as the title; Show can then display
    ''' it.
    ''' </summary>
    Sub New(ByVal context As IContext, buttJoint As ButtJoint.ButtJoint)
        _context = context
        _swApp = context.SwApp
        _buttJoint = buttJoint
        Dim iCtrlType As Integer
        Dim sMessage As String
        Dim saItems(1) As String
        Dim iErrors As Integer

        ' The option flags are added into one mask: Okay and Cancel buttons, a locked page and a
        ' pushpin.
        iCtrlType = swPropertyManagerPageOptions_e.swPropertyManagerOptions_OkayButton +
                    swPropertyManagerPageOptions_e.swPropertyManagerOptions_CancelButton +
                    swPropertyManagerPageOptions_e.swPropertyManagerOptions_LockedPage +
                    swPropertyManagerPageOptions_e.swPropertyManagerOptions_PushpinButton

        pm_Page = _swApp.CreatePropertyManagerPage(buttJoint.Name, iCtrlType, Me, iErrors)
        ' Controls are added only when creation succeeded; otherwise the branch below only reports
        ' the error.
        If iErrors = swPropertyManagerPageStatus_e.swPropertyManagerPage_Okay Then
            '-- Add the groupbox
            sMessage = "Parameter"
            iCtrlType = swAddGroupBoxOptions_e.swGroupBoxOptions_Expanded + swAddGroupBoxOptions_e.swGroupBoxOptions_Visible
            pm_Group = pm_Page.AddGroupBox(GroupID, sMessage, iCtrlType)

            '--Add a selection box
            iCtrlType = swAddControlOptions_e.swControlOptions_Visible + swAddControlOptions_e.swControlOptions_Enabled
            Dim iSseType As Integer = swPropertyManagerPageControlType_e.swControlType_Selectionbox
            Dim sCaption As String = "Ebene/Fläche/Oberfläche"
            pm_Selection = pm_Group.AddControl2(SelectionID, CShort(iSseType), "Fläche",
                                          CShort(swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent), iCtrlType, sCaption)
            ' Limits the first box to faces and datum planes, and SingleEntityOnly keeps it to one
            ' item, which is the count OnClose checks for.
            Dim SelType = {swSelectType_e.swSelFACES, swSelectType_e.swSelDATUMPLANES}
            pm_Selection.SingleEntityOnly = True
            pm_Selection.AllowMultipleSelectOfSameEntity = False
            pm_Selection.Height = 15
            pm_Selection.SetSelectionFilters(SelType)
            ' Stops one pick from also landing in the component box.
            pm_Selection.AllowSelectInMultipleBoxes = False

            iCtrlType = swAddControlOptions_e.swControlOptions_Visible + swAddControlOptions_e.swControlOptions_Enabled
            iSseType = swPropertyManagerPageControlType_e.swControlType_Selectionbox
            sCaption = "Komponente(n)"

            pm_Selection2 = pm_Group.AddControl2(Selection2ID, CShort(iSseType), "Komponenten",
                                          CShort(swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent), iCtrlType, sCaption)
            ' The second box takes any number of components, each at most once; its height of 100
            ' leaves room for a list.
            SelType = {swSelectType_e.swSelCOMPONENTS}
            pm_Selection2.SingleEntityOnly = False
            pm_Selection2.AllowMultipleSelectOfSameEntity = False
            pm_Selection2.Height = 100
            pm_Selection2.SetSelectionFilters(SelType)

            ' The group's check box decides whether a gap is used: OnGroupCheck enables the number
            ' box, and OnClose reads Checked.
            pm_GroupGap = pm_Page.AddGroupBox(GroupIDGap, "Spalt hinzufügen", swAddGroupBoxOptions_e.swGroupBoxOptions_Checkbox + swAddGroupBoxOptions_e.swGroupBoxOptions_Expanded + swAddGroupBoxOptions_e.swGroupBoxOptions_Visible)
            iCtrlType = swAddControlOptions_e.swControlOptions_Visible + swAddControlOptions_e.swControlOptions_Enabled
            pm_Number = pm_GroupGap.AddControl2(NumberID, CShort(swPropertyManagerPageControlType_e.swControlType_Numberbox), "Spalt",
                                       CShort(swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent), iCtrlType, "Spalt")
            ' Lengths are in metres: the range is -0.1 to 0.1 (±100 mm) inclusive, with steps of
            ' 0.001 (1 mm), 0.01 (10 mm) fast and 0.0001 (0.1 mm) slow.
            pm_Number.SetRange2(swNumberboxUnitType_e.swNumberBox_Length, -0.1, 0.1, True, 1 / 1000, 10 / 1000, 1 / 10000)

        Else
            ' On failure no controls exist; the user gets only this error message.
            _context.IoService.SendMessage("An error occurred while attempting to create the PropertyManager Page", _buttJoint.Name, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.Ok, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Error)
        End If

    End Sub

    ''' <summary>
    ''' On activation the page starts with no gap: the group is unchecked, and the number box is
    ''' shown but disabled.
    ''' </summary>
    Sub AfterActivation() Implements PropertyManagerPage2Handler9.AfterActivation
        pm_GroupGap.Checked = False
        With pm_Number
            .Enabled = False
            .Visible = True
        End With
    End Sub

    ''' <summary>
    ''' Runs after OnClose, so the flag and the captured values are already set.
    ''' </summary>
    Sub AfterClose() Implements PropertyManagerPage2Handler9.AfterClose
        If Not ClickedCancel Then
            _buttJoint.Process(_context, _face1, _compList, _gap)
        End If
        ' Called after both Okay and cancel, so the tool always reports the end of its run.
        _buttJoint.OnRunEnd()
    End Sub

    ''' <summary>
    ''' Selections are read here while the page still holds them. Any close other than Okay
    ''' (Cancel, Escape, the document closing) cancels the run.
    ''' </summary>
    Sub OnClose(Reason As Integer) Implements PropertyManagerPage2Handler9.OnClose
        ' Reason is one of these values:
        '   swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay
        '   swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Cancel
        '   swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Apply

        If Reason <> swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay Then
            ' The face, components and gap keep their earlier values but are not used, because
            ' AfterClose skips Process.
            ClickedCancel = True
        Else
            ' SelectionIndex maps a position in the box to the selection manager's index; mark -1
            ' in GetSelectedObject6 accepts a selection with any mark.
            Dim swSelMgr As SelectionMgr = _swModel.SelectionManager
            If pm_Selection.ItemCount = 1 Then
                _face1 = swSelMgr.GetSelectedObject6(pm_Selection.SelectionIndex(0), -1)
            Else
                ' With an empty face box, Nothing is what Process receives.
                _face1 = Nothing
            End If
            ' A pinned page is confirmed again without Show, so the list is emptied here too.
            _compList.Clear()
            If pm_Selection2.ItemCount > 0 Then
                ' For example, 3 items read SelectionIndex(0), (1) and (2) in box order.
                For i = 0 To pm_Selection2.ItemCount - 1
                    _compList.Add(swSelMgr.GetSelectedObject6(pm_Selection2.SelectionIndex(i), -1))
                Next
            End If

            ' Only a checked gap group gives a gap; unchecked means none.
            If pm_GroupGap.Checked Then
                ' The number box value is in metres; an entry of 1.5 mm gives 0.0015.
                _gap = pm_Number.Value
            Else
                _gap = 0
            End If
            ' Resets the flag, so a pinned page that was cancelled earlier runs Process again.
            ClickedCancel = False
        End If

    End Sub

    ''' <summary>
    ''' Item 0 hides and disables the second number box, and item 1 shows and enables it; any other
    ''' index changes nothing.
    ''' </summary>
    Sub OnComboboxSelectionChanged(Id As Integer, Item As Integer) Implements PropertyManagerPage2Handler9.OnComboboxSelectionChanged
        If pm_Combo.CurrentSelection = 0 Then
            With pm_Number2
                .Enabled = False
                .Visible = False
            End With
        ElseIf pm_Combo.CurrentSelection = 1 Then
            With pm_Number2
                .Enabled = True
                .Visible = True
            End With
        End If

    End Sub

    Sub OnGroupCheck(Id As Integer, Checked As Boolean) Implements PropertyManagerPage2Handler9.OnGroupCheck
        ' Only the gap group reacts. The box stays visible and only its enabled state follows the
        ' check box, which matches how OnClose reads Checked.
        If Id = GroupIDGap Then
            If Checked Then
                With pm_Number
                    .Enabled = True
                    .Visible = True
                End With
            Else
                With pm_Number
                    .Enabled = False
                    .Visible = True
                End With
            End If
        End If
    End Sub


    Sub OnSelectionboxListChanged(Id As Integer, Count As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxListChanged
        'Set the cursor to a Select cursor

        pm_Page.SetCursor(2)

        'Set selection focus so user input is desired selection type
        Select Case Id
            ' When the face box has at least one item, focus moves to the component box so the
            ' next picks go there; emptying the face box leaves focus where it is.
            Case SelectionID
                If Count > 0 Then
                    pm_Selection2.SetSelectionFocus()
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Every pick is accepted; the filters set in the constructor already limit the entity types.
    ''' </summary>
    Function OnSubmitSelection(Id As Integer, Selection As Object, SelType As Integer, ByRef ItemText As String) As Boolean Implements PropertyManagerPage2Handler9.OnSubmitSelection
        Return True
    End Function

#Region "Unused methods"

    ''' <summary>
    ''' The help button opens the manual through the context.
    ''' </summary>
    Function OnHelp() As Boolean Implements PropertyManagerPage2Handler9.OnHelp
        _context.ShowManual()
        Return True
    End Function

    Sub OnComboboxEditChanged(Id As Integer, Text As String) Implements PropertyManagerPage2Handler9.OnComboboxEditChanged

    End Sub

    Sub OnGainedFocus(Id As Integer) Implements PropertyManagerPage2Handler9.OnGainedFocus

    End Sub

    ''' <summary>
    ''' Functions with an empty body return their type's default, so this one and
    ''' OnWindowFromHandleControlCreated return 0, and OnKeystroke, OnNextPage, OnPreview,
    ''' OnPreviousPage and OnTabClicked return False.
    ''' </summary>
    Function OnActiveXControlCreated(Id As Integer, Status As Boolean) As Integer Implements PropertyManagerPage2Handler9.OnActiveXControlCreated

    End Function

    Sub OnButtonPress(Id As Integer) Implements PropertyManagerPage2Handler9.OnButtonPress

    End Sub

    Sub OnCheckboxCheck(Id As Integer, Checked As Boolean) Implements PropertyManagerPage2Handler9.OnCheckboxCheck

    End Sub

    Sub OnGroupExpand(Id As Integer, Expanded As Boolean) Implements PropertyManagerPage2Handler9.OnGroupExpand

    End Sub

    Function OnKeystroke(Wparam As Integer, Message As Integer, Lparam As Integer, Id As Integer) As Boolean Implements PropertyManagerPage2Handler9.OnKeystroke

    End Function

    Sub OnListboxSelectionChanged(Id As Integer, Item As Integer) Implements PropertyManagerPage2Handler9.OnListboxSelectionChanged

    End Sub

    Sub OnLostFocus(Id As Integer) Implements PropertyManagerPage2Handler9.OnLostFocus

    End Sub

    Function OnNextPage() As Boolean Implements PropertyManagerPage2Handler9.OnNextPage

    End Function

    Sub OnNumberboxChanged(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnNumberboxChanged

    End Sub

    Sub OnOptionCheck(Id As Integer) Implements PropertyManagerPage2Handler9.OnOptionCheck

    End Sub

    Sub OnPopupMenuItem(Id As Integer) Implements PropertyManagerPage2Handler9.OnPopupMenuItem

    End Sub

    Sub OnPopupMenuItemUpdate(Id As Integer, ByRef retval As Integer) Implements PropertyManagerPage2Handler9.OnPopupMenuItemUpdate

    End Sub

    Function OnPreview() As Boolean Implements PropertyManagerPage2Handler9.OnPreview

    End Function

    Function OnPreviousPage() As Boolean Implements PropertyManagerPage2Handler9.OnPreviousPage

    End Function

    Sub OnRedo() Implements PropertyManagerPage2Handler9.OnRedo

    End Sub

    Sub OnSelectionboxCalloutCreated(Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxCalloutCreated

    End Sub

    Sub OnSelectionboxCalloutDestroyed(Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxCalloutDestroyed

    End Sub

    Sub OnSelectionboxFocusChanged(Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxFocusChanged

    End Sub

    Sub OnSliderPositionChanged(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnSliderPositionChanged

    End Sub

    Sub OnSliderTrackingCompleted(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnSliderTrackingCompleted

    End Sub

    Function OnTabClicked(Id As Integer) As Boolean Implements PropertyManagerPage2Handler9.OnTabClicked

    End Function

    Sub OnTextboxChanged(Id As Integer, Text As String) Implements PropertyManagerPage2Handler9.OnTextboxChanged

    End Sub

    Sub OnUndo() Implements PropertyManagerPage2Handler9.OnUndo

    End Sub

    Sub OnWhatsNew() Implements PropertyManagerPage2Handler9.OnWhatsNew

    End Sub

    Sub OnListboxRMBUp(Id As Integer, posX As Integer, posY As Integer) Implements PropertyManagerPage2Handler9.OnListboxRMBUp

    End Sub

    Function OnWindowFromHandleControlCreated(Id As Integer, Status As Boolean) As Integer Implements PropertyManagerPage2Handler9.OnWindowFromHandleControlCreated

    End Function

    Sub OnNumberBoxTrackingCompleted(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnNumberBoxTrackingCompleted

    End Sub

#End Region
End Class
