Imports System.Drawing
Imports SolidWorks.Interop.swconst
Imports Xunit

Public Class ConnectTests

    <Fact>
    Public Sub Connect_BuildsCommandGroupWithEveryToolInOrderAndTabsByDocumentType()
        Using host As New Host()
            Dim tools As New List(Of AddinItem)
            host.Addin.LoadAddins(tools)
            Assert.Equal(8, tools.Count)

            ' One item a tool in Order, each with its own user id, callbacks and icon place.
            Dim items = host.Group.Items
            Dim ordered = tools.OrderBy(Function(t) t.Order).ToList()
            Assert.Equal(ordered.Select(Function(t) t.Name), items.Take(tools.Count).Select(Function(i) i.Name))
            For i = 0 To ordered.Count - 1
                Assert.Equal($"RunAddin({ordered(i).Guid})", items(i).CallbackFunction)
                Assert.Equal($"EnableMenuAddin({ordered(i).Guid})", items(i).EnableMethod)
                Assert.Equal(i + 1, items(i).ImageListIndex)
                Assert.InRange(items(i).UserID, 100, 99999)
            Next
            Assert.Equal(tools.Count, items.Take(tools.Count).Select(Function(i) i.UserID).Distinct().Count())

            ' Settings, help and about follow as menu entries; the settings icon comes first.
            Assert.Equal({"ShowSettings", "ShowHelp", "ShowAboutBox"}, items.Skip(tools.Count).Select(Function(i) i.CallbackFunction))
            Assert.Equal(0, items(tools.Count).ImageListIndex)
            Assert.True(host.Group.IsActive)

            ' The icon strips hold the settings icon and one icon a tool, side by side.
            Dim strips = DirectCast(host.Group.IconList, String())
            Assert.Equal(6, strips.Length)
            Using strip As New Bitmap(strips(1))
                Assert.Equal(New Size(32 * (tools.Count + 1), 32), strip.Size)
            End Using
            Assert.All(DirectCast(host.Group.MainIconList, String()), Sub(f) Assert.True(IO.File.Exists(f)))

            ' Each tab holds exactly the tools that are enabled for its document type.
            For Each pair In {(swDocumentTypes_e.swDocPART, IToolBoxWood.Document.Part),
                              (swDocumentTypes_e.swDocASSEMBLY, IToolBoxWood.Document.Assembly),
                              (swDocumentTypes_e.swDocDRAWING, IToolBoxWood.Document.Drawing)}
                Dim tab = host.SwApp.CommandManager.GetCommandTab(pair.Item1, "ToolBox Wood")
                Dim names = tab.Boxes.Single().CommandIDs.Select(Function(id) items(id - host.Group.CommandID(0)).Name)
                Dim expected = tools.Where(Function(t) (t.DocumentsEnabled And pair.Item2) <> 0).Select(Function(t) t.Name)
                Assert.Equal(expected.OrderBy(Function(n) n), names.OrderBy(Function(n) n))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Connect_BetaRevisionCountsAsLastBuildOfMajorBefore()
        Using host As New Host(revision:="31.0.0 Beta 2")
            Assert.Equal(11, host.Group.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub LoadAddins_FirstToolWithAGuidWins()
        Dim addin As New SwAddin()
        Dim tools As New List(Of AddinItem)
        addin.LoadAddins(tools)
        Dim first = tools.ToList()
        addin.LoadAddins(tools)
        Assert.Equal(first, tools)
    End Sub

    <Fact>
    Public Sub UserIds_StoredIdsAreKeptFreeOnesFrom100AndSavedOnlyWhenGiven()
        Const renamer As String = "{3309C8EF-E16D-45DF-8E26-C81E8D7A29B0}"
        Host.DeleteSettings()
        Dim stored As New Settings()
        stored.SettingsAddins.Add(New Settings.SettingsAddin With {.Guid = renamer, .UserId = 100})
        ' A tool that is no longer loaded keeps its id reserved.
        stored.SettingsAddins.Add(New Settings.SettingsAddin With {.Guid = "{00000000-0000-0000-0000-000000000000}", .UserId = 101})
        stored.Save()

        Using host As New Host(keepSettings:=True)
            Dim items = host.Group.Items.Take(8).ToList()
            Assert.Equal(100, items.Single(Function(i) i.CallbackFunction = $"RunAddin({renamer})").UserID)
            Assert.Equal({102, 103, 104, 105, 106, 107, 108}, items.Where(Function(i) i.UserID <> 100).Select(Function(i) i.UserID))

            ' The ids given were saved, so a second connect keeps them and writes nothing.
            Dim saved = Settings.LoadSettings(New List(Of AddinItem))
            Assert.Equal(9, saved.SettingsAddins.Count)
            IO.File.SetLastWriteTimeUtc(Settings.File, New DateTime(2001, 1, 1))
            Using again As New Host(keepSettings:=True)
                Assert.Equal(items.Select(Function(i) i.UserID), again.Group.Items.Take(8).Select(Function(i) i.UserID))
                Assert.Equal(New DateTime(2001, 1, 1), IO.File.GetLastWriteTimeUtc(Settings.File))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Disconnect_RemovesCommandGroupThenFailsToReleaseWithoutCom()
        Using host As New Host()
            Assert.ThrowsAny(Of ArgumentException)(Function() host.Addin.DisconnectFromSW())
            Assert.Empty(host.SwApp.CommandManager.Groups)
        End Using
    End Sub

End Class
