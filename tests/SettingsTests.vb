Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports ToolBox.Wood.CreatePlates
Imports ToolBox.Wood.CutListFolderRenamer
Imports Xunit

''' <summary>The settings file: save and load, the old folder, the old single-tool layout, saves after a run.</summary>
Public Class SettingsTests

    ''' <summary>
    ''' The file is deleted first and again in Finally, because every test uses the same settings
    ''' file. The offset is changed after LoadSettings, and Save still writes it. Loading into
    ''' freshly loaded tools must bring back every tool's Guid, the UserId, and the offset.
    ''' </summary>
    <Fact>
    Public Sub SaveAndLoad_EachToolsXmlUnderItsGuidWithItsUserId()
        Host.DeleteSettings()
        Try
            Dim tools = Host.LoadTools()
            Dim plates = tools.Single(Function(t) t.Name = "Autoplatte")
            plates.UserId = 123
            Dim globalSettings = Settings.LoadSettings(tools)
            DirectCast(plates.Settings, CreatePlatesSettings).Offset = 0.05
            globalSettings.Save()

            Dim again = Host.LoadTools()
            Dim loaded = Settings.LoadSettings(again)
            Assert.Equal(tools.Select(Function(t) t.Guid).OrderBy(Function(g) g), loaded.SettingsAddins.Select(Function(a) a.Guid).OrderBy(Function(g) g))
            Assert.Equal(123, loaded.SettingsAddins.Single(Function(a) a.Guid = plates.Guid).UserId)
            Assert.Equal(0.05, DirectCast(again.Single(Function(t) t.Guid = plates.Guid).Settings, CreatePlatesSettings).Offset)
        Finally
            Host.DeleteSettings()
        End Try
    End Sub

    ''' <summary>
    ''' Reading Settings.File is expected to move a settings file from the old folder under common
    ''' application data to the new place. The contents stay the same and the old file is gone.
    ''' </summary>
    <Fact>
    Public Sub File_MovesTheOldFolderToTheNewPlace()
        Dim root = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        Dim oldDir = IO.Path.Combine(root, "SOLROTIA Software", "ToolBox Wood")
        Host.DeleteSettings()
        IO.Directory.CreateDirectory(oldDir)
        IO.File.WriteAllText(IO.Path.Combine(oldDir, "Settings.xml"), "<Settings />")
        Try
            Assert.Equal("<Settings />", IO.File.ReadAllText(Settings.File))
            Assert.False(IO.File.Exists(IO.Path.Combine(oldDir, "Settings.xml")))
        Finally
            If IO.Directory.Exists(oldDir) Then IO.Directory.Delete(oldDir, True)
            Host.DeleteSettings()
        End Try
    End Sub

    ''' <summary>
    ''' In this old layout the renamer's fields sit directly under the root element, with no
    ''' per-tool entries. Loading therefore gives an empty SettingsAddins list, and the values land
    ''' in the settings of the tool with this GUID.
    ''' </summary>
    <Fact>
    Public Sub Load_OldSingleToolLayoutGoesToTheCutListFolderRenamer()
        Host.DeleteSettings()
        IO.File.WriteAllText(Settings.File,
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf &
            "<Settings xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" xmlns:xsd=""http://www.w3.org/2001/XMLSchema"">" &
            "<PropertyNames><CustomProperty><Name>Artikel</Name></CustomProperty></PropertyNames>" &
            "<PropertySeperator>_</PropertySeperator><FirstIndex>3</FirstIndex><Digits>2</Digits></Settings>")
        Try
            Dim tools = Host.LoadTools()
            Dim loaded = Settings.LoadSettings(tools)
            Assert.Empty(loaded.SettingsAddins)
            Dim renamer = DirectCast(tools.Single(Function(t) t.Guid = "{3309C8EF-E16D-45DF-8E26-C81E8D7A29B0}").Settings, CutListFolderRenamerSettings)
            Assert.Equal("Artikel", renamer.PropertyNames.Single().Name)
            Assert.Equal("_", renamer.PropertySeperator)
            Assert.Equal(3, renamer.FirstIndex)
            Assert.Equal(2, renamer.Digits)
        Finally
            Host.DeleteSettings()
        End Try
    End Sub

    ''' <summary>
    ''' The file's write time is set to a fixed past value, so any save shows up as a changed
    ''' timestamp. Closing the page with Cancel must leave the time as it was. Closing it with OK
    ''' after changing the offset must write the file, and a reload then reads 0.05.
    ''' </summary>
    <Fact>
    Public Sub Run_SavesTheSettingsOnlyWhenTheToolChangedOne()
        Using host As New Host(swDocumentTypes_e.swDocASSEMBLY)
            Dim assembly = DirectCast(host.SwApp.ActiveDoc, AssemblyDoc)
            Dim part = New PartDoc(host.SwApp, "Brett.SLDPRT")
            Dim face = part.AddBody("Brett", {0, 0, 0}, {0.5, 0.3, 0.02}).BoxFace(2, True)
            face.Component = assembly.AddComponent(part)

            Dim tools = Host.LoadTools()
            Settings.LoadSettings(tools)
            Dim plates = tools.Single(Function(t) t.Name = "Autoplatte")
            Dim context As New Context(host.SwApp, New IoService(host.SwApp))
            Dim stamp As New DateTime(2001, 1, 1)

            ' Cancel changes no setting: nothing is written.
            IO.File.SetLastWriteTimeUtc(Settings.File, stamp)
            plates.Run(context)
            host.SwApp.Pages.Last().Close(okay:=False)
            Assert.Equal(stamp, IO.File.GetLastWriteTimeUtc(Settings.File))

            ' OK with another offset changes it: the settings are saved after the run.
            face.Select4(False, Nothing)
            plates.Run(context)
            Dim page = host.SwApp.Pages.Last()
            ' Control 11 of the tool's page is cast to a number box, and the test sets it to the
            ' new offset before OK.
            DirectCast(page.Control(11), PropertyManagerPageNumberbox).Value = 0.05
            page.Close(okay:=True)
            Assert.NotEqual(stamp, IO.File.GetLastWriteTimeUtc(Settings.File))
            Dim again = Host.LoadTools()
            Settings.LoadSettings(again)
            Assert.Equal(0.05, DirectCast(again.Single(Function(t) t.Name = "Autoplatte").Settings, CreatePlatesSettings).Offset)
        End Using
    End Sub

End Class
