Imports System.Runtime.InteropServices
Imports SOLROTIA.ToolBox.Wood.CreatePlates
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished

''' <summary>
''' PropertyManagerPage zum Erzeugen von Platten auf ausgewählten Flächen.
''' </summary>
<ComVisible(True)>
Public Class CreatePlatesPropertyManagerPage
    Implements PropertyManagerPage2Handler9

#Region " Member "
    ''' <summary>
    ''' Page handler for creating plates: Show copies face preselection into the page, OnClose
    ''' validates the faces and writes the offset and direction back to _settings, and AfterClose
    ''' runs the plate creation.
    ''' </summary>
    Private ReadOnly _context As IContext
    Private ReadOnly _swApp As SldWorks

    Private _swModel As ModelDoc2
    Private ReadOnly _createPlate As CreatePlates.CreatePlates
    Private ReadOnly _settings As CreatePlatesSettings

    Public Sub New(context As IContext, createPlate As CreatePlates.CreatePlates)
        _context = context
        _swApp = context.SwApp
        _createPlate = createPlate
        _settings = DirectCast(createPlate.Settings, CreatePlatesSettings)
        _retListFaces = New List(Of Face2)

        ' PMP einmal mit diesem Objekt als Handler aufbauen; Show füllt und öffnet es nur.
        Dim errors As Integer
        Dim options = swPropertyManagerPageOptions_e.swPropertyManagerOptions_OkayButton Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_CancelButton Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_LockedPage Or swPropertyManagerPageOptions_e.swPropertyManagerOptions_PushpinButton
        _pmPage = _swApp.CreatePropertyManagerPage(createPlate.Name, options, Me, errors)
        If errors <> swPropertyManagerPageStatus_e.swPropertyManagerPage_Okay Then
            _context.IoService.SendMessage("An error occurred while attempting to create the PropertyManager Page", createPlate.Name, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.OkOnly, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Error)
            Exit Sub
        End If

        Dim groupOptions = swAddGroupBoxOptions_e.swGroupBoxOptions_Visible Or swAddGroupBoxOptions_e.swGroupBoxOptions_Expanded
        Dim controlOptions = swAddControlOptions_e.swControlOptions_Visible Or swAddControlOptions_e.swControlOptions_Enabled
        Dim alignment = swPropertyManagerPageControlLeftAlign_e.swControlAlign_Indent

        ' Flächen: OnClose liest die Einträge mit CSelectionMark.
        _pmGroupFaces = _pmPage.AddGroupBox(CGroupFacesID, "Flächen", groupOptions)
        _pmSelection = _pmGroupFaces.AddControl2(CSelectionID, swPropertyManagerPageControlType_e.swControlType_Selectionbox, "Flächen", alignment, controlOptions, "Flächen der neuen Platten")
        _pmSelection.Mark = CSelectionMark
        _pmSelection.SetSelectionFilters(New swSelectType_e() {swSelectType_e.swSelFACES})

        ' Versatz als Betrag in Metern, die Checkbox gibt das Vorzeichen.
        _pmGroupOffset = _pmPage.AddGroupBox(CGroupOffsetID, "Versatz", groupOptions)
        _pmOffset = _pmGroupOffset.AddControl2(COffsetID, swPropertyManagerPageControlType_e.swControlType_Numberbox, "Versatz", alignment, controlOptions, "Versatz")
        _pmOffset.SetRange2(swNumberboxUnitType_e.swNumberBox_Length, 0.0, 1.0, True, 0.001, 0.01, 0.0001)
        _pmOffsetRevert = _pmGroupOffset.AddControl2(COffsetRevertID, swPropertyManagerPageControlType_e.swControlType_Checkbox, "Richtung umkehren", alignment, controlOptions, "Richtung umkehren")

        ' Austragungsrichtung: genau eine Option ist gewählt.
        _pmGroupDirectionOfDischarge = _pmPage.AddGroupBox(CGroupDirectionOfDischargeID, "Austragungsrichtung", groupOptions)
        _pmDirectionOfDischargeIn = _pmGroupDirectionOfDischarge.AddControl2(CDirectionOfDischargeInId, swPropertyManagerPageControlType_e.swControlType_Option, "Nach innen", alignment, controlOptions, "Nach innen")
        _pmDirectionOfDischargeOut = _pmGroupDirectionOfDischarge.AddControl2(CDirectionOfDischargeOutId, swPropertyManagerPageControlType_e.swControlType_Option, "Nach außen", alignment, controlOptions, "Nach außen")
    End Sub
#End Region

