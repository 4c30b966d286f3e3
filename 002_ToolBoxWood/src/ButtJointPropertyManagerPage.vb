' Drives a SolidWorks PropertyManager page that collects one face or datum plane, a set of
' assembly components and an optional gap, then hands them to the butt-joint tool. The constructor
' builds the page, its two groups and their controls. Show captures the active document and opens
' the page, and from then on SolidWorks calls the handler methods below. OnClose reads the
' selections and the gap into fields while the page closes. AfterClose runs afterwards, passes
' those fields to Process only when OK was pressed, and always signals the end of the run. OnClose
' needs the document that Show stored, so Show must come first.
Imports Solid = SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swpublished
Imports SolidWorks.Interop.swconst
Imports System.Runtime.InteropServices

Imports SOLROTIA.FrameWork.MVVM

''' <summary>
''' The page is created with Me as its handler, so SolidWorks calls these methods through COM, which
''' needs the class to be COM visible.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Class ButtJointPropertyManagerPage
    Implements PropertyManagerPage2Handler9

    ''' <summary>
    ''' Supplies the SolidWorks application, the message service used for errors and the manual
    ''' opened by OnHelp.
    ''' </summary>
    Private ReadOnly _context As IContext
    Private ReadOnly _swApp As Solid.SldWorks

    ''' <summary>
    ''' Set in Show from the active document; OnClose uses its selection manager to turn
    ''' selection-box entries into model objects.
    ''' </summary>
    Private _swModel As Solid.ModelDoc2

    'Assembly variables
    Private pm_Page As PropertyManagerPage2

    'Group controls
    Private pm_Group As PropertyManagerPageGroup
    ''' <summary>
    ''' Checkbox group; its checked state decides in OnClose whether the number box value becomes
    ''' the gap or the gap is 0.
    ''' </summary>
    Private pm_GroupGap As PropertyManagerPageGroup

    'Control variables
    Private pm_Selection As PropertyManagerPageSelectionbox
    ''' <summary>
    ''' Component box, filled with any number of components and read in box order in OnClose.
    ''' </summary>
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

    'Id's
    Private Const GroupID As Integer = 1
    ''' <summary>
    ''' IDs passed to AddGroupBox and AddControl2 come back as the Id argument of the callbacks,
    ''' which is how OnGroupCheck and OnSelectionboxListChanged tell controls apart, so each must be
    ''' distinct.
    ''' </summary>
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

    'Callbacks variables
    Private ClickedCancel As Boolean
    Private returnValue As Integer

    'Select marks
    Private Enum SelMark_e
        SelMark_sel1 = 1
        SelMark_sel2 = 2
    End Enum

    Private ReadOnly _buttJoint As ButtJoint.ButtJoint

    ''' <summary>
    ''' _face1, _gap and _compList are filled in OnClose and consumed in AfterClose; _gap is 0
    ''' whenever the gap group is unchecked.
    ''' </summary>
    Private _face1 As Solid.Entity
    Private _gap As Double
    Private _compList As List(Of Solid.Component2)


    ''' <summary>
    ''' Must be called after construction and before the user can close the page, because OnClose
    ''' relies on _swModel and _compList set here.
    ''' </summary>
    Sub Show()
        _swModel = DirectCast(_swApp.ActiveDoc, Solid.ModelDoc2)
        ' A fresh list per Show keeps components from an earlier run out of the next Process call.
        _compList = New List(Of Solid.Component2)

        ' Opens the page; control then passes to the callbacks until OnClose and AfterClose.
        pm_Page.Show2(0)
    End Sub

    ''' <summary>
    ''' Builds the page with this object as handler, then adds the parameter group (face box and
    ''' component box) and the checkable gap group with its number box.
    ''' </summary>
    Sub New(context As IContext, buttJoint As ButtJoint.ButtJoint)
        ' Assembly
        Dim bmpNames(1) As String

        _context = context
        _swApp = context.SwApp
        _buttJoint = buttJoint
        'Create instances of the property manager page and its controls
        Dim name As String = buttJoint.Name
        Dim errors As Integer

        Dim options As Integer = CInt(swPropertyManagerPageOptions_e.swPropertyManagerOptions_OkayButton Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_CancelButton Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_LockedPage Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_PushpinButton)

        ' errors receives the creation status checked below; the page title is the tool's name.
        pm_Page = _swApp.CreatePropertyManagerPage(name, options, Me, errors)

        ' Controls are added only when the page was created; otherwise the user sees an error and
        ' the control fields stay unassigned.
        If errors = CInt(swPropertyManagerPageStatus_e.swPropertyManagerPage_Okay) Then
            Dim ctrlType As String
            Dim caption As String
            Dim groupOptions As Integer

            'Create the first group of controls
            ctrlType = "Parameter"
            groupOptions = CInt(swAddGroupBoxOptions_e.swGroupBoxOptions_Expanded Or swAddGroupBoxOptions_e.swGroupBoxOptions_Visible)
            pm_Group = pm_Page.AddGroupBox(GroupID, ctrlType, groupOptions)

            Dim options1 As Integer = CInt(swAddControlOptions_e.swControlOptions_Visible Or swAddControlOptions_e.swControlOptions_Enabled)


            ctrlType = "Fläche"
            caption = "Ebene/Fläche/Oberfläche"

            Dim alignment As Integer = CInt(swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent)

            pm_Selection = pm_Group.AddControl2(SelectionID, CShort(swPropertyManagerPageControlType_e.swControlType_Selectionbox), ctrlType, CShort(alignment), options1, caption)


            ' The first box accepts only faces and datum planes.
            Dim filter As Object = (New swSelectType_e() {swSelectType_e.swSelFACES, swSelectType_e.swSelDATUMPLANES})

            ' Holds a single entity, which is why OnClose reads index 0 when ItemCount is 1.
            pm_Selection.SingleEntityOnly = True
            pm_Selection.AllowMultipleSelectOfSameEntity = False
            pm_Selection.Height = 15
            pm_Selection.SetSelectionFilters(filter)
            ' An entity picked for this box cannot also be placed in the component box.
            pm_Selection.AllowSelectInMultipleBoxes = False

            ctrlType = "Komponenten"
            alignment = CInt(swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent)

            caption = "Komponente(n)"
            pm_Selection2 = pm_Group.AddControl2(Selection2ID, CShort(swPropertyManagerPageControlType_e.swControlType_Selectionbox), ctrlType, CShort(alignment), options1, caption)

            filter = (New swSelectType_e() {swSelectType_e.swSelCOMPONENTS})
            ' Unlike the face box, this one takes several components but no component twice.
            pm_Selection2.SingleEntityOnly = False
            pm_Selection2.AllowMultipleSelectOfSameEntity = False
            pm_Selection2.Height = 100
            pm_Selection2.SetSelectionFilters(filter)

            '********************** Spalt ***************************'
            'Create the second group of controls
            ctrlType = "Spalt hinzufügen"
            ' The gap group is visible, expanded and has a checkbox that OnGroupCheck and OnClose
            ' read.
            groupOptions = CInt(swAddGroupBoxOptions_e.swGroupBoxOptions_Expanded Or swAddGroupBoxOptions_e.swGroupBoxOptions_Checkbox Or swAddGroupBoxOptions_e.swGroupBoxOptions_Visible)
            pm_GroupGap = pm_Page.AddGroupBox(GroupIDGap, ctrlType, groupOptions)

            pm_Number = pm_GroupGap.AddControl2(NumberID, CShort(swPropertyManagerPageControlType_e.swControlType_Numberbox), "Spalt", CShort(swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent), options1, "Spalt")
            ' Gap range is -0.1 to 0.1 in the API's length unit (metres), bounds included,
            ' stepping 0.001 normally, 0.01 fast and 0.0001 slow, so a negative gap is allowed.
            pm_Number.SetRange2(CInt(swNumberboxUnitType_e.swNumberBox_Length), -0.1, 0.1, True, 0.001, 0.01, 0.0001)
            '********************** Spalt erstellen ***************************'

        Else
            _context.IoService.SendMessage("An error occurred while attempting to create the PropertyManager Page", _buttJoint.Name, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.OkOnly, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Error)
        End If
    End Sub

    ''' <summary>
    ''' Runs once the page is up; the gap starts unchecked with its number box visible but disabled,
    ''' the same state OnGroupCheck sets on unchecking.
    ''' </summary>
    Sub AfterActivation() Implements PropertyManagerPage2Handler9.AfterActivation
        'Disable group 2 by default
        pm_GroupGap.Checked = False
        Dim ctrlTextbox As PropertyManagerPageControl = pm_Number
        ctrlTextbox.Enabled = False
        ctrlTextbox.Visible = True
    End Sub

    ''' <summary>
    ''' Runs after OnClose, so the fields it passes already hold the values read when the page
    ''' closed.
    ''' </summary>
    Sub AfterClose() Implements PropertyManagerPage2Handler9.AfterClose
        ' Only OK joins; OnClose set ClickedCancel for every other close reason.
        If ClickedCancel = False Then
            _buttJoint.Process(_context, _face1, _compList, _gap)
        End If

        ' Called on every close, cancelled or not, so the tool's run always ends.
        _buttJoint.OnRunEnd()
    End Sub

    ''' <summary>
    ''' Any reason other than OK counts as cancel; on OK the selections are read now, while the
    ''' boxes still hold them.
    ''' </summary>
    Sub OnClose(Reason As Integer) Implements PropertyManagerPage2Handler9.OnClose
        '/// Close event
        If Reason <> CInt(swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay) Then
            ClickedCancel = True
        Else
            'Get the entities selected after the OK button has been pressed
            Dim dSelMark As Integer
            Dim swSelMgr As Solid.SelectionMgr

            ' A mark of -1 makes GetSelectedObject6 return the object whatever selection mark it
            ' carries.
            dSelMark = -1

            swSelMgr = _swModel.SelectionManager

            ' SelectionIndex converts the box entry into its position in the model's selection
            ' list, which GetSelectedObject6 expects.
            If pm_Selection.ItemCount = 1 Then
                _face1 = swSelMgr.GetSelectedObject6(pm_Selection.SelectionIndex(0), dSelMark)
            Else
                ' With an empty face box, Process receives Nothing as the face.
                _face1 = Nothing
            End If

            ' A pinned page is confirmed again without Show, so the list is emptied here too.
            _compList.Clear()
            If pm_Selection2.ItemCount() > 0 Then
                ' Example: three components in the box give indices 0 to 2, and the list ends up
                ' holding three components.
                For i As Integer = 0 To pm_Selection2.ItemCount - 1
                    ' Components are appended in box order.
                    _compList.Add(swSelMgr.GetSelectedObject6(pm_Selection2.SelectionIndex(i), dSelMark))
                Next
            End If


            ' An unchecked group means no gap.
            If (pm_GroupGap.Checked) Then
                ' Example: checked with 0.002 shown gives _gap 0.002; unchecked gives 0 even if
                ' the box still shows 0.002.
                _gap = pm_Number.Value
            Else
                _gap = 0
            End If

            ' Cleared on OK so a cancel flag left by an earlier close of this page does not block
            ' processing.
            ClickedCancel = False
        End If
    End Sub

    Sub OnComboboxSelectionChanged(Id As Integer, Item As Integer) Implements PropertyManagerPage2Handler9.OnComboboxSelectionChanged

        If (pm_Combo.CurrentSelection = 0) Then
            Dim ctrl As PropertyManagerPageControl = pm_Number2

            ctrl.Enabled = False
            ctrl.Visible = False
        ElseIf (pm_Combo.CurrentSelection = 1) Then
            'Enable a textbox when the user selects a combo box item
            Dim ctrl As PropertyManagerPageControl = pm_Number2

            ctrl.Enabled = True
            ctrl.Visible = True
        End If
    End Sub

    Sub OnGroupCheck(Id As Integer, Checked As Boolean) Implements PropertyManagerPage2Handler9.OnGroupCheck

        ' Only the gap group is checkable; other ids are ignored.
        If (Id = GroupIDGap) Then
            If (Checked) Then
                Dim ctrl As PropertyManagerPageControl = pm_Number
                ctrl.Enabled = True
                ctrl.Visible = True
            Else
                Dim ctrl As PropertyManagerPageControl = pm_Number
                ctrl.Enabled = False
                ' The number box stays visible when disabled, so the user still sees the value
                ' that will be ignored.
                ctrl.Visible = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Fires whenever a selection box gains or loses entries; Count is that box's new item count.
    ''' </summary>
    Sub OnSelectionboxListChanged(Id As Integer, Count As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxListChanged
        ' Change the cursor to indicate that the selection state has changed
        pm_Page.SetCursor(2)

        ' Set the focus to the selection box after a selection has been made if another
        ' selection box has a selection
        If (Count > 0) Then
            ' Only the face box hands on focus, so after the face is picked the next clicks fill
            ' the component box.
            If (Id = SelectionID) Then
                pm_Selection2.SetSelectionFocus()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returning True accepts every pick that already passed the box filters.
    ''' </summary>
    Function OnSubmitSelection(Id As Integer, Selection As Object, SelType As Integer, ByRef ItemText As String) As Boolean Implements PropertyManagerPage2Handler9.OnSubmitSelection
        Return True
    End Function

    ''' <summary>
    ''' Returning True tells SolidWorks the help request was handled.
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
    ''' Functions like this one, without a Return statement, hand SolidWorks the type's default
    ''' value, False or 0.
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

    ''' <summary>
    ''' The gap is read only in OnClose, so number changes need no handling while the page is open.
    ''' </summary>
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
End Class
