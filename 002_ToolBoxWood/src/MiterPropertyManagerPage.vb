' Shows a SolidWorks PropertyManager page that asks for two faces and an optional gap, then hands
' them to a Miter tool. The constructor builds the page and its controls. Show stores the active
' document, marks the first two preselected objects and opens the page, and AfterActivation puts
' the gap controls in their unchecked state. While the page is open, the combobox and group-check
' handlers keep the number boxes' visibility in step with the gap style. OnClose copies faces and
' gap values into fields on OK, and AfterClose then calls Process with them and always calls
' OnRunEnd.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished

<ComVisible(True)>
Public Class MiterPropertyManagerPage
    Implements PropertyManagerPage2Handler9

    Private _swApp As SldWorks
    ''' <summary>
    ''' Set in Show, not in the constructor. OnClose reads the selections through it, so Show has to
    ''' run before the page can be closed with OK.
    ''' </summary>
    Private _swModel As ModelDoc2
    ''' <summary>
    ''' Receives the collected inputs in AfterClose; its Name is also the page title.
    ''' </summary>
    Private _miter As Miter.Miter
    Private _context As IContext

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
    ''' Ids given to AddGroupBox and AddControl2. Handlers compare their Id argument with these,
    ''' such as GroupIDGap in OnGroupCheck and SelectionID in OnSelectionboxListChanged, so changing
    ''' an id affects both places.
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

    ''' <summary>
    ''' Selection marks 1 and 2 that Show gives to the first and second preselected objects.
    ''' </summary>
    Private Enum SelMark_e
        SelMark_sel1 = 1
        SelMark_sel2 = 2
    End Enum

    ''' <summary>
    ''' Values 0 and 1 are both the positions of the combobox items and the CurrentSelection values
    ''' compared in the handlers, so the item order has to follow the enum order.
    ''' </summary>
    Private Enum GapStyle_e
        GapStyle_mid
        GapStyle_notMid
    End Enum

#Region "Create Page"

    ''' <summary>
    ''' Set on every close by OnClose and read by AfterClose; True for any close other than OK.
    ''' </summary>
    Private ClickedCancel As Boolean
    Private retVal As Integer
    ''' <summary>
    ''' Filled by OnClose on OK and passed to Process by AfterClose. A face is Nothing when its box
    ''' did not hold exactly one entity, and both gaps are 0 when the gap group is unchecked.
    ''' </summary>
    Private _face1 As Face2
    Private _face2 As Face2
    Private _gap1 As Double
    Private _gap2 As Double

    Public Sub Show()

        _swModel = DirectCast(_swApp.ActiveDoc, ModelDoc2)

        Dim swSelMgr As SelectionMgr = DirectCast(_swModel.SelectionManager, SelectionMgr)
        ' The first two objects are marked 1 and 2 only when at least two are selected.
        ' Selection-manager indices start at 1, and action 0 sets the mark. With one selection or
        ' none, no marks change.
        If swSelMgr.GetSelectedObjectCount2(-1) > 1 Then
            swSelMgr.SetSelectedObjectMark(SelMark_e.SelMark_sel1, SelMark_e.SelMark_sel1, 0)
            swSelMgr.SetSelectedObjectMark(SelMark_e.SelMark_sel2, SelMark_e.SelMark_sel2, 0)
        End If
        ' pm_Page is only set when the constructor got an Okay status from
        ' CreatePropertyManagerPage.
        pm_Page.Show2(0)
    End Sub

    Public Sub New(context As IContext, miter As Miter.Miter)
        _context = context
        _swApp = context.SwApp
        _miter = miter
        Dim err As Integer
        Dim options As Integer

        ' The page shows OK, Cancel and pushpin buttons and is locked.
        options = CInt(swPropertyManagerPageOptions_e.swPropertyManagerOptions_OkayButton Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_CancelButton) Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_LockedPage Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_PushpinButton

        pm_Page = DirectCast(_swApp.CreatePropertyManagerPage(miter.Name, options, Me, err), PropertyManagerPage2)

        ' On any other status only a message box is shown and no group or control is created, so
        ' every pm_ field stays Nothing.
        If err = CInt(swPropertyManagerPageStatus_e.swPropertyManagerPage_Okay) Then
            Dim group As String
            Dim controlType As Integer
            Dim caption As String
            Dim caption2 As String
            Dim headerText As String
            Dim alignment As Integer
            group = "Parameter"
            options = CInt(swAddGroupBoxOptions_e.swGroupBoxOptions_Visible Or swAddGroupBoxOptions_e.swGroupBoxOptions_Expanded)
            pm_Group = pm_Page.AddGroupBox(GroupID, group, options)
            controlType = CInt(swPropertyManagerPageControlType_e.swControlType_Selectionbox)
            caption = "Fläche 1"
            caption2 = "Fläche 2"
            alignment = CInt(swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent)
            options = CInt(swAddControlOptions_e.swControlOptions_Enabled Or swAddControlOptions_e.swControlOptions_Visible)
            headerText = "Erste Fläche"

            pm_Selection = TryCast(pm_Group.AddControl2(SelectionID, CShort(controlType), caption, CShort(alignment), CInt(options), headerText), PropertyManagerPageSelectionbox)
            headerText = "Zweite Fläche"
            pm_Selection2 = TryCast(pm_Group.AddControl2(Selection2ID, CShort(controlType), caption2, CShort(alignment), CInt(options), headerText), PropertyManagerPageSelectionbox)

            ' Both boxes accept only faces and one entity each, which is why OnClose reads only
            ' index 0 of each.
            Dim filters() As swSelectType_e = {swSelectType_e.swSelFACES}
            pm_Selection.SingleEntityOnly = True
            pm_Selection.AllowMultipleSelectOfSameEntity = False
            pm_Selection.Height = 15
            pm_Selection.SetSelectionFilters(filters)

            pm_Selection.AllowSelectInMultipleBoxes = False
            pm_Selection2.SingleEntityOnly = True
            pm_Selection2.AllowMultipleSelectOfSameEntity = False
            pm_Selection2.Height = 15
            pm_Selection2.SetSelectionFilters(filters)
            '-----------------
            'Grup Gap
            '-----------------
            Dim groupGap As String
            groupGap = "Spalt hinzufügen"
            ' The gap group has a checkbox. Its checked state switches the gap controls in
            ' OnGroupCheck and decides in OnClose whether any gap is used.
            options = CInt(swAddGroupBoxOptions_e.swGroupBoxOptions_Visible _
            Or swAddGroupBoxOptions_e.swGroupBoxOptions_Checkbox)
            pm_GroupGap = pm_Page.AddGroupBox(GroupIDGap, groupGap, options)

            controlType = CInt(swPropertyManagerPageControlType_e.swControlType_Combobox)
            caption = "Art des Spaltes"
            headerText = "Art des Spaltes"
            alignment = CInt(swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent)
            options = CInt(swAddControlOptions_e.swControlOptions_Enabled _
            Or swAddControlOptions_e.swControlOptions_Visible)
            pm_Combo = TryCast(pm_GroupGap.AddControl2(ComboID, CShort(controlType), caption, CShort(alignment), CInt(options), headerText), PropertyManagerPageCombobox)
            If pm_Combo IsNot Nothing Then
                Dim items(1) As String
                pm_Combo.Height = 15
                ' Items are placed by enum value, so index 0 is Mittig and index 1 is Nicht
                ' mittig, and selection 0 starts on Mittig.
                items(CInt(GapStyle_e.GapStyle_mid)) = "Mittig"
                items(CInt(GapStyle_e.GapStyle_notMid)) = "Nicht mittig"
                pm_Combo.AddItems(items)
                pm_Combo.CurrentSelection = 0
            End If


            '-----------------
            'Number Box Controls
            '-----------------
            options = CInt(swAddControlOptions_e.swControlOptions_Enabled Or swAddControlOptions_e.swControlOptions_Visible)
            pm_Number = DirectCast(pm_GroupGap.AddControl2(NumberID, CShort(swPropertyManagerPageControlType_e.swControlType_Numberbox), "Spalt", CShort(swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent), CInt(options), "Spalt"), PropertyManagerPageNumberbox)
            pm_Number2 = DirectCast(pm_GroupGap.AddControl2(NumberID2, CShort(swPropertyManagerPageControlType_e.swControlType_Numberbox), "Spalt2", CShort(swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent), CInt(options), "Spalt2"), PropertyManagerPageNumberbox)

            ' Both boxes take lengths in metres, the API's length unit, from -0.1 to 0.1
            ' inclusive. The normal step is 0.001, the fast step 0.01 and the fine step 0.0001.
            pm_Number.SetRange2(CInt(swNumberboxUnitType_e.swNumberBox_Length), -0.1, 0.1, True, 0.001, 0.01, 0.0001)
            pm_Number2.SetRange2(CInt(swNumberboxUnitType_e.swNumberBox_Length), -0.1, 0.1, True, 0.001, 0.01, 0.0001)

        Else

            MsgBox("An error occurred while attempting to create the PropertyManager Page", MsgBoxStyle.Critical)
        End If

    End Sub

    Public Sub AfterActivation() Implements PropertyManagerPage2Handler9.AfterActivation

        ' Brings the controls to the same state as unchecking the gap group in OnGroupCheck: group
        ' unchecked, combobox and first number box disabled, second number box hidden.
        pm_GroupGap.Checked = False
        pm_Combo.Enabled = False
        With pm_Number
            .Enabled = False
            .Visible = True
        End With
        With pm_Number2
            .Enabled = False
            .Visible = False
        End With

    End Sub

    ''' <summary>
    ''' Runs after the page has closed. Process runs only after OK, and OnRunEnd runs either
    ''' way.
    ''' </summary>
    Public Sub AfterClose() Implements PropertyManagerPage2Handler9.AfterClose
        If ClickedCancel = False Then
            _miter.Process(_context, _face1, _gap1, _face2, _gap2)
        End If
        _miter.OnRunEnd()
    End Sub

    ''' <summary>
    ''' All inputs are read here, before AfterClose runs Process. Every close reason other than
    ''' OK (Cancel, Escape, the document closing) counts as Cancel.
    ''' </summary>
    Public Sub OnClose(ByVal Reason As Integer) Implements PropertyManagerPage2Handler9.OnClose

        If Reason <> CInt(swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay) Then
            ClickedCancel = True
        Else
            Dim swSelMgr As SelectionMgr = DirectCast(_swModel.SelectionManager, SelectionMgr)
            ' SelectionIndex(0) gives the selection-manager index of the box's only item, and mark
            ' -1 fetches that item whatever its mark. Any other count leaves the face Nothing.
            If pm_Selection.ItemCount = 1 Then
                _face1 = DirectCast(swSelMgr.GetSelectedObject6(pm_Selection.SelectionIndex(0), -1), Face2)
            Else
                _face1 = Nothing
            End If

            If pm_Selection2.ItemCount = 1 Then
                _face2 = DirectCast(swSelMgr.GetSelectedObject6(pm_Selection2.SelectionIndex(0), -1), Face2)
            Else
                _face2 = Nothing
            End If

            If pm_GroupGap.Checked = True Then
                ' Mittig splits one value over both sides, so a gap of 0.002 gives 0.001 for each
                ' face. The other style takes the two boxes as they are, for example 0.002 and
                ' 0.003.
                If pm_Combo.CurrentSelection = CInt(GapStyle_e.GapStyle_mid) Then
                    _gap1 = pm_Number.Value / 2
                    _gap2 = _gap1
                ElseIf pm_Combo.CurrentSelection = CInt(GapStyle_e.GapStyle_notMid) Then
                    _gap1 = pm_Number.Value
                    _gap2 = pm_Number2.Value
                End If
            Else
                _gap1 = 0
                _gap2 = 0
            End If

            ClickedCancel = False
        End If

    End Sub

    Public Sub OnComboboxSelectionChanged(ByVal Id As Integer, ByVal Item As Integer) Implements PropertyManagerPage2Handler9.OnComboboxSelectionChanged

        ' Reads CurrentSelection rather than the Item argument. The second number box is shown and
        ' enabled only for the Nicht mittig style.
        If pm_Combo.CurrentSelection = CInt(GapStyle_e.GapStyle_mid) Then
            With pm_Number2
                .Enabled = False
                .Visible = False
            End With
        ElseIf pm_Combo.CurrentSelection = CInt(GapStyle_e.GapStyle_notMid) Then
            With pm_Number2
                .Enabled = True
                .Visible = True
            End With
        End If
    End Sub

    Public Sub OnGroupCheck(ByVal Id As Integer, ByVal Checked As Boolean) Implements PropertyManagerPage2Handler9.OnGroupCheck

        ' Each check or uncheck resets the style to Mittig. A second value typed earlier is hidden
        ' again and stays unused unless the style is switched back.
        If Id = GroupIDGap Then
            If Checked Then
                pm_Combo.CurrentSelection = CInt(GapStyle_e.GapStyle_mid)
                pm_Combo.Enabled = True
                With pm_Number
                    .Enabled = True
                    .Visible = True
                End With
                With pm_Number2
                    .Enabled = False
                    .Visible = False
                End With
            Else
                ' Unchecking disables the first number box but leaves it visible, matching
                ' AfterActivation.
                pm_Combo.CurrentSelection = CInt(GapStyle_e.GapStyle_mid)
                pm_Combo.Enabled = False
                pm_Number.Enabled = False
                With pm_Number2
                    .Enabled = False
                    .Visible = False
                End With
            End If

        End If

    End Sub

    Public Sub OnSelectionboxListChanged(ByVal Id As Integer, ByVal Count As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxListChanged

        pm_Page.SetCursor(2)

        ' Once the first box holds an entity, focus moves to the second box so the next click
        ' picks face 2. Changes in the second box or an emptied list do nothing here.
        If Count > 0 Then
            If Id = SelectionID Then
                pm_Selection2.SetSelectionFocus()
            End If
        End If

    End Sub

    Public Function OnSubmitSelection(ByVal Id As Integer, ByVal Selection As Object, ByVal SelType As Integer, ByRef ItemText As String) As Boolean Implements PropertyManagerPage2Handler9.OnSubmitSelection
        ' Accepts every selection that passes the face filter; returning False would refuse it.
        Return True
    End Function

#End Region


    Public Function OnHelp() As Boolean Implements PropertyManagerPage2Handler9.OnHelp
        ' Returning True tells the page that help was handled here.
        _context.ShowManual()
        Return True
    End Function

    ''' <summary>
    ''' This and the following empty handlers only fulfil PropertyManagerPage2Handler9. The empty
    ''' functions return their type's default, False or 0.
    ''' </summary>
    Public Function OnActiveXControlCreated(ByVal Id As Integer, ByVal Status As Boolean) As Integer Implements PropertyManagerPage2Handler9.OnActiveXControlCreated
    End Function

    Public Sub OnButtonPress(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnButtonPress
    End Sub

    Public Sub OnCheckboxCheck(ByVal Id As Integer, ByVal Checked As Boolean) Implements PropertyManagerPage2Handler9.OnCheckboxCheck
    End Sub

    Public Sub OnComboboxEditChanged(ByVal Id As Integer, ByVal Text As String) Implements PropertyManagerPage2Handler9.OnComboboxEditChanged
    End Sub

    Public Sub OnGainedFocus(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnGainedFocus
    End Sub

    Public Sub OnGroupExpand(ByVal Id As Integer, ByVal Expanded As Boolean) Implements PropertyManagerPage2Handler9.OnGroupExpand
    End Sub

    Public Function OnKeystroke(ByVal Wparam As Integer, ByVal Message As Integer, ByVal Lparam As Integer, ByVal Id As Integer) As Boolean Implements PropertyManagerPage2Handler9.OnKeystroke
    End Function

    Public Sub OnListboxSelectionChanged(ByVal Id As Integer, ByVal Item As Integer) Implements PropertyManagerPage2Handler9.OnListboxSelectionChanged
    End Sub

    Public Sub OnLostFocus(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnLostFocus
    End Sub

    Public Function OnNextPage() As Boolean Implements PropertyManagerPage2Handler9.OnNextPage
    End Function

    Public Sub OnNumberboxChanged(ByVal Id As Integer, ByVal Value As Double) Implements PropertyManagerPage2Handler9.OnNumberboxChanged
    End Sub

    Public Sub OnOptionCheck(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnOptionCheck
    End Sub

    Public Sub OnPopupMenuItem(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnPopupMenuItem
    End Sub

    Public Sub OnPopupMenuItemUpdate(ByVal Id As Integer, ByRef retval As Integer) Implements PropertyManagerPage2Handler9.OnPopupMenuItemUpdate
    End Sub

    Public Function OnPreview() As Boolean Implements PropertyManagerPage2Handler9.OnPreview
    End Function

    Public Function OnPreviousPage() As Boolean Implements PropertyManagerPage2Handler9.OnPreviousPage
    End Function

    Public Sub OnRedo() Implements PropertyManagerPage2Handler9.OnRedo
    End Sub

    Public Sub OnSelectionboxCalloutCreated(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxCalloutCreated
    End Sub

    Public Sub OnSelectionboxCalloutDestroyed(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxCalloutDestroyed
    End Sub

    Public Sub OnSelectionboxFocusChanged(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxFocusChanged
    End Sub

    Public Sub OnSliderPositionChanged(ByVal Id As Integer, ByVal Value As Double) Implements PropertyManagerPage2Handler9.OnSliderPositionChanged
    End Sub

    Public Sub OnSliderTrackingCompleted(ByVal Id As Integer, ByVal Value As Double) Implements PropertyManagerPage2Handler9.OnSliderTrackingCompleted
    End Sub

    Public Function OnTabClicked(ByVal Id As Integer) As Boolean Implements PropertyManagerPage2Handler9.OnTabClicked
    End Function

    Public Sub OnTextboxChanged(ByVal Id As Integer, ByVal Text As String) Implements PropertyManagerPage2Handler9.OnTextboxChanged
    End Sub

    Public Sub OnUndo() Implements PropertyManagerPage2Handler9.OnUndo
    End Sub

    Public Sub OnWhatsNew() Implements PropertyManagerPage2Handler9.OnWhatsNew
    End Sub

    Public Sub OnListboxRMBUp(ByVal Id As Integer, ByVal posX As Integer, ByVal posY As Integer) Implements PropertyManagerPage2Handler9.OnListboxRMBUp
    End Sub

    Public Function OnWindowFromHandleControlCreated(ByVal Id As Integer, ByVal Status As Boolean) As Integer Implements PropertyManagerPage2Handler9.OnWindowFromHandleControlCreated
    End Function

    Public Sub OnNumberBoxTrackingCompleted(ByVal Id As Integer, ByVal Value As Double) Implements PropertyManagerPage2Handler9.OnNumberBoxTrackingCompleted
    End Sub
End Class