#Region " Objekt "
    Private _pmPage As PropertyManagerPage2                 ' Objektvariable zur Referenzierung des PMP.

    ' Gruppen
    Private _pmGroupFaces As PropertyManagerPageGroup
    Private _pmGroupOffset As PropertyManagerPageGroup
    Private _pmGroupDirectionOfDischarge As PropertyManagerPageGroup

    Private _pmSelection As PropertyManagerPageSelectionbox
    Private _pmOffset As PropertyManagerPageNumberbox
    Private _pmOffsetBitmap As PropertyManagerPageBitmap
    Private _pmOffsetRevert As PropertyManagerPageCheckbox

    Private _pmDirectionOfDischargeIn As PropertyManagerPageOption
    Private _pmDirectionOfDischargeOut As PropertyManagerPageOption

    ' Flag für Cancel
    Private _clickedCancel As Boolean

    ' Ergebnisliste der ausgewählten Planes
    Private _retListFaces As List(Of Face2)

    ' Control IDs
    Const CGroupFacesID = 1
    Const CSelectionID = 2
    ''' <summary>
    ''' Faces reselected in Show get this mark, and OnClose reads selections with the literal mark
    ''' 1, so both must stay equal to this value.
    ''' </summary>
    Const CSelectionMark = 1

    Const CGroupOffsetID = 10
    Const COffsetID = 11
    Const COffsetRevertID = 12

    Const CGroupDirectionOfDischargeID = 13
    Const CDirectionOfDischargeInId = 14
    Const CDirectionOfDischargeOutId = 15

