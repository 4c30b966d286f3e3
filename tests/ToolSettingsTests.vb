Imports ToolBox.Wood.CreatePlates
Imports ToolBox.Wood.CutListFolderRenamer
Imports Xunit

''' <summary>Each tool's settings as XML, through the AddinItems the add-in loads.</summary>
Public Class ToolSettingsTests

    ''' <summary>
    ''' Each tool's XML is loaded into the matching fresh item by Guid and must save back to the
    ''' same string. The renamer's names come back as the default PNummer followed by the added
    ''' Material, so the default entry is kept once alongside the added one.
    ''' </summary>
    <Fact>
    Public Sub SaveThenLoad_GivesBackWhatWasSaved()
        Dim tools = Host.LoadTools()
        Dim plates = DirectCast(tools.Single(Function(t) t.Name = "Autoplatte").Settings, CreatePlatesSettings)
        plates.Offset = -0.012
        plates.FlipDirectionOfDischarge = False
        Dim renamer = DirectCast(tools.Single(Function(t) t.Name = "Zuschnittslistenordner umbenennen").Settings, CutListFolderRenamerSettings)
        renamer.PropertyNames.Add(New CustomProperty With {.Name = "Material"})
        renamer.FirstIndex = 7
        renamer.CutListFolderPropertyName = "Teil"

        Dim fresh = Host.LoadTools()
        For Each tool In tools
            Dim xml = tool.SaveXmlSettings()
            Dim other = fresh.Single(Function(t) t.Guid = tool.Guid)
            other.LoadXmlSettings(xml)
            Assert.Equal(xml, other.SaveXmlSettings())
        Next
        Dim platesAgain = DirectCast(fresh.Single(Function(t) t.Name = "Autoplatte").Settings, CreatePlatesSettings)
        Assert.Equal((-0.012, False), (platesAgain.Offset, platesAgain.FlipDirectionOfDischarge))
        Dim renamerAgain = DirectCast(fresh.Single(Function(t) t.Name = "Zuschnittslistenordner umbenennen").Settings, CutListFolderRenamerSettings)
        Assert.Equal({"PNummer", "Material"}, renamerAgain.PropertyNames.Select(Function(p) p.Name))
        Assert.Equal((7, "Teil"), (renamerAgain.FirstIndex, renamerAgain.CutListFolderPropertyName))
    End Sub

    ''' <summary>
    ''' With empty XML, the renamer and "Stoß" keep the very same settings object. Every other tool
    ''' gets a new object of the same type, which means fresh settings replace the old ones.
    ''' </summary>
    <Fact>
    Public Sub EmptyXml_RenamerAndButtJointKeepTheirSettingsOthersGetDefaults()
        Dim keeps = {"Zuschnittslistenordner umbenennen", "Stoß"}
        For Each tool In Host.LoadTools()
            Dim before = tool.Settings
            tool.LoadXmlSettings(String.Empty)
            If keeps.Contains(tool.Name) Then
                Assert.Same(before, tool.Settings)
            Else
                Assert.NotSame(before, tool.Settings)
                Assert.Equal(before.GetType(), tool.Settings.GetType())
            End If
        Next
    End Sub

    ''' <summary>
    ''' FirstIndex 0 and Digits -3 are both raised to 1. An empty element and a self-closing element
    ''' both count as no property name, so both names go back to "Zuschnittselement" and
    ''' "LfdNummer".
    ''' </summary>
    <Fact>
    Public Sub RenamerSettings_IndexAndDigitsAtLeastOneEmptyPropertyNamesBackToDefaults()
        Dim renamer = Host.LoadTools().Single(Function(t) t.Name = "Zuschnittslistenordner umbenennen")
        renamer.LoadXmlSettings("<CutListFolderRenamerSettings><CutListFolderPropertyName></CutListFolderPropertyName>" &
                                "<CutListFolderPropertyIndex /><FirstIndex>0</FirstIndex><Digits>-3</Digits></CutListFolderRenamerSettings>")
        Dim settings = DirectCast(renamer.Settings, CutListFolderRenamerSettings)
        Assert.Equal((1, 1), (settings.FirstIndex, settings.Digits))
        Assert.Equal(("Zuschnittselement", "LfdNummer"), (settings.CutListFolderPropertyName, settings.CutListFolderPropertyIndex))
    End Sub

End Class
