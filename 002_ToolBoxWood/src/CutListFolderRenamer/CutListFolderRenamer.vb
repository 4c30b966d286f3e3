' Renames the cut-list folders of the active part in one run, using a name prefix built from
' custom property values. Process looks up each configured property name, first in the active
' configuration and then in the document's general properties, and joins the values into one
' prefix. It then walks the FeatureManager tree and pairs every included cut-list folder with the
' bodies listed under it in a CutlistFolder. Every folder is moved to a temporary name before any
' folder gets its final numbered name. Each run ends by raising RunEnd, also after an error.
Option Explicit On
Imports System.IO
Imports System.Xml.Serialization
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SOLROTIA.FrameWork.MVVM
Imports SOLROTIA.FrameWork.MVVM.IOService

Namespace CutListFolderRenamer
    Public Class CutListFolderRenamer
        Implements IToolBoxWood

        ''' <summary>
        ''' Starts from the standard settings. LoadSettingsXml replaces this instance, so a settings
        ''' control created earlier stays bound to the old object.
        ''' </summary>
        Private _settings As New CutListFolderRenamerSettings(True)
        Public Event RunEnd As IToolBoxWood.RunEndEventHandler Implements IToolBoxWood.RunEnd

        Public ReadOnly Property Settings As ISettings Implements IToolBoxWood.Settings
            Get
                Return _settings
            End Get
        End Property

        Public ReadOnly Property SettingsControl As ISettingsControl Implements IToolBoxWood.SettingsControl
            Get
                Dim ctrl As New CutListFolderRenamerSettingsControl
                ctrl.DataContext = _settings
                Return ctrl
            End Get
        End Property

        Public ReadOnly Property DocumentsEnabled As IToolBoxWood.Document Implements IToolBoxWood.DocumentsEnabled
            Get
                Return IToolBoxWood.Document.Part
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IToolBoxWood.Name
            Get
                Return "Zuschnittslistenordner umbenennen"
            End Get
        End Property

        Public ReadOnly Property ToolTip As String Implements IToolBoxWood.ToolTip
            Get
                Return "Zuschnittslistenordner umbenennen"
            End Get
        End Property

        Public ReadOnly Property Hint As String Implements IToolBoxWood.Hint
            Get
                Return "Benennt alle Zuschnittslistenordner und deren Körper um. Legen Sie den Syntax in den ""ToolBox Wood"" Einstellungen fest."
            End Get
        End Property

        Public ReadOnly Property Guid As String Implements IToolBoxWood.Guid
            Get
                Return "{3309C8EF-E16D-45DF-8E26-C81E8D7A29B0}"
            End Get
        End Property

        Public ReadOnly Property IconRessourceName As String Implements IToolBoxWood.IconRessourceName
            Get
                Return "CutListFolderRenamer.svg"
            End Get
        End Property

        Public ReadOnly Property Order As Integer Implements IToolBoxWood.Order
            Get
                Return 4
            End Get
        End Property

        Public Sub LoadSettingsXml(xml As String) Implements IToolBoxWood.LoadSettingsXml
            ' An empty or missing string keeps the current settings, which at start are the
            ' standard ones with the single name PNummer.
            If Not String.IsNullOrEmpty(xml) Then
                Dim reader As New StringReader(xml)
                Dim serializer As New XmlSerializer(_settings.GetType())
                ' XmlSerializer builds the object through the parameterless constructor and then
                ' applies the stored values, so the default PNummer entry is not added on this
                ' path.
                _settings = DirectCast(serializer.Deserialize(reader), CutListFolderRenamerSettings)
                reader.Close()
            End If
        End Sub

        Public Function SaveSettingsXml() As String Implements IToolBoxWood.SaveSettingsXml
            Dim writer As New StringWriter
            Dim serializer As New XmlSerializer(_settings.GetType())
            serializer.Serialize(writer, _settings)
            writer.Close()
            Return writer.ToString()
        End Function

        Public Sub Run(context As IContext) Implements IToolBoxWood.Run
            Process(context)
        End Sub

        Private Sub Process(context As IContext)
            Try
                Dim swModel As ModelDoc2 = DirectCast(context.SwApp.ActiveDoc, ModelDoc2)
                Dim PropName As String = String.Empty
                Dim fm As IFeatureManager = swModel.FeatureManager
                Dim feat As ITreeControlItem = fm.GetFeatureTreeRootItem2(CInt(swFeatureMgrPane_e.swFeatMgrPaneTop)).GetFirstChild

                ' Configuration-specific properties are asked first; the document-wide manager,
                ' opened with the empty configuration name, is the fallback used in
                ' GetCustomProperty.
                Dim customPropMgrCon As CustomPropertyManager = TryCast(swModel.GetActiveConfiguration(), Configuration).CustomPropertyManager
                Dim customPropMgrGen As CustomPropertyManager = swModel.Extension.CustomPropertyManager("")

                ' Every value is followed by the separator, so the prefix keeps a trailing one:
                ' names PNummer and Typ with values 4711 and A and separator "_" give "4711_A_".
                ' With no names the prefix stays empty.
                If _settings.PropertyNames IsNot Nothing Then
                    For Each prop As CustomProperty In _settings.PropertyNames.ToList
                        Dim value As String = GetCustomProperty(customPropMgrGen, customPropMgrCon, prop.Name)
                        PropName &= value & _settings.PropertySeperator
                    Next
                End If

                Dim swPartDoc As PartDoc = DirectCast(swModel, PartDoc)
                Dim dicBodies = New Dictionary(Of String, Body2)
                ' Bodies are keyed by name so the tree texts under each folder can be matched
                ' below. A duplicate body name makes Add throw, and a Nothing result makes UBound
                ' throw; both end in the error message from the Catch.
                Dim swBodies As Object = swPartDoc.GetBodies2(CInt(swBodyType_e.swAllBodies), False)
                For i As Integer = 0 To UBound(swBodies)
                    Dim swBody As Body2 = DirectCast(swBodies(i), Body2)
                    dicBodies.Add(swBody.Name, swBody)
                Next

                Dim CutListFolders As New List(Of CutlistFolder)
                While Not feat Is Nothing
                    Dim swFeat As Feature = DirectCast(feat.Object, Feature)
                    ' The top-level walk stops at the first reference plane, so only items above
                    ' it are searched for cut-list folders.
                    If swFeat IsNot Nothing AndAlso swFeat.GetTypeName2() = "RefPlane" Then
                        Exit While
                    End If
                    Dim pfeat = feat.GetFirstChild
                    While Not pfeat Is Nothing
                        swFeat = DirectCast(pfeat.Object, Feature)
                        ' Folders marked as excluded from the cut list are skipped and keep their
                        ' names.
                        If swFeat IsNot Nothing AndAlso swFeat.GetTypeName2() = "CutListFolder" AndAlso swFeat.ExcludeFromCutList = False Then
                            Dim lstBodies As New List(Of Body2)
                            Dim prefeat = pfeat.GetFirstChild
                            While Not prefeat Is Nothing
                                ' Child items whose text is not the name of a body in the part are
                                ' ignored, so a folder can end up with an empty body list.
                                If dicBodies.ContainsKey(prefeat.Text) Then
                                    lstBodies.Add(dicBodies(prefeat.Text))
                                End If
                                prefeat = prefeat.GetNext
                            End While
                            CutListFolders.Add(New CutlistFolder(DirectCast(swFeat, Feature), lstBodies, PropName, _settings))
                        End If
                        pfeat = pfeat.GetNext
                    End While
                    feat = feat.GetNext
                End While

                Dim listItem As CutlistFolder
                ' Every folder goes through RenameToTmpName before the numbering loop starts, so
                ' no folder gets its final name while another still carries its name from before
                ' this run.
                For Each listItem In CutListFolders
                    listItem.RenameToTmpName()
                Next

                ' Numbering starts at 1 and skips every index whose resulting feature name is
                ' already in use. For example, if the names for 1 and 2 are taken, the first
                ' folder gets 3 and the next folder tries 4.
                Dim count As Integer = 1

                For Each listItem In CutListFolders
                    listItem.Index = count
                    While fm.IsNameUsed(swNameType_e.swFeatureName, listItem.NewFeatureName)
                        count += 1
                        listItem.Index = count
                    End While

                    listItem.Rename()

                    count += 1
                Next

            Catch ex As Exception
                context.IoService.SendMessage($"Es ist eine Fehler bei {Name} aufgetreten: {ex.Message}", Name, MessageReaction.Ok, MessageType.Error)
            Finally
                ' Raised in Finally, so listeners learn that the run ended after success and after
                ' a caught error alike.
                RaiseEvent RunEnd(Me, New EventArgs)
            End Try
        End Sub

        Private Function GetCustomProperty(swCustPropMgr As CustomPropertyManager, swCustPropMgrConf As CustomPropertyManager, name As String) As String
            Dim val As String = String.Empty
            Dim resVal As String = String.Empty
            Dim wasResolved As Boolean

            ' The configuration's resolved value wins. Only when it is empty is the document-level
            ' manager asked, and its resolved value is returned as it is, even if that is also
            ' empty.
            swCustPropMgrConf.Get5(name, False, val, resVal, wasResolved)

            If String.IsNullOrEmpty(resVal) Then
                swCustPropMgr.Get5(name, False, val, resVal, wasResolved)
            End If
            Return resVal
        End Function

    End Class
End Namespace
