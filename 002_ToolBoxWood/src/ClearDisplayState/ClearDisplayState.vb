' Implements a toolbox command that removes display states from SolidWorks part documents, either
' from the active part or from every part referenced by the active assembly. Its settings class
' has no members and is round-tripped through XmlSerializer by LoadSettingsXml and
' SaveSettingsXml. Run collects the target parts and activates each assembly part in turn. It
' calls RemoveAllDisplayStates on parts that report bodies, closes them again, and reports
' failures by title. Afterwards the active document is redrawn, flagged as modified and rebuilt.
' RunEnd is raised from the Finally block, so it fires after a cancellation, an early return or an
' error as well.
Imports System.IO
Imports System.Xml.Serialization
Imports SOLROTIA.FrameWork.MVVM
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Namespace ClearDisplayState

<System.Serializable(),
    System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None)>
Public Class ClearDisplayStateSettings
    Inherits ViewModelBase.ViewModel
    Implements ISettings
End Class

Public Class ClearDisplayState
    Implements IToolBoxWood

    Private _settings As New ClearDisplayStateSettings

    Public Event RunEnd As IToolBoxWood.RunEndEventHandler Implements IToolBoxWood.RunEnd

    Public ReadOnly Property Settings As ISettings Implements IToolBoxWood.Settings
        Get
            Return _settings
        End Get
    End Property

    Public ReadOnly Property SettingsControl As ISettingsControl Implements IToolBoxWood.SettingsControl
        Get
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property DocumentsEnabled As IToolBoxWood.Document Implements IToolBoxWood.DocumentsEnabled
        Get
            ' The flags are combined with Or, so the command is offered for both assemblies and
            ' parts.
            Return IToolBoxWood.Document.Assembly Or IToolBoxWood.Document.Part
        End Get
    End Property

    Public ReadOnly Property Name As String Implements IToolBoxWood.Name
        Get
            Return "Anzeigestatus entfernen"
        End Get
    End Property

    Public ReadOnly Property ToolTip As String Implements IToolBoxWood.ToolTip
        Get
            Return "Anzeigestatus entfernen"
        End Get
    End Property

    Public ReadOnly Property Hint As String Implements IToolBoxWood.Hint
        Get
            Return "Entfernt das Material, alle Anzeigestatus und Erscheinungsbilder des geöffneten Teils. Beim Ausführen des Features in einer Baugruppe wird jedes referenzierte Teil geöffnet und das Feature automatisch ausgeführt."
        End Get
    End Property

    Public ReadOnly Property Guid As String Implements IToolBoxWood.Guid
        Get
            Return "{400EB4A1-455D-46F1-88EB-3D3A8D6ED6FE}"
        End Get
    End Property


    Public ReadOnly Property IconRessourceName As String Implements IToolBoxWood.IconRessourceName
        Get
            Return "ClearDisplayState.svg"
        End Get
    End Property

    Public ReadOnly Property Order As Integer Implements IToolBoxWood.Order
        Get
            Return 7
        End Get
    End Property


    Public Sub LoadSettingsXml(xml As String) Implements IToolBoxWood.LoadSettingsXml
        ' A fresh instance is created first, so a null or empty string yields default settings
        ' instead of keeping the previous values.
        _settings = New ClearDisplayStateSettings

        If Not String.IsNullOrEmpty(xml) Then
            Dim sr As New StringReader(xml)
            Dim x As New XmlSerializer(_settings.GetType)

            _settings = DirectCast(x.Deserialize(sr), ClearDisplayStateSettings)
            sr.Close()
        End If
    End Sub

    Public Function SaveSettingsXml() As String Implements IToolBoxWood.SaveSettingsXml
        Dim sw As New StringWriter()
        Dim x As New XmlSerializer(_settings.GetType)

        x.Serialize(sw, _settings)
        ' Closing a StringWriter keeps its buffer, so ToString still returns the serialized XML.
        sw.Close()

        Return sw.ToString()
    End Function

    Public Sub Run(context As IContext) Implements IToolBoxWood.Run
        Try

            Dim items As New List(Of ModelDoc2)
            Dim doc = DirectCast(context.SwApp.ActiveDoc, ModelDoc2)
            ' GetType here is the ModelDoc2 document-type method, not Object.GetType. Any non-part
            ' document takes the assembly branch, and the same flag later decides whether parts
            ' are activated and closed.
            Dim isPart = doc.GetType = swDocumentTypes_e.swDocPART

            If isPart Then
                items.Add(DirectCast(context.SwApp.ActiveDoc, ModelDoc2))
            Else
                Dim answer = context.IoService.SendMessage("Soll der Anzeigestatus von allen Teilen der geöffneten Baugruppe wirklich entfernt werden?" & vbNewLine & vbNewLine & "Dieser Vorgang kann einige Zeit in Anspruch nehmen.", Name, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.YesNo, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Question)

                ' Finally raises RunEnd, once.
                If answer = SOLROTIA.FrameWork.MVVM.IOService.MessageResult.No Then
                    Return
                End If

                Dim asm = DirectCast(doc, AssemblyDoc)
                ' With False, GetComponents returns components at every level of the assembly, not
                ' only the top level. The result is an Object array, or Nothing.
                Dim comps As Object = asm.GetComponents(False)

                If Not comps Is Nothing Then
                    If asm.GetLightWeightComponentCount() > 0 Then
                        'Die Befehle arbeiten nur im resolved-Modus
                        asm.ResolveAllLightWeightComponents(False)
                    End If

                    For Each myComp In comps
                        Dim component = DirectCast(myComp, IComponent2)
                        ' A component without a loaded model yields Nothing and is skipped below.
                        Dim componentModel As ModelDoc2 = component.GetModelDoc2

                        If Not componentModel Is Nothing Then
                            If componentModel.GetType = swDocumentTypes_e.swDocPART Then
                                ' Contains keeps a part that is already collected from being added
                                ' again. For example, three instances of one part whose models
                                ' compare equal add a single entry.
                                If Not items.Contains(componentModel) Then
                                    items.Add(componentModel)
                                End If
                            End If
                        End If
                    Next
                End If
            End If


            Dim fails As New List(Of String)
            Dim hasBodies As Boolean = False

            For Each partModel In items
                Dim part As PartDoc = DirectCast(partModel, PartDoc)

                If Not isPart Then
                    Dim Errors As Integer = 0

                    ' Each assembly part is brought to the front by title, without a rebuild,
                    ' before its bodies are queried.
                    context.SwApp.ActivateDoc3(partModel.GetTitle(), False, swRebuildOnActivation_e.swDontRebuildActiveDoc, Errors)
                End If

                ' False as the second argument includes hidden bodies. Nothing means the part has
                ' no bodies at all.
                Dim bodies As Object = part.GetBodies2(swBodyType_e.swAllBodies, False)

                ' Only parts with at least one body are cleaned; every part activated above is closed.
                If Not bodies Is Nothing Then
                    hasBodies = True

                    ' A False result records the part title and the loop continues with the next
                    ' part.
                    If Not part.RemoveAllDisplayStates() Then
                        fails.Add(partModel.GetTitle)
                    End If
                End If

                If Not isPart Then
                    context.SwApp.CloseDoc(partModel.GetTitle)
                End If
            Next

            ' hasBodies stays False when no collected part had bodies, including when the list is
            ' empty. In that case the user is told and the final redraw and rebuild are skipped.
            If hasBodies = False Then
                context.IoService.SendMessage("Es ist kein Körper vorhanden.", Name, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.Ok, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Exclamation)
                Return
            End If

            If fails.Count > 0 Then
                ' Titles are joined with a comma and a space. For example, fails holding Part1 and
                ' Part2 produces "Part1, Part2" in the message.
                context.IoService.SendMessage(String.Format("Anzeigestatus von {0} konnte nicht gelöscht werden.", Join(fails.ToArray, ", ")), Name, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.Ok, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Exclamation)
            End If

            ' Refers to the originally active document, which is refreshed, marked as changed and
            ' rebuilt after all parts are processed.
            doc.GraphicsRedraw2()
            doc.SetSaveFlag()
            doc.ForceRebuild3(False)
        Catch ex As Exception
            ' Any exception, including a failed cast of the active document, is shown to the user
            ' with its message instead of being propagated.
            context.IoService.SendMessage(String.Format("Es ist eine Fehler bei {0} aufgetreten: {1}", Name, ex.Message), Name, SOLROTIA.FrameWork.MVVM.IOService.MessageReaction.Ok, SOLROTIA.FrameWork.MVVM.IOService.MessageType.Err)
        Finally
            RaiseEvent RunEnd(Me, New EventArgs)
        End Try
    End Sub
End Class
End Namespace
