Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swpublished
Imports SolidWorks.Interop.swconst
Imports System.Runtime.InteropServices

Imports ToolBox.Wood.CreatePlates

''' <summary>
''' PropertyManager page for creating plates. Show preloads the preselected faces and the stored
''' settings, OnClose reads them back, and AfterClose runs or skips CreatePlates.Process.
''' </summary>
<ComVisible(True)>
Public Class CreatePlatesPropertyManagerPage
    Implements PropertyManagerPage2Handler9

#Region "Konstante"

    ' Group Ids
    Const CGroupFacesID As Integer = 1

    ' Items ids for CGroupFaces
    Const CSelectionID As Integer = 2
    ''' <summary>
    ''' Mark given to the faces preselected in Show and used again in OnClose, so that they land in
    ''' this page's selection box.
    ''' </summary>
    Const CSelectionMark As Integer = 1

    ' Group Ids
    Const CGroupOffsetID As Integer = 10

    ' Items ids for CGroupOffset
    Const COffsetID As Integer = 11
    ''' <summary>
    ''' Control ids must be unique across all groups on the page.
    ''' </summary>
    Const COffsetRevertID As Integer = 12

    ' Group Ids
    Const CGroupDirectionOfDischargeID As Integer = 13

    ' Items ids for CGroupDirectionOfDischarge
    Const CDirectionOfDischargeInId As Integer = 14
    Const CDirectionOfDischargeOutId As Integer = 15

#End Region 'Konstante

#Region "Constructor"

    Public Sub New(context As IContext, swApp As SldWorks, createPlate As CreatePlates.CreatePlates, settings As CreatePlatesSettings)
        _settings = settings
        _context = context
        _swApp = swApp

        _createPlate = createPlate
        _retListFaces = New List(Of Face2)

        ' The page is built once with this object as its handler; Show only fills and opens it.
        Dim errors As Integer
        Dim options As Integer = CInt(swPropertyManagerPageOptions_e.swPropertyManagerOptions_OkayButton Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_CancelButton Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_LockedPage Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_PushpinButton)
        _pmPage = _swApp.CreatePropertyManagerPage(createPlate.Name, options, Me, errors)
        If errors <> CInt(swPropertyManagerPageStatus_e.swPropertyManagerPage_Okay) Then
            _context.IoService.SendMessage("An error occurred while attempting to create the PropertyManager Page", createPlate.Name, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.OkOnly, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Error)
            Exit Sub
        End If

        Dim groupOptions As Integer = CInt(swAddGroupBoxOptions_e.swGroupBoxOptions_Visible Or swAddGroupBoxOptions_e.swGroupBoxOptions_Expanded)
        Dim controlOptions As Integer = CInt(swAddControlOptions_e.swControlOptions_Visible Or swAddControlOptions_e.swControlOptions_Enabled)
        Dim alignment As Short = CShort(swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent)

        ' Faces: OnClose reads the items with CSelectionMark.
        _pmGroupFaces = _pmPage.AddGroupBox(CGroupFacesID, "Flächen", groupOptions)
        _pmSelection = _pmGroupFaces.AddControl2(CSelectionID, CShort(swPropertyManagerPageControlType_e.swControlType_Selectionbox), "Flächen", alignment, controlOptions, "Flächen der neuen Platten")
        _pmSelection.SingleEntityOnly = False
        _pmSelection.AllowMultipleSelectOfSameEntity = False
        _pmSelection.Mark = CSelectionMark
        _pmSelection.SetSelectionFilters(New swSelectType_e() {swSelectType_e.swSelFACES})

        ' Offset as an amount in metres; the checkbox gives its sign.
        _pmGroupOffset = _pmPage.AddGroupBox(CGroupOffsetID, "Versatz", groupOptions)
        _pmOffset = _pmGroupOffset.AddControl2(COffsetID, CShort(swPropertyManagerPageControlType_e.swControlType_Numberbox), "Versatz", alignment, controlOptions, "Versatz")
        _pmOffset.SetRange2(CInt(swNumberboxUnitType_e.swNumberBox_Length), 0.0, 1.0, True, 0.001, 0.01, 0.0001)
        _pmOffsetRevert = _pmGroupOffset.AddControl2(COffsetRevertID, CShort(swPropertyManagerPageControlType_e.swControlType_Checkbox), "Richtung umkehren", alignment, controlOptions, "Richtung umkehren")

        ' Direction of the extrusion: exactly one option is checked.
        _pmGroupDirectionOfDischarge = _pmPage.AddGroupBox(CGroupDirectionOfDischargeID, "Austragungsrichtung", groupOptions)
        _pmDirectionOfDischargeIn = _pmGroupDirectionOfDischarge.AddControl2(CDirectionOfDischargeInId, CShort(swPropertyManagerPageControlType_e.swControlType_Option), "Nach innen", alignment, controlOptions, "Nach innen")
        _pmDirectionOfDischargeOut = _pmGroupDirectionOfDischarge.AddControl2(CDirectionOfDischargeOutId, CShort(swPropertyManagerPageControlType_e.swControlType_Option), "Nach außen", alignment, controlOptions, "Nach außen")
    End Sub

#End Region 'Constructor

#Region "Feild"
    ' Context and similar
    Private ReadOnly _context As IContext
    Private ReadOnly _swApp As SldWorks
    Private _swModel As ModelDoc2
    Private ReadOnly _createPlate As CreatePlates.CreatePlates
    Private ReadOnly _settings As CreatePlatesSettings

    ' SolidWorks interaction
    Private _pmPage As PropertyManagerPage2
    Private _pmGroupFaces As PropertyManagerPageGroup
    Private _pmSelection As PropertyManagerPageSelectionbox
    Private _pmGroupOffset As PropertyManagerPageGroup
    Private _pmOffset As PropertyManagerPageNumberbox
    Private _pmOffsetBitmap As PropertyManagerPageBitmap
    Private _pmOffsetRevert As PropertyManagerPageCheckbox
    Private _pmGroupDirectionOfDischarge As PropertyManagerPageGroup
    Private _pmDirectionOfDischargeIn As PropertyManagerPageOption
    Private _pmDirectionOfDischargeOut As PropertyManagerPageOption

    ' Local variables
    Dim _clickedCancel As Boolean
    ''' <summary>
    ''' Filled anew in OnClose on OK and handed to Process in AfterClose.
    ''' </summary>
    Dim _retListFaces As List(Of Face2)

