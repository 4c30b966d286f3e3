' Drawing tool that sets new angles for the section hatches of one selected view or of all views
' on the sheet. Process switches off view and graphics updates first and switches them back on in
' Finally. If the first selected object is a view, only that view is processed. Otherwise it walks
' the views after the one GetFirstView returns. FaceHatchIterator primes FaceHatchProcessor with
' the view and then hands it every hatch of that view.
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports SolidWorks.Interop.sldworks

Namespace RotateHatches
Public Class RotateHatches
    Implements IToolBoxWood

    Sub New()
        _settings = New RotateHatchesSettings
    End Sub

    Event RunEnd As IToolBoxWood.RunEndEventHandler Implements IToolBoxWood.RunEnd
    Private _settings As RotateHatchesSettings


    ReadOnly Property Settings As ISettings Implements IToolBoxWood.Settings
        Get
            Return _settings
        End Get
    End Property

    ReadOnly Property SettingsControl As ISettingsControl Implements IToolBoxWood.SettingsControl
        Get
            Return Nothing
        End Get
    End Property
    ReadOnly Property DocumentsEnabled As IToolBoxWood.Document Implements IToolBoxWood.DocumentsEnabled
        Get
            ' Process casts the active document to DrawingDoc, so the tool is offered for drawings
            ' only.
            Return IToolBoxWood.Document.Drawing
        End Get
    End Property
    ReadOnly Property Name As String Implements IToolBoxWood.Name
        Get
            Return "Schnittbereich anpassen"
        End Get
    End Property
    ReadOnly Property ToolTip As String Implements IToolBoxWood.ToolTip
        Get
            Return "Schnittbereich anpassen"
        End Get
    End Property
    ReadOnly Property Hint As String Implements IToolBoxWood.Hint
        Get
            Return "Ändert alle Schnittschraffuren des geöffneten Zeichenblattes."
        End Get
    End Property
    ReadOnly Property Guid As String Implements IToolBoxWood.Guid
        Get
            Return "{48976B41-98D0-41CD-BF37-66F696C5D432}"
        End Get
    End Property
    ReadOnly Property IconRessourceName As String Implements IToolBoxWood.IconRessourceName
        Get
            Return "RotateHatches.svg"
        End Get
    End Property
    ReadOnly Property Order As Integer Implements IToolBoxWood.Order
        Get
            Return 8
        End Get
    End Property

    Sub LoadSettingsXml(xml As String) Implements IToolBoxWood.LoadSettingsXml
        ' Reset first, so empty XML yields defaults.
        _settings = New RotateHatchesSettings
        If Not String.IsNullOrEmpty(xml) Then
            Dim sr As New StringReader(xml)
            Dim mySerializer As New XmlSerializer(_settings.GetType)
            _settings = mySerializer.Deserialize(sr)
            sr.Close()
        End If
    End Sub

    Function SaveSettingsXml() As String Implements IToolBoxWood.SaveSettingsXml
        Dim sw As New StringWriter
        Dim mySerializer As New XmlSerializer(_settings.GetType)
        mySerializer.Serialize(sw, _settings)
        sw.Close()
        Return sw.ToString
    End Function

    Public Sub Run(context As IContext) Implements IToolBoxWood.Run
        ' RunEnd is raised in Process's Finally, not here.
        Process(context)

    End Sub

    Private Sub Process(context As IContext)
        ' Declared outside Try so Finally can restore the updates. If the failure comes before the
        ' cast, oDrawing stays Nothing and nothing is restored.
        Dim swModel As ModelDoc2 = Nothing
        Dim oDrawing As DrawingDoc = Nothing
        Try
            swModel = context.SwApp.ActiveDoc
            Dim modifiedCount As Integer = 0
            Dim hatchesOriginallyPresentCount As Integer = 0
            Dim swView As SolidWorks.Interop.sldworks.View = Nothing

            ' Fails for any document that is not a drawing, and Catch reports it.
            oDrawing = swModel
            ' View updates and graphics updates are switched off for every model view while
            ' hatches change, and they are switched back on in Finally, also after an error.
            oDrawing.AutomaticViewUpdate = False

            Dim swModelView As ModelView = swModel.GetFirstModelView
            Do While Not swModelView Is Nothing
                swModelView.EnableGraphicsUpdate = False
                swModelView = swModelView.GetNext
            Loop

            Dim iter As FaceHatchIterator = New FaceHatchIterator
            Dim proc As FaceHatchProcessor = New FaceHatchProcessor

            Dim swSelMgr As SelectionMgr = swModel.SelectionManager
            If swSelMgr.GetSelectedObjectCount2(-1) > 0 Then
                ' Only the first selected object is checked; if it is not a view, the whole sheet
                ' is processed.
                If swSelMgr.GetSelectedObjectType3(1, -1) = SolidWorks.Interop.swconst.swSelectType_e.swSelVIEWS Then
                    swView = swSelMgr.GetSelectedObject6(1, -1)
                End If
            End If

            If Not swView Is Nothing Then
                iter.Iterate(context.SwApp, swView, proc)
            Else
                ' The first pass only counts views that have hatches; the second pass does the
                ' changes.
                swView = oDrawing.GetFirstView

                Do While Not swView Is Nothing
                    ' GetNextView is called before the check, so the object GetFirstView returns,
                    ' the sheet itself, is never processed.
                    swView = swView.GetNextView
                    If Not swView Is Nothing Then
                        If swView.GetFaceHatchCount >= 1 Then
                            hatchesOriginallyPresentCount = hatchesOriginallyPresentCount + 1
                        End If
                    End If
                Loop

                swView = oDrawing.GetFirstView

                ' Lets pending window messages run before the long second pass.
                Application.DoEvents()

                Do While Not swView Is Nothing
                    swView = swView.GetNextView
                    If Not swView Is Nothing Then
                        If swView.GetFaceHatchCount >= 1 Then
                            modifiedCount = modifiedCount + 1
                            ' Views without hatches are skipped both here and inside Iterate.
                            iter.Iterate(context.SwApp, swView, proc)
                        End If
                    End If
                Loop
            End If

        Catch ex As Exception
            ' Errors are reported as a message. The updates are switched on and RunEnd is still
            ' raised in Finally.
            context.IoService.SendMessage(String.Format("Es ist eine Fehler bei {0} aufgetreten: {1}", Me.Name, ex.Message))
        Finally
            If oDrawing IsNot Nothing Then
                oDrawing.AutomaticViewUpdate = True

                ' swModel is set whenever oDrawing is, so it can be used here without a further
                ' check.
                Dim swModelView As ModelView = swModel.GetFirstModelView
                Do While Not swModelView Is Nothing
                    swModelView.EnableGraphicsUpdate = True
                    swModelView = swModelView.GetNext
                Loop
            End If
            RaiseEvent RunEnd(Me, EventArgs.Empty)
        End Try
    End Sub

    Private Class FaceHatchIterator

        Public Sub Iterate(swApp As SldWorks, swView As SolidWorks.Interop.sldworks.View,
                            processor As FaceHatchProcessor)
            ' Or evaluates both sides, which is harmless because both are plain Nothing checks.
            If swView Is Nothing Or processor Is Nothing Then
                ' Nothing to process
            ElseIf swView.GetFaceHatchCount < 1 Then
                ' No face hatches in this view
            Else
                Dim faceHatchesObjects As Object
                Dim swFaceHatch As FaceHatch
                Dim i As Integer
                ' Must come before Process, which reads the view and its model-to-view transform
                ' stored here.
                processor.BeforeIteration(swApp, swView)
                faceHatchesObjects = swView.GetFaceHatches

                ' Walks the array GetFaceHatches returns, from index 0 to its upper bound.
                For i = 0 To UBound(faceHatchesObjects)
                    swFaceHatch = faceHatchesObjects(i)
                    processor.Process(swFaceHatch)
                Next
            End If
        End Sub
    End Class

End Class
End Namespace
