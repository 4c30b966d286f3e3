' Renames the active part's cut-list folders in two passes. Run hands off to Process, which builds
' a prefix from the custom properties listed in the settings and maps every body by name. It then
' walks the top feature-tree pane up to the first reference plane and wraps each included cut-list
' folder, with its bodies, in a CutlistFolder. RenameToTmpName runs on every folder before any
' Rename, and each folder gets a rising index that skips names already used. Settings round-trip
' as XML, errors become a critical message, and RunEnd is raised on every exit.
Imports System.IO
Imports System.Xml.Serialization
Imports SOLROTIA.FrameWork.MVVM
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Namespace CutListFolderRenamer

    Public Class CutListFolderRenamer
        Implements IToolBoxWood

        ''' <summary>
        ''' Built with the Boolean constructor so a fresh tool starts with the default property
        ''' entry. LoadSettingsXml replaces this whole object rather than updating it.
        ''' </summary>
        Private _settings As New Global.ToolBox.Wood.CutListFolderRenamer.CutListFolderRenamerSettings(True)

        Public Event RunEnd As IToolBoxWood.RunEndEventHandler Implements IToolBoxWood.RunEnd

        Public ReadOnly Property Settings As ISettings Implements IToolBoxWood.Settings
            Get
                Return _settings
            End Get
        End Property

        Public ReadOnly Property SettingsControl As ISettingsControl Implements IToolBoxWood.SettingsControl
            Get
                ' Each read creates a new control bound to whatever _settings is at that moment,
                ' so a control created before LoadSettingsXml stays bound to the replaced
                ' instance.
                Return New CutListFolderRenamerSettingsControl With {.DataContext = _settings}
            End Get
        End Property

        Public ReadOnly Property DocumentsEnabled As IToolBoxWood.Document Implements IToolBoxWood.DocumentsEnabled
            Get
                ' Only part documents are offered, which Process relies on when it casts the
                ' active document to PartDoc.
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
                Return "Benennt alle Zuschnittslistenordner und deren Körper um. Legen Sie den Syntax in den ""SOLROTIA ToolBox Wood"" Einstellungen fest."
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
            ' A null or empty string keeps the current settings, so the constructor defaults
            ' survive.
            If Not String.IsNullOrEmpty(xml) Then
                Dim reader As New StringReader(xml)
                Dim serializer As New XmlSerializer(_settings.[GetType]())
                ' XmlSerializer builds the object through the parameterless constructor, so the
                ' default property entry appears only if the XML contains it.
                _settings = CType(serializer.Deserialize(reader), Global.ToolBox.Wood.CutListFolderRenamer.CutListFolderRenamerSettings)
                reader.Close()
            End If
        End Sub

        Public Function SaveSettingsXml() As String Implements IToolBoxWood.SaveSettingsXml
            Dim writer As New StringWriter()
            Dim serializer As New XmlSerializer(_settings.[GetType]())
            serializer.Serialize(writer, _settings)
            writer.Close()
            ' StringWriter still returns its accumulated text after Close, so reading it
            ' afterwards is fine.
            Return writer.ToString()
        End Function


        Public Sub Run(context As IContext) Implements IToolBoxWood.Run
            Process(context)
        End Sub

        Private Sub Process(context As IContext)

            Try
                ' With no open document this is Nothing and the next member access throws, which
                ' ends in the Catch below.
                Dim swModel = CType(context.SwApp.ActiveDoc, ModelDoc2)
                Dim paraName As String
                Dim paraIndex As String = String.Empty

                Dim swFeatMgr As IFeatureManager = swModel.FeatureManager
                Dim ftFeature As ITreeControlItem
                Dim ftSubfeature As ITreeControlItem
                Dim swFeat As IFeature
                ' Starts at the first top-level item, and the outer loop then walks its siblings
                ' with GetNext.
                ftFeature = swFeatMgr.GetFeatureTreeRootItem2(CInt(swFeatureMgrPane_e.swFeatMgrPaneTop)).GetFirstChild()

                Dim swCustomPropertyManagerCon As CustomPropertyManager = TryCast(swModel.GetActiveConfiguration(), Configuration).CustomPropertyManager
                ' An empty configuration name selects the document-level properties, used as the
                ' fallback in GetCustomProperty.
                Dim swCustomPropertyManagerGen As CustomPropertyManager = swModel.Extension.CustomPropertyManager("")

                ' Every value is followed by the separator, including the last one. For example,
                ' properties PNummer=P1 and Typ=A with separator "-" give "P1-A-". A missing
                ' property adds only the separator.
                If _settings.PropertyNames IsNot Nothing Then
                    For Each propertyItem As Global.ToolBox.Wood.CutListFolderRenamer.CustomProperty In _settings.PropertyNames.ToList
                        paraName = GetCustomProperty(swCustomPropertyManagerGen, swCustomPropertyManagerCon, propertyItem.Name)
                        paraIndex = paraIndex & paraName & _settings.PropertySeperator
                    Next
                End If


                Dim swPart As PartDoc = CType(swModel, PartDoc)

                ' Keyed by body name. A second body with the same name makes Add throw and aborts
                ' the whole run.
                Dim dicBodies As New Dictionary(Of String, Body2)
                ' False includes hidden bodies, so folders can find all their bodies by name.
                Dim vBodies = swPart.GetBodies2(CInt(swBodyType_e.swAllBodies), False)

                For i As Integer = 0 To UBound(vBodies)
                    Dim swBody = CType(vBodies(i), Body2)
                    dicBodies.Add(swBody.Name, swBody)
                Next


                Dim cutListFolders As New List(Of Global.ToolBox.Wood.CutListFolderRenamer.CutlistFolder)

                ' Scanning stops at the first reference plane, so only folders under top-level
                ' items above it are found.
                While ftFeature IsNot Nothing
                    swFeat = ftFeature.Object

                    If swFeat IsNot Nothing Then
                        If swFeat.GetTypeName2() = "RefPlane" Then
                            Exit While
                        End If
                    End If

                    ' Only direct children of each top-level item are checked, not deeper levels.
                    ftSubfeature = ftFeature.GetFirstChild()

                    While ftSubfeature IsNot Nothing
                        swFeat = ftSubfeature.Object

                        If swFeat IsNot Nothing Then

                            If swFeat.GetTypeName2() = "CutListFolder" Then
                                ' Excluded folders are neither collected nor renamed, so they take
                                ' no index.
                                If Not swFeat.ExcludeFromCutList Then
                                    Dim bodies As New List(Of Body2)
                                    Dim ftBodyFolder As TreeControlItem = ftSubfeature.GetFirstChild()
                                    While ftBodyFolder IsNot Nothing
                                        ' Body items are matched by their tree text against body
                                        ' names. Items with no matching name are skipped silently.
                                        If dicBodies.ContainsKey(ftBodyFolder.Text) Then
                                            bodies.Add(dicBodies(ftBodyFolder.Text))
                                        End If
                                        ftBodyFolder = ftBodyFolder.GetNext
                                    End While

                                    ' Every folder gets the same prefix and the same settings
                                    ' object.
                                    cutListFolders.Add(New Global.ToolBox.Wood.CutListFolderRenamer.CutlistFolder(CType(swFeat, Feature), bodies, paraIndex, _settings))

                                End If
                            End If

                        End If
                        ftSubfeature = ftSubfeature.GetNext()
                    End While
                    ftFeature = ftFeature.GetNext()
                End While

                ' All folders get temporary names before any final rename. A final name that
                ' another folder still holds would then already be freed.
                For Each cutlistfolder In cutListFolders
                    cutlistfolder.RenameToTmpName()
                Next

                ' Numbering starts at 1 here. For example, with three folders and the name for
                ' index 2 already taken, they get 1, 3 and 4. A skipped number is never reused.
                Dim iterator As Integer = 1
                For Each cutlistfolder In cutListFolders
                    cutlistfolder.Index = iterator

                    ' The check runs against the live model, so names held by other features force
                    ' the skip.
                    While swFeatMgr.IsNameUsed(CInt(swNameType_e.swFeatureName), cutlistfolder.NewFeatureName)
                        iterator += 1
                        cutlistfolder.Index = iterator
                    End While
                    cutlistfolder.Rename()
                    iterator += 1
                Next

            Catch swException As Exception

                context.IoService.SendMessage(String.Format("Es ist eine Fehler bei {0} aufgetreten: {1}", Name,
                                                            swException.Message),
                                              Name,
                                              FrameWork.MVVM.IOService.MessageReaction.OnlyOK,
                                              FrameWork.MVVM.IOService.MessageType.CriticalError)
            Finally
                ' Raised in Finally, so callers are told the run ended on both success and error.
                RaiseEvent RunEnd(Me, New EventArgs())
            End Try
        End Sub


        Private Function GetCustomProperty(swCustPropMgr As CustomPropertyManager, swCustPropMgrConf As CustomPropertyManager, name As String) As String

            Dim propertyValue As String = String.Empty
            Dim resolvedValue As String = String.Empty
            Dim wasResolved As Boolean

            ' A non-empty configuration value wins, and the document-level value is read only
            ' otherwise. The resolved value is returned. The result is empty if neither manager
            ' has the property.
            swCustPropMgrConf.Get5(name, False, propertyValue, resolvedValue, wasResolved)
            If String.IsNullOrEmpty(resolvedValue) Then
                swCustPropMgr.Get5(name, False, propertyValue, resolvedValue, wasResolved)
            End If


            Return resolvedValue
        End Function

    End Class
End Namespace