#End Region

    Public Sub Show()
        ' Requires an active document; with none, the next line fails.
        _swModel = CType(_swApp.ActiveDoc, ModelDoc2)
        Dim selMgr As SelectionMgr = CType(_swModel.SelectionManager, SelectionMgr)
        ' SolidWorks selection indices are 1-based, hence the loop from 1 to the count.
        Dim nSel As Long = selMgr.GetSelectedObjectCount()
        Dim faces As New List(Of Face)
        For i = 1 To nSel
            selMgr.GetSelectedObjectType3(i, -1)

            ' Mark -1 reads selections with any mark. Anything that is not a face is dropped.
            Dim face As Face2 = TryCast(selMgr.GetSelectedObject6(i, -1), Face2)

            If face IsNot Nothing Then
                faces.Add(face)
            End If
        Next

        ' The whole selection is cleared, and only the collected faces are selected again with
        ' CSelectionMark. Other selected entities are lost.
        _swModel.ClearSelection2(True)
        If faces.Count > 0 Then
            Dim selData As SelectData = selMgr.CreateSelectData
            selData.Mark = CSelectionMark
            _swModel.Extension.MultiSelect2(faces.ToArray, True, selData)
        End If

        ' The sign is shown as the checkbox. Example: a stored offset of -5 shows 5 with Revert
        ' checked, and 0 shows 0 unchecked.
        _pmOffset.Value = Math.Abs(_settings.Offset)
        _pmOffsetRevert.Checked = _settings.Offset < 0
        ' FlipDirectionOfDischarge true means the "In" option. OnClose writes it back the same
        ' way.
        If _settings.FlipDirectionOfDischarge Then
            _pmDirectionOfDischargeIn.Checked = True
            _pmDirectionOfDischargeOut.Checked = False
        Else
            _pmDirectionOfDischargeIn.Checked = False
            _pmDirectionOfDischargeOut.Checked = True
        End If

        _pmPage.Show2(0)
    End Sub