#End Region

    ''' <summary>
    ''' Initialisieren des Creating und wenn das PMP offen ist anzeigen.
    ''' </summary>
    Public Sub Show()
        ' A document must be active, because the next line reads its SelectionManager.
        _swModel = _swApp.ActiveDoc

        ' Vorauswahl in SelectionMgr eintragen
        Dim swSelMgr = CType(_swModel.SelectionManager, SelectionMgr)

        Dim selectedObjectCount As Long = swSelMgr.GetSelectedObjectCount
        Dim retSelectedObjects As New List(Of Face)

        ' Selection manager indices are 1-based, so the loop runs from 1 to the count, and mark -1
        ' matches every mark.
        For iCount = 1 To selectedObjectCount
            swSelMgr.GetSelectedObjectType3(iCount, -1)
            ' Only faces survive; edges, vertices and other preselected entities are dropped by
            ' the clear below and not reselected.
            Dim face As Face2 = TryCast(swSelMgr.GetSelectedObject6(iCount, -1), Face2)
            If Not face Is Nothing Then
                retSelectedObjects.Add(face)
            End If
        Next

        ' Vorauswahl löschen
        _swModel.ClearSelection2(True)

        ' Ausgewählt Planes als Vorauswahl in schreiben
        If retSelectedObjects.Count > 0 Then

            ' The kept faces are selected again with CSelectionMark so they carry the mark that
            ' OnClose reads back.
            Dim selData = swSelMgr.CreateSelectData
            selData.Mark = CSelectionMark

            ' MultiSelect auf Model
            CType(_swModel.Extension, ModelDocExtension).MultiSelect2(retSelectedObjects.ToArray(), True, selData)
        End If

        ' Hier kann die Liste initial gefüllt werden
        _pmOffset.Value = Math.Abs(_settings.Offset)
        ' Offset is stored signed: the number box shows the magnitude and the checkbox the sign,
        ' so -5 shows as 5 with the box checked. OnClose joins them again.
        _pmOffsetRevert.Checked = _settings.Offset < 0

        ' True maps to "In" and False to "Out", so exactly one option is checked. OnClose stores
        ' In.Checked back.
        If _settings.FlipDirectionOfDischarge = True Then
            _pmDirectionOfDischargeIn.Checked = True
            _pmDirectionOfDischargeOut.Checked = False
        Else
            _pmDirectionOfDischargeIn.Checked = False
            _pmDirectionOfDischargeOut.Checked = True
        End If

        ' Anzeigen des PropertyManagerPage
        _pmPage.Show2(0)
    End Sub

    ''' <summary>
    ''' Wird aufgeruen wenn der PropertyManager geschlossen wird.
    ''' </summary>
    ''' <param name="Reason">Schließen Grund</param>
    Public Sub OnClose(Reason As Integer) Implements PropertyManagerPage2Handler9.OnClose

        ' Every close other than Okay (Cancel, Escape, the document closing) returns before the
        ' settings are touched, so the values shown in the page are discarded. AfterClose then
        ' skips Process.
        If Reason <> swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay Then
            _clickedCancel = True
            Exit Sub
        End If

        If Reason = swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay Then

            ' Bei OK:
            Dim swSelMgr = CType(_swModel.SelectionManager, SelectionMgr)

            ' Liste der Auswählten Ebenen ermitteln, bei angepinntem PMP nur die dieser Bestätigung.
            _retListFaces.Clear()
            If _pmSelection.ItemCount > 0 Then
                ' SelectionIndex turns the box's 0-based item into the selection manager index.
                ' It is read together with CSelectionMark.
                For i = 0 To _pmSelection.ItemCount - 1
                    ' Entries that are not faces are skipped, which is where non-face selections
                    ' get filtered out.
                    Dim face As Face2 = TryCast(swSelMgr.GetSelectedObject6(_pmSelection.SelectionIndex(i), CSelectionMark), Face2)
                    If Not face Is Nothing Then
                        _retListFaces.Add(face)
                    End If
                Next
            End If

            ' With no faces the user is told, the run is flagged as cancelled so AfterClose will
            ' not call Process, and the throw leaves OnClose before any setting is written.
            If _retListFaces.Count = 0 Then
                _swApp.SendMsgToUser2("Es sind keine Flächen ausgewählt.", swMessageBoxIcon_e.swMbStop, swMessageBoxBtn_e.swMbOk)

                ' Abruch des Creating
                _clickedCancel = True

                Throw New COMException("Es sind keine Flächen ausgewählt.", swMessageBoxIcon_e.swMbStop)
            End If

            ' Magnitude and sign are joined again: 5 with the revert box checked is stored as -5.
            _settings.Offset = _pmOffset.Value * If(_pmOffsetRevert.Checked, -1, 1)
            ' The flag is cleared only after the face check has passed.
            _clickedCancel = False

            _settings.FlipDirectionOfDischarge = _pmDirectionOfDischargeIn.Checked

        End If

    End Sub

    ''' <summary>
    ''' Wird aufgerufen nachdem der PropertyManager geschlossen wurde.
    ''' </summary>
    Public Sub AfterClose() Implements PropertyManagerPage2Handler9.AfterClose

        ' Process runs only for a confirmed close with faces. OnRunEnd runs in every case,
        ' including after a cancel.
        If _clickedCancel = False Then
            _createPlate.Process(_context, _swModel, _retListFaces)
        End If

        _createPlate.OnRunEnd()
    End Sub

    ''' <summary>
    ''' Focus wird auf Selection gesetzt
    ''' </summary>
    ''' <param name="Id">Control ID</param>
    ''' <param name="Count">Anzahl der Einträge innerhalb der Selection-Liste</param>
    Public Sub OnSelectionboxListChanged(Id As Integer, Count As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxListChanged

        _pmPage.SetCursor(2)

        ' Focus returns to the selection box only when it holds entries.
        If Count > 0 AndAlso Id = CSelectionID Then
            _pmSelection.SetSelectionFocus()
        End If
    End Sub

    ''' <summary>
    ''' Wird nach der Auswahl eines Items in der PropertyManagerPageSelection aufgerufen.
    ''' </summary>
    Public Function OnSubmitSelection(Id As Integer, Selection As Object, SelType As Integer, ByRef ItemText As String) As Boolean Implements PropertyManagerPage2Handler9.OnSubmitSelection
        ' Every submitted selection is accepted; non-face entries are sorted out later in OnClose.
        Return True
    End Function

    ''' <summary>
    ''' Wird aufgerufen wenn der Hilfe Button gedrückt wurde.
    ''' </summary>
    Public Function OnHelp() As Boolean Implements PropertyManagerPage2Handler9.OnHelp
        ' True is returned even when no manual file exists, since ShowManual then does nothing.
        _context.ShowManual()
        Return True
    End Function

    ''' <summary>
    ''' Tritt auf, wenn dieies PMP vom SolidWorks PropertyManager aktiviert wird.
    ''' </summary>
    Public Sub AfterActivation() Implements PropertyManagerPage2Handler9.AfterActivation

    End Sub

    ''' <summary>
    ''' Tritt auf, wenn der vorherigen Seite Pfeil gedrückt wird.
    ''' </summary>
    Public Function OnPreviousPage() As Boolean Implements PropertyManagerPage2Handler9.OnPreviousPage

    End Function

    ''' <summary>
    ''' Tritt auf, wenn der nächsten Seite Pfeil gedrückt wird.
    ''' </summary>
    Public Function OnNextPage() As Boolean Implements PropertyManagerPage2Handler9.OnNextPage

    End Function

    ''' <summary>
    ''' Tritt auf, wenn der Vorschau Button gedrückt wird.
    ''' </summary>
    Public Function OnPreview() As Boolean Implements PropertyManagerPage2Handler9.OnPreview

    End Function

    ''' <summary>
    ''' Tritt auf, wenn die What´s New Maske angezeigt wird.
    ''' </summary>
    Public Sub OnWhatsNew() Implements PropertyManagerPage2Handler9.OnWhatsNew

    End Sub

    ''' <summary>
    ''' Tritt auf, wenn der Rückgängig Button gedrückt wird.
    ''' </summary>
    Public Sub OnUndo() Implements PropertyManagerPage2Handler9.OnUndo

    End Sub


    ''' <summary>
    ''' Tritt auf, wenn der wiederherstellen Button gedrückt wird.
    ''' </summary>
    Public Sub OnRedo() Implements PropertyManagerPage2Handler9.OnRedo

    End Sub

    ''' <summary>
    ''' These handlers are required by PropertyManagerPage2Handler9 and do nothing. The functions
    ''' return their type's default, False or 0.
    ''' </summary>
    Public Function OnTabClicked(Id As Integer) As Boolean Implements PropertyManagerPage2Handler9.OnTabClicked

    End Function

    Public Sub OnGroupExpand(Id As Integer, Expanded As Boolean) Implements PropertyManagerPage2Handler9.OnGroupExpand

    End Sub

    Public Sub OnGroupCheck(Id As Integer, Checked As Boolean) Implements PropertyManagerPage2Handler9.OnGroupCheck

    End Sub

    Public Sub OnCheckboxCheck(Id As Integer, Checked As Boolean) Implements PropertyManagerPage2Handler9.OnCheckboxCheck

    End Sub

    Public Sub OnOptionCheck(Id As Integer) Implements PropertyManagerPage2Handler9.OnOptionCheck

    End Sub

    Public Sub OnButtonPress(Id As Integer) Implements PropertyManagerPage2Handler9.OnButtonPress

    End Sub

    Public Sub OnTextboxChanged(Id As Integer, Text As String) Implements PropertyManagerPage2Handler9.OnTextboxChanged

    End Sub

    Public Sub OnNumberboxChanged(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnNumberboxChanged

    End Sub

    Public Sub OnComboboxEditChanged(Id As Integer, Text As String) Implements PropertyManagerPage2Handler9.OnComboboxEditChanged

    End Sub

    Public Sub OnComboboxSelectionChanged(Id As Integer, Item As Integer) Implements PropertyManagerPage2Handler9.OnComboboxSelectionChanged

    End Sub

    Public Sub OnListboxSelectionChanged(Id As Integer, Item As Integer) Implements PropertyManagerPage2Handler9.OnListboxSelectionChanged

    End Sub

    Public Sub OnSelectionboxFocusChanged(Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxFocusChanged

    End Sub

    Public Sub OnSelectionboxCalloutCreated(Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxCalloutCreated

    End Sub

    Public Sub OnSelectionboxCalloutDestroyed(Id As Integer) Implements PropertyManagerPage2Handler9.OnSelectionboxCalloutDestroyed

    End Sub

    Public Function OnActiveXControlCreated(Id As Integer, Status As Boolean) As Integer Implements PropertyManagerPage2Handler9.OnActiveXControlCreated

    End Function

    Public Sub OnSliderPositionChanged(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnSliderPositionChanged

    End Sub

    Public Sub OnSliderTrackingCompleted(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnSliderTrackingCompleted

    End Sub

    Public Function OnKeystroke(Wparam As Integer, Message As Integer, Lparam As Integer, Id As Integer) As Boolean Implements PropertyManagerPage2Handler9.OnKeystroke

    End Function

    Public Sub OnPopupMenuItem(Id As Integer) Implements PropertyManagerPage2Handler9.OnPopupMenuItem

    End Sub

    Public Sub OnPopupMenuItemUpdate(Id As Integer, ByRef retval As Integer) Implements PropertyManagerPage2Handler9.OnPopupMenuItemUpdate

    End Sub

    Public Sub OnGainedFocus(Id As Integer) Implements PropertyManagerPage2Handler9.OnGainedFocus

    End Sub

    Public Sub OnLostFocus(Id As Integer) Implements PropertyManagerPage2Handler9.OnLostFocus

    End Sub

    Public Function OnWindowFromHandleControlCreated(Id As Integer, Status As Boolean) As Integer Implements PropertyManagerPage2Handler9.OnWindowFromHandleControlCreated

    End Function

    Public Sub OnListboxRMBUp(Id As Integer, PosX As Integer, PosY As Integer) Implements PropertyManagerPage2Handler9.OnListboxRMBUp

    End Sub

    Public Sub OnNumberBoxTrackingCompleted(Id As Integer, Value As Double) Implements PropertyManagerPage2Handler9.OnNumberBoxTrackingCompleted

    End Sub
End Class
