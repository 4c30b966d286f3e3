' Stand-in for the CAD host's PropertyManager page interop (SolidWorks.Interop.sldworks). A CAD
' system is not rebuilt here: a page keeps its handler, groups and controls with their values.
' The host side (a test, the example) sets the controls as a user would and calls the handler.
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished

Namespace SolidWorks.Interop.sldworks

    Public Class PropertyManagerPage2
        Public Sub New(app As ISldWorks, title As String, options As Integer, handler As PropertyManagerPage2Handler9)
            Application = app
            Me.Title = title
            Me.Options = options
            Me.Handler = handler
        End Sub

        ''' <summary>Host side: the page's state.</summary>
        Public ReadOnly Property Application As ISldWorks
        Public ReadOnly Property Title As String
        Public ReadOnly Property Options As Integer
        Public ReadOnly Property Handler As PropertyManagerPage2Handler9
        Public ReadOnly Property Groups As New List(Of PropertyManagerPageGroup)
        Public Property IsShown As Boolean
        Public Property Cursor As Integer

        ''' <summary>Host side: a control of any group by its id.</summary>
        Public Function Control(id As Integer) As PropertyManagerPageControl
            Return Groups.SelectMany(Function(g) g.Controls).FirstOrDefault(Function(c) c.Id = id)
        End Function

        Public Function Group(id As Integer) As PropertyManagerPageGroup
            Return Groups.FirstOrDefault(Function(g) g.Id = id)
        End Function

        Public Function AddGroupBox(Id As Integer, Caption As String, Options As Integer) As PropertyManagerPageGroup
            Dim g As New PropertyManagerPageGroup(Me, Id, Caption, Options)
            Groups.Add(g)
            Return g
        End Function

        ''' <summary>
        ''' Shows the page: a selection box with a mark takes the active document's selections
        ''' with that mark; then the host calls AfterActivation.
        ''' </summary>
        Public Function Show2(Options As Integer) As Integer
            IsShown = True
            Dim doc = TryCast(Application?.ActiveDoc, IModelDoc2)
            If doc IsNot Nothing Then
                Dim selected = doc.Selection
                For Each box In Groups.SelectMany(Function(g) g.Controls).OfType(Of PropertyManagerPageSelectionbox)().Where(Function(b) b.Mark > 0)
                    box.Items.Clear()
                    For i = 1 To selected.GetSelectedObjectCount()
                        If selected.MarkAt(i) = box.Mark Then box.Items.Add(i)
                    Next
                Next
            End If
            Handler?.AfterActivation()
            Return 0
        End Function

        ''' <summary>Host side: the user closes the page; the host calls OnClose, then AfterClose.</summary>
        Public Sub Close(okay As Boolean)
            Handler.OnClose(If(okay, CInt(swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Okay), CInt(swPropertyManagerPageCloseReasons_e.swPropertyManagerPageClose_Cancel)))
            IsShown = False
            Handler.AfterClose()
        End Sub

        Public Function SetCursor(Cursor As Integer) As Boolean
            Me.Cursor = Cursor
            Return True
        End Function
    End Class

    Public Class PropertyManagerPageGroup
        Private ReadOnly _page As PropertyManagerPage2

        Public Sub New(page As PropertyManagerPage2, id As Integer, caption As String, options As Integer)
            _page = page
            Me.Id = id
            Me.Caption = caption
            ' The Checkbox option is not recorded, so a group here never shows whether it was
            ' created with a checkbox.
            Checked = (options And swAddGroupBoxOptions_e.swGroupBoxOptions_Checked) <> 0
            Expanded = (options And swAddGroupBoxOptions_e.swGroupBoxOptions_Expanded) <> 0
            Visible = (options And swAddGroupBoxOptions_e.swGroupBoxOptions_Visible) <> 0
        End Sub

        Public ReadOnly Property Id As Integer
        Public ReadOnly Property Caption As String
        Public Property Checked As Boolean
        Public Property Expanded As Boolean
        Public Property Visible As Boolean
        Public ReadOnly Property Controls As New List(Of PropertyManagerPageControl)

        ''' <summary>
        ''' LeftAlign is ignored, and any control type not listed below, such as a slider or bitmap,
        ''' comes back as a plain PropertyManagerPageControl, so casting it to its specific class
        ''' fails, unlike SolidWorks, which returns the typed control.
        ''' </summary>
        Public Function AddControl2(Id As Integer, ControlType As Short, Caption As String, LeftAlign As Short, Options As Integer, Tip As String) As Object
            Dim c As PropertyManagerPageControl
            Select Case CType(ControlType, swPropertyManagerPageControlType_e)
                Case swPropertyManagerPageControlType_e.swControlType_Selectionbox : c = New PropertyManagerPageSelectionbox()
                Case swPropertyManagerPageControlType_e.swControlType_Numberbox : c = New PropertyManagerPageNumberbox()
                Case swPropertyManagerPageControlType_e.swControlType_Combobox : c = New PropertyManagerPageCombobox()
                Case swPropertyManagerPageControlType_e.swControlType_Checkbox : c = New PropertyManagerPageCheckbox()
                Case swPropertyManagerPageControlType_e.swControlType_Option : c = New PropertyManagerPageOption()
                Case swPropertyManagerPageControlType_e.swControlType_Label : c = New PropertyManagerPageLabel()
                Case swPropertyManagerPageControlType_e.swControlType_Listbox : c = New PropertyManagerPageListbox()
                Case swPropertyManagerPageControlType_e.swControlType_Button : c = New PropertyManagerPageButton()
                Case Else : c = New PropertyManagerPageControl()
            End Select
            c.Id = Id
            c.Caption = Caption
            c.Tip = Tip
            c.Visible = (Options And swAddControlOptions_e.swControlOptions_Visible) <> 0
            c.Enabled = (Options And swAddControlOptions_e.swControlOptions_Enabled) <> 0
            Controls.Add(c)
            Return c
        End Function
    End Class

    Public Class PropertyManagerPageControl
        Public Property Id As Integer
        Public Property Caption As String
        Public Property Tip As String
        Public Property Enabled As Boolean
        Public Property Visible As Boolean
    End Class

    Public Class PropertyManagerPageSelectionbox
        Inherits PropertyManagerPageControl

        Public Property SingleEntityOnly As Boolean
        Public Property AllowMultipleSelectOfSameEntity As Boolean
        Public Property AllowSelectInMultipleBoxes As Boolean
        Public Property Height As Integer
        Public Property Mark As Integer
        Public Property Filters As Object
        Public Property HasFocus As Boolean
        ''' <summary>Host side: the positions (1-based) in the model's selection list of the box's items.</summary>
        Public ReadOnly Property Items As New List(Of Integer)

        Public Sub SetSelectionFilters(SelType As Object)
            Filters = SelType
        End Sub

        Public ReadOnly Property ItemCount As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property SelectionIndex(Index As Integer) As Integer
            Get
                If Index < 0 OrElse Index >= Items.Count Then Return -1
                Return Items(Index)
            End Get
        End Property

        ''' <summary>
        ''' Only this box's flag is set and other boxes keep theirs, unlike SolidWorks, where focus
        ''' moves to one box at a time.
        ''' </summary>
        Public Function SetSelectionFocus() As Boolean
            HasFocus = True
            Return True
        End Function
    End Class

    Public Class PropertyManagerPageNumberbox
        Inherits PropertyManagerPageControl

        Public Property Value As Double
        Public Property Minimum As Double
        Public Property Maximum As Double

        ''' <summary>
        ''' Units, Inclusive and the three increments are dropped here, while SolidWorks uses them
        ''' for the displayed unit and the spin steps.
        ''' </summary>
        Public Function SetRange2(Units As Integer, Minimum As Double, Maximum As Double, Inclusive As Boolean, Increment As Double, FastIncrement As Double, SlowIncrement As Double) As Boolean
            Me.Minimum = Minimum
            Me.Maximum = Maximum
            Return True
        End Function
    End Class

    Public Class PropertyManagerPageCombobox
        Inherits PropertyManagerPageControl

        Public Property Height As Integer
        Public Property CurrentSelection As Short = -1
        Public ReadOnly Property Items As New List(Of String)

        Public Sub AddItems(Texts As Object)
            For Each t In DirectCast(Texts, IEnumerable)
                Items.Add(CStr(t))
            Next
        End Sub
    End Class

    Public Class PropertyManagerPageCheckbox
        Inherits PropertyManagerPageControl
        Public Property Checked As Boolean
    End Class

    Public Class PropertyManagerPageOption
        Inherits PropertyManagerPageControl
        Public Property Checked As Boolean
    End Class

    Public Class PropertyManagerPageLabel
        Inherits PropertyManagerPageControl
    End Class

    ''' <summary>
    ''' This listbox holds no entries and has no methods, unlike the SolidWorks listbox, which can
    ''' add and report items.
    ''' </summary>
    Public Class PropertyManagerPageListbox
        Inherits PropertyManagerPageControl
    End Class

    Public Class PropertyManagerPageButton
        Inherits PropertyManagerPageControl
    End Class

    Public Class PropertyManagerPageBitmapButton
        Inherits PropertyManagerPageControl
    End Class

    Public Class PropertyManagerPageBitmap
        Inherits PropertyManagerPageControl
    End Class

    Public Class PropertyManagerPageSlider
        Inherits PropertyManagerPageControl
    End Class

    Public Class PropertyManagerPageActiveX
        Inherits PropertyManagerPageControl
    End Class

End Namespace
