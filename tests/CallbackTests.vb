Imports SolidWorks.Interop.swconst
Imports Xunit

''' <summary>Enable state, run, help and about, called by the strings the add-in gave the host.</summary>
Public Class CallbackTests

    <Fact>
    Public Sub Enable_ByActiveDocumentTypeAndDocumentsEnabled()
        For Each pair In {(swDocumentTypes_e.swDocPART, IToolBoxWood.Document.Part),
                          (swDocumentTypes_e.swDocASSEMBLY, IToolBoxWood.Document.Assembly),
                          (swDocumentTypes_e.swDocDRAWING, IToolBoxWood.Document.Drawing),
                          (swDocumentTypes_e.swDocNONE, IToolBoxWood.Document.None)}
            Using host As New Host(pair.Item1)
                Dim tools As New List(Of AddinItem)
                host.Addin.LoadAddins(tools)
                For Each tool In tools
                    Dim item = host.Group.Items.Single(Function(i) i.Name = tool.Name)
                    Dim expected = If((tool.DocumentsEnabled And pair.Item2) <> 0, 1, 0)
                    Assert.Equal(expected, CInt(host.CallBack(item.EnableMethod)))
                Next
                Assert.Equal(If(pair.Item1 = swDocumentTypes_e.swDocPART, 1, 0), host.Addin.EnableMenuEntryPart())
                Assert.Equal(If(pair.Item1 = swDocumentTypes_e.swDocASSEMBLY, 1, 0), host.Addin.EnableMenuEntryAssembly())
                Assert.Equal(1, CInt(host.CallBack("EnableMenuEntry")))
            End Using
        Next
    End Sub

    <Fact>
    Public Sub RunAddin_LicenceRefusesSoAboutBoxShowsAndNoToolRuns()
        Using host As New Host(swDocumentTypes_e.swDocASSEMBLY)
            Dim output = CaptureConsole(Sub() host.CallBack(host.Group.Items(0).CallbackFunction))
            Assert.Contains("[About]", output)
            Assert.Empty(host.SwApp.Pages)
        End Using
    End Sub

    <Fact>
    Public Sub About_ShowsTheBoxAndSavesNoSerialTheLicenceRefused()
        Using host As New Host()
            IO.File.SetLastWriteTimeUtc(Settings.File, New DateTime(2001, 1, 1))
            Dim output = CaptureConsole(Sub() host.CallBack("ShowAboutBox"))
            Assert.Contains("[About]", output)
            Assert.Equal(New DateTime(2001, 1, 1), IO.File.GetLastWriteTimeUtc(Settings.File))
            Assert.Equal(String.Empty, Settings.LoadSettings(New List(Of AddinItem)).License)
        End Using
    End Sub

    <Fact>
    Public Sub Help_MenuAndPageHelpOpenManualBesideTheAssembly()
        Dim manual = IO.Path.Combine(My.Application.Info.DirectoryPath, "Manual.pdf")
        Assert.StartsWith("%PDF", IO.File.ReadAllText(manual))
        Using host As New Host()
            Dim context As New Context(host.SwApp, New IoService(host.SwApp))
            ' Mono hands a document without an execute bit to no viewer: the start of the manual
            ' fails there with Access denied, which shows that it was asked for.
            Assert.Throws(Of ComponentModel.Win32Exception)(Function() host.CallBack("ShowHelp"))
            Assert.Throws(Of ComponentModel.Win32Exception)(Sub() context.ShowManual())

            ' Without the manual beside the assembly nothing is started.
            IO.File.Move(manual, manual & ".bak")
            Try
                host.CallBack("ShowHelp")
                context.ShowManual()
            Finally
                IO.File.Move(manual & ".bak", manual)
            End Try
        End Using
    End Sub

    Friend Shared Function CaptureConsole(action As Action) As String
        Dim old = Console.Out
        Dim writer As New IO.StringWriter()
        Console.SetOut(writer)
        Try
            action()
        Finally
            Console.SetOut(old)
        End Try
        Return writer.ToString()
    End Function

End Class
