Imports SolidWorks.Interop.swconst
Imports Xunit

Public Class ConnectTests

    <Fact>
    Public Sub Connect_BuildsCommandGroupWithEveryToolInOrderAndTabsByDocumentType()
        Using host As New Host()
            Dim tools As New List(Of AddinItem)
            host.Addin.LoadAddins(tools)
            Assert.Equal(8, tools.Count)

            ' One item a tool in Order, each with its own user id and its own callbacks.
            Dim items = host.Group.Items
            Assert.Equal(tools.OrderBy(Function(t) t.Order).Select(Function(t) t.Name), items.Take(tools.Count).Select(Function(i) i.Name))
            For Each tool In tools
                Dim item = items.Single(Function(i) i.Name = tool.Name)
                Assert.Equal($"RunAddin({tool.Guid})", item.CallbackFunction)
                Assert.Equal($"EnableMenuAddin({tool.Guid})", item.EnableMethod)
                Assert.InRange(item.UserID, 100, 99999)
            Next
            Assert.Equal(tools.Count, items.Take(tools.Count).Select(Function(i) i.UserID).Distinct().Count())

            ' Settings, help and about follow as menu entries.
            Assert.Equal({"ShowSettings", "ShowHelp", "ShowAboutBox"}, items.Skip(tools.Count).Select(Function(i) i.CallbackFunction))
            Assert.True(host.Group.IsActive)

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

End Class