#Region "Event Handler"

    ''' <summary>
    ''' Close button pressed, OK or Cancel clicked or esc clicked
    ''' </summary>
    Public Sub OnClose(ByVal Reason As Integer) Implements PropertyManagerPage2Handler9.OnClose
        ' After any close other than OK, AfterClose skips Process but still calls OnRunEnd.
        If Reason <> CType(swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay, Integer) Then
            _clickedCancel = True
            Exit Sub
        End If
        If Reason = CType(swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay, Integer) Then
            Dim selMgr As SelectionMgr = DirectCast(_swModel.SelectionManager, SelectionMgr)
            ' A pinned page is confirmed again on the same instance: only this confirmation's faces count.
            _retListFaces.Clear()
            If _pmSelection.ItemCount > 0 Then
                ' Selection box items are 0-based. SelectionIndex is read together with
                ' CSelectionMark.
                For i = 0 To _pmSelection.ItemCount - 1
                    Dim face As Face2 = TryCast(selMgr.GetSelectedObject6(_pmSelection.SelectionIndex(i), CSelectionMark), Face2)
                    If face IsNot Nothing Then
                        _retListFaces.Add(face)
                    End If
                Next
            End If
            ' The exception aborts the OK close. The flag is set first so that AfterClose skips
            ' Process if it is still reached.
            If _retListFaces.Count = 0 Then
                _swApp.SendMsgToUser2("Es sind keine Flächen ausgewählt.", CType(swMessageBoxIcon_e.swMbWarning, Integer), CType(swMessageBoxBtn_e.swMbOk, Integer))
                _clickedCancel = True
                Throw New COMException("Es sind keine Flächen ausgewählt.", CType(swMessageBoxIcon_e.swMbWarning, Integer)) ' brich durch den Fehler die Verarbeitung ab.
            End If

            ' Restores the sign. Example: 5 with Revert checked is stored as -5.
            _settings.Offset = _pmOffset.Value * If(_pmOffsetRevert.Checked, -1, 1)
            _clickedCancel = False
            _settings.FlipDirectionOfDischarge = _pmDirectionOfDischargeIn.Checked
        End If
    End Sub

    ''' <summary>
    ''' after page is closed: clean up the options
    ''' CSWApp.OnDocChange will not be executed when document is closed
    ''' without running(selecting run button).
    ''' </summary>
    Public Sub AfterClose() Implements PropertyManagerPage2Handler9.AfterClose
        ' OnRunEnd runs whether or not Process did.
        If Not _clickedCancel Then
            _createPlate.Process(_context, _swModel, _retListFaces)
        End If
        _createPlate.OnRunEnd()
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user selects a selection
    ''' box.
    ''' </summary>
    Public Sub OnSelectionboxListChanged(ByVal Id As Integer, ByVal Count As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxListChanged
        _pmPage.SetCursor(2)
        ' Keeps focus in the face box after it gains items, so further picks go there.
        If Count > 0 AndAlso Id = CSelectionID Then
            _pmSelection.SetSelectionFocus()
        End If
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user makes a selection in a
    ''' selection box.
    ''' </summary>
    Public Function OnSubmitSelection(ByVal Id As Integer, ByVal Selection As Object, ByVal SelType As Integer, ByRef ItemText As String) As Boolean Implements PropertyManagerPage2Handler9.OnSubmitSelection
        ' Every selection is accepted here. Non-faces are only filtered out in OnClose.
        Return True
    End Function

    ''' <summary>
    ''' Use this to activate help when help button is pressed
    ''' </summary>
    Public Function OnHelp() As Boolean Implements PropertyManagerPage2Handler9.OnHelp
        ' Returns True even when Manual.pdf is missing and nothing opens.
        _context.ShowManual()
        Return True
    End Function

    ''' <summary>
    ''' after the page is OK'ed, moved next or back
    ''' </summary>
    Public Sub AfterActivation() Implements PropertyManagerPage2Handler9.AfterActivation
    End Sub

    ''' <summary>
    ''' Specifies actions to implement when the user clicks the previous
    ''' page button
    ''' </summary>
    Public Function OnPreviousPage() As Boolean Implements PropertyManagerPage2Handler9.OnPreviousPage
    End Function

    ''' <summary>
    ''' Specifies actions to implement when the user clicks the next page
    ''' button
    ''' </summary>
    Public Function OnNextPage() As Boolean Implements PropertyManagerPage2Handler9.OnNextPage
    End Function

    ''' <summary>
    ''' Specifies actions to take when the user clicks the preview button
    ''' </summary>
    Public Function OnPreview() As Boolean Implements PropertyManagerPage2Handler9.OnPreview
    End Function

    ''' <summary>
    ''' Specifies actions to implement when the user clicks the what's new
    ''' button
    ''' </summary>
    Public Sub OnWhatsNew() Implements PropertyManagerPage2Handler9.OnWhatsNew
    End Sub

    ''' <summary>
    ''' Specifies actions to implement when the user clicks the undo
    ''' button
    ''' </summary>
    Public Sub OnUndo() Implements PropertyManagerPage2Handler9.OnUndo
    End Sub

    ''' <summary>
    ''' Specifies actions to implement when the user clicks the redo
    ''' button
    ''' </summary>
    Public Sub OnRedo() Implements PropertyManagerPage2Handler9.OnRedo
    End Sub

    ''' <summary>
    ''' Specifies actions to take when a tab is clicked
    ''' </summary>
    Public Function OnTabClicked(ByVal Id As Integer) As Boolean Implements PropertyManagerPage2Handler9.OnTabClicked
    End Function

#Region "Not used"

    ''' <summary>
    ''' Specifies actions to take when the user expands or collapses a
    ''' group.
    ''' </summary>
    Public Sub OnGroupExpand(ByVal Id As Integer, ByVal Expanded As Boolean) Implements PropertyManagerPage2Handler9.OnGroupExpand
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user checks or clears a group
    ''' check box.
    ''' </summary>
    Public Sub OnGroupCheck(ByVal Id As Integer, ByVal Checked As Boolean) Implements PropertyManagerPage2Handler9.OnGroupCheck
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user checks or clears a check
    ''' box.
    ''' </summary>
    Public Sub OnCheckboxCheck(ByVal Id As Integer, ByVal Checked As Boolean) Implements PropertyManagerPage2Handler9.OnCheckboxCheck
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user selects an option in an
    ''' option group.
    ''' </summary>
    Public Sub OnOptionCheck(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnOptionCheck
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user clicks a button.
    ''' </summary>
    Public Sub OnButtonPress(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnButtonPress
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user changes the text of a
    ''' text box
    ''' </summary>
    Public Sub OnTextboxChanged(ByVal Id As Integer, ByVal Text As String) Implements PropertyManagerPage2Handler9.OnTextboxChanged
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user changes a number box.
    ''' </summary>
    Public Sub OnNumberboxChanged(ByVal Id As Integer, ByVal Value As Double) Implements PropertyManagerPage2Handler9.OnNumberboxChanged
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user changes a combo box
    ''' selection
    ''' </summary>
    Public Sub OnComboboxEditChanged(ByVal Id As Integer, ByVal Text As String) Implements PropertyManagerPage2Handler9.OnComboboxEditChanged
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user changes a combo box
    ''' selection
    ''' </summary>
    Public Sub OnComboboxSelectionChanged(ByVal Id As Integer, ByVal Item As Integer) Implements PropertyManagerPage2Handler9.OnComboboxSelectionChanged
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user changes a list box
    ''' selection
    ''' </summary>
    Public Sub OnListboxSelectionChanged(ByVal Id As Integer, ByVal Item As Integer) Implements PropertyManagerPage2Handler9.OnListboxSelectionChanged
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the focus is moved into a selection
    ''' box
    ''' </summary>
    Public Sub OnSelectionboxFocusChanged(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxFocusChanged
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user clicks an item in a
    ''' selection box callout
    ''' </summary>
    Public Sub OnSelectionboxCalloutCreated(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxCalloutCreated
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the user closes a selection box
    ''' callout
    ''' </summary>
    Public Sub OnSelectionboxCalloutDestroyed(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxCalloutDestroyed
    End Sub

    ''' <summary>
    ''' Specifies actions to take when an active X control is created
    ''' </summary>
    Public Function OnActiveXControlCreated(ByVal Id As Integer, ByVal Status As Boolean) As Integer Implements PropertyManagerPage2Handler9.OnActiveXControlCreated
    End Function

    ''' <summary>
    ''' Specifies actions to take when ActiveX control changes
    ''' positions.
    ''' </summary>
    Public Sub OnSliderPositionChanged(ByVal Id As Integer, ByVal Value As Double) Implements PropertyManagerPage2Handler9.OnSliderPositionChanged
    End Sub

    ''' <summary>
    '''  Specifies actions to take when ActiveX control has been positioned
    ''' </summary>
    Public Sub OnSliderTrackingCompleted(ByVal Id As Integer, ByVal Value As Double) Implements PropertyManagerPage2Handler9.OnSliderTrackingCompleted
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the keyboard is used
    ''' </summary>
    Public Function OnKeystroke(ByVal Wparam As Integer, ByVal Message As Integer, ByVal Lparam As Integer, ByVal Id As Integer) As Boolean Implements PropertyManagerPage2Handler9.OnKeystroke
    End Function

    ''' <summary>
    ''' Specifies actions to take when the user clicks an item in a popup
    ''' menu.
    ''' </summary>
    Public Sub OnPopupMenuItem(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnPopupMenuItem
    End Sub

    ''' <summary>
    ''' Specifies actions to take when the popup is about to be created and the
    ''' callback function can update the text.
    ''' </summary>
    Public Sub OnPopupMenuItemUpdate(ByVal Id As Integer, ByRef retval As Integer) Implements PropertyManagerPage2Handler9.OnPopupMenuItemUpdate
    End Sub

    ''' <summary>
    ''' Specifies actions to take when focus is placed in a text box
    ''' </summary>
    Public Sub OnGainedFocus(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnGainedFocus
    End Sub

    ''' <summary>
    ''' Specifies actions to take when focus is removed from a text box
    ''' </summary>
    Public Sub OnLostFocus(ByVal Id As Integer) Implements PropertyManagerPage2Handler9.OnLostFocus
    End Sub

    ''' <summary>
    ''' Specifies requests to interact with a window created by Windows
    ''' </summary>
    Public Function OnWindowFromHandleControlCreated(ByVal Id As Integer, ByVal Status As Boolean) As Integer Implements PropertyManagerPage2Handler9.OnWindowFromHandleControlCreated
    End Function

    ''' <summary>
    ''' Specifies actions to take when the user mouse clicks on the listbox
    ''' </summary>
    Public Sub OnListboxRMBUp(ByVal Id As Integer, ByVal PosX As Integer, ByVal PosY As Integer) Implements PropertyManagerPage2Handler9.OnListboxRMBUp
    End Sub

    ''' <summary>
    '''  Specifies actions to take when the user has completed moving the number box slider
    ''' </summary>
    Public Sub OnNumberBoxTrackingCompleted(ByVal Id As Integer, ByVal Value As Double) Implements PropertyManagerPage2Handler9.OnNumberBoxTrackingCompleted
    End Sub

#End Region 'Not used

#End Region 'Event Handler

End Class
