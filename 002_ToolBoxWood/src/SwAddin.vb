' Connects the ToolBox Wood add-in to SOLIDWORKS. On load it checks the host version, finds the
' tool classes in its own assembly and gives each one a stable user ID. It then builds one command
' group and one command tab each for assemblies, parts and drawings. SOLIDWORKS later calls
' RunAddin, EnableMenuAddin, ShowSettings, ShowHelp and ShowAboutBox by name, and these look up
' tools in the shared _listAddins by their Guid string. ConnectToSW creates _listAddins,
' _settings, _ioService and the license object, and every callback depends on them, so connection
' must finish before any command runs. DisconnectFromSW removes the command group and releases the
' COM references.
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst
Imports SolidWorks.Interop.swpublished
Imports System.Runtime.InteropServices
Imports Window = System.Windows.Window
Imports ToolBox.Wood.Icons
Imports System.IO
Imports System.Diagnostics
Imports SOLROTIA.FrameWork

<ComVisible(True)>
<Guid("e264d78e-aa0f-4dfa-8d3a-3f36449114b9")>
Partial Public Class SwAddin
    Implements SolidWorks.Interop.swpublished.SwAddin

    ''' <summary>
    ''' Host application received in ConnectToSW. DisconnectFromSW releases it and sets it to
    ''' Nothing, so no callback may use it after that.
    ''' </summary>
    Private WithEvents _swApp As SldWorks

    Private ReadOnly Property SwApp() As SldWorks
        Get
            Return _swApp
        End Get
    End Property

    Private _cmdMgr As ICommandManager
    Public ReadOnly Property CmdMgr() As ICommandManager
        Get
            Return _cmdMgr
        End Get
    End Property

    ''' <summary>
    ''' Cookie that SOLIDWORKS passes to ConnectToSW. It identifies this add-in to
    ''' SetAddinCallbackInfo and GetCommandManager.
    ''' </summary>
    Private _addinID As Integer

    Private _settings As Settings
    Private _ioService As IoService

    ''' <summary>
    ''' The same group ID is used to create the command group and to remove it, so both uses must
    ''' keep this value.
    ''' </summary>
    Private Const CMainCmdGroupID As Integer = 750
    ''' <summary>
    ''' User IDs reserved for the three fixed menu entries. AddCommandMgr puts them, together with
    ''' -1, into its used list, so tool commands never get them.
    ''' </summary>
    Private Const CSettingsID As Integer = 1
    Private Const CHelpID As Integer = 3
    Private Const CRegisterID As Integer = 2

    Private _lic As Common.License

    ''' <summary>
    ''' Every discovered tool, filled once by LoadAddins. AddCommandMgr later gives each entry a
    ''' UserId and a CommandId, and the callbacks find entries by Guid.
    ''' </summary>
    Private ReadOnly _listAddins As New List(Of AddinItem)

    Public Function ConnectToSW(ByVal thisSw As Object, ByVal cookie As Integer) As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.ConnectToSW
        _swApp = DirectCast(thisSw, SldWorks)
        _addinID = cookie

        ' Returning False tells SOLIDWORKS that connection failed, and nothing else is set up.
        If Not ValidSwxVersion("27.0.0", "33.999.999") Then
            Return False
        Else

            ' Registers this object as the target of callback strings such as "RunAddin(...)", so
            ' SOLIDWORKS can invoke these methods by name.
            _swApp.SetAddinCallbackInfo(0, Me, _addinID)

            _ioService = New IoService(SwApp)

            LogHelper.Init()
            LoadAddins(_listAddins)
            ' Settings are loaded after tool discovery because LoadSettings takes the tool list.
            ' They must also load before AddCommandMgr, which reads the stored user IDs from them.
            _settings = Settings.LoadSettings(_listAddins)

            _cmdMgr = _swApp.GetCommandManager(_addinID)
            AddCommandMgr()

            Dim success = True

            ' Built after settings because it checks the stored serial. An unlicensed copy still
            ' connects, but it shows the splash screen, and RunAddin later refuses to run tools.
            _lic = New Common.License("SOLROTIA ToolBox Wood 1.0", Common.License.GetKey1ForComputer(True), _settings.License)

            If Not _lic.CheckLicenseKey Then
                Common.SplashScreen.Show(App.Title, App.Description, App.Version, App.Copyright, Globalization.CultureInfo.CurrentUICulture, GetSolidWorksWindowHandle(), False)
            End If

            Return success
        End If

    End Function

    ''' <summary>
    ''' Checks that the host revision lies inside an inclusive range. With the range
    ''' 27.0.0–33.999.999 used by ConnectToSW, "30.1.0" passes, while "34.0.0" shows an error box
    ''' and returns False.
    ''' </summary>
    Private Function ValidSwxVersion(minVersion As String, maxVersion As String) As Boolean
        Dim swVersion As Version = Nothing
        If Not Version.TryParse(_swApp.RevisionNumber(), swVersion) Then
            'try for beta version
            Dim swRev = SwApp.RevisionNumber()
            ' A revision that does not parse is treated as the last build of the previous major
            ' version. For "32.0.0 beta", the first part "32" gives "31.999.999".
            swRev = (CInt(swRev.Split("."c).First()) - 1).ToString & ".999.999"
            If Not Version.TryParse(swRev, swVersion) Then
                swVersion = New Version(swRev.Replace("-", ""))
            End If
        End If

        Dim minV As New Version(minVersion)
        Dim maxV As New Version(maxVersion)


        If swVersion < minV OrElse swVersion > maxV Then
            MsgBox($"{ My.Application.Info.ProductName}: Diese SOLIDWORKS Version wird nicht unterstützt.", MsgBoxStyle.Critical, "ToolBox Wood")
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' SOLIDWORKS calls this when it unloads the add-in. Menus and tabs are removed first, while
    ''' the command manager is still valid, and only then are the COM references released.
    ''' </summary>
    Public Function DisconnectFromSW() As Boolean Implements SolidWorks.Interop.swpublished.SwAddin.DisconnectFromSW
        RemoveCommandMgr()

        System.Runtime.InteropServices.Marshal.ReleaseComObject(_cmdMgr)
        _cmdMgr = Nothing

        System.Runtime.InteropServices.Marshal.ReleaseComObject(_swApp)
        _swApp = Nothing

        'The addin _must_ call GC.Collect() here in order to retrieve all managed code pointers 
        GC.Collect()
        GC.WaitForPendingFinalizers()

        GC.Collect()
        GC.WaitForPendingFinalizers()

        Return True
    End Function

    ''' <summary>
    ''' Depends on _settings, _listAddins and _ioService from ConnectToSW. Builds the group, its
    ''' icons and its commands, then one tab per document type. The tab buttons use the command IDs
    ''' derived from the CommandId stored on each item.
    ''' </summary>
    Private Sub AddCommandMgr()
        Dim title As String = "ToolBox Wood"

        Dim tooltip As String = ""

        Dim thisAssembly As Reflection.Assembly = Reflection.Assembly.GetAssembly(Me.[GetType]())

        Dim err As Integer = 0

        ' If command group already exists, creation will fail and 
        ' CommandManager.GetGroup will return the existing group.

        Dim usedUserIds = New List(Of Integer) From {CSettingsID, CRegisterID, CHelpID, -1}

        'check existing user ids
        For Each item In _settings.SettingsAddins
            ' Each stored ID is copied back onto the tool with the matching Guid. It is also
            ' reserved even when no such tool was loaded, so the ID of a removed tool is not
            ' handed to another one.
            If item.UserId > 0 Then
                Dim addinItem = _listAddins.FirstOrDefault(Function(a) a.Guid.Equals(item.Guid))
                If addinItem IsNot Nothing Then addinItem.UserId = item.UserId
                usedUserIds.Add(item.UserId)
            End If
        Next

        'create user ids and save settings
        Dim changed = False
        For Each newItem In _listAddins.Where(Function(a) a.UserId = 0)
            ' A new tool gets the lowest free ID from 100 upward. With stored IDs 100 and 102, the
            ' first new tool gets 101 and the next gets 103. The IDs are then saved, so each tool
            ' keeps its ID across sessions.
            For i = 100 To 99999
                If Not usedUserIds.Contains(i) Then
                    newItem.UserId = i
                    usedUserIds.Add(i)
                    changed = True
                    Exit For
                End If
            Next
        Next
        If changed Then _settings.Save()

        Dim fFirstTime = True

        'create command group
        Dim cmdGroup As ICommandGroup
        ' Passing True for fFirstTime asks for the group to be built fresh, ignoring any earlier
        ' layout SOLIDWORKS stored for this group ID.
        cmdGroup = _cmdMgr.CreateCommandGroup2(CMainCmdGroupID,
                                               title,
                                               tooltip,
                                               tooltip,
                                               -1,
                                               fFirstTime,
                                               err)

        If cmdGroup Is Nothing Or thisAssembly Is Nothing Then

            Throw New NullReferenceException()
        End If

        'Icons
        Dim iconFactory = New Icons.IconFactory(_ioService)

        ' The settings icon is registered first under the key "Settings", followed by one icon per
        ' tool keyed by its Guid. GetIndex later maps these keys to positions in the generated
        ' icon strips.
        Dim iconlist As New List(Of IconSolrotia) From {
                New IconSolrotia(Reflection.Assembly.GetAssembly(GetType(Icons.IconFactory)), "Settings_16x.svg", "Settings")
        }

        For Each item In _listAddins
            iconlist.Add(New IconSolrotia(item.AssemblyAddin, item.IconRessourceName, item.Guid))
        Next
        iconFactory.GenerateList(iconlist)

        ' Six icon sizes, from 20 to 128 pixels, so SOLIDWORKS can choose the one that matches the
        ' display scaling.
        cmdGroup.IconList = {
                iconFactory.Px20IconList,
                iconFactory.Px32IconList,
                iconFactory.Px40IconList,
                iconFactory.Px64IconList,
                iconFactory.Px96IconList,
                iconFactory.Px128IconList
            }

        cmdGroup.MainIconList = {
                    iconFactory.MainIcon20Px,
                    iconFactory.MainIcon32Px,
                    iconFactory.MainIcon40Px,
                    iconFactory.MainIcon64Px,
                    iconFactory.MainIcon96Px,
                    iconFactory.MainIcon128Px
            }

        ' Tool commands appear in both the menu and the toolbar, while the three fixed entries
        ' below are menu-only.
        Dim docType = CInt(swCommandItemType_e.swMenuItem Or swCommandItemType_e.swToolbarItem)

        'Add commands to group
        For Each item In _listAddins
            ' The callback strings embed the tool's Guid, so a single RunAddin and a single
            ' EnableMenuAddin serve every tool. The returned index is stored in CommandId, and
            ' cmdGroup.CommandID turns it into a real command ID for the tabs.
            item.CommandId = cmdGroup.AddCommandItem2(item.Name,
                                                     -1,
                                                     item.Hint,
                                                     item.ToolTip,
                        iconFactory.GetIndex(item.Guid),
                        $"RunAddin({item.Guid})",
                        $"EnableMenuAddin({item.Guid})",
                        CInt(item.UserId),
                        docType)
        Next

        cmdGroup.AddSpacer2(-1, docType)

        cmdGroup.AddCommandItem2("Einstellungen", -1, "Einstellungen", "Einstellungen anzeigen", iconFactory.GetIndex("Settings"), "ShowSettings", "EnableMenuEntry", CSettingsID, CInt(swCommandItemType_e.swMenuItem))
        cmdGroup.AddCommandItem2("Hilfe", -1, "Hilfe", "Hilfe anzeigen", -1, "ShowHelp", "EnableMenuEntry", CHelpID, CInt(swCommandItemType_e.swMenuItem))
        cmdGroup.AddCommandItem2("Info / Registrieren", -1, "Info / Registrieren", "Info / Registrieren", -1, "ShowAboutBox", "EnableMenuEntry", CRegisterID, CInt(swCommandItemType_e.swMenuItem))

        cmdGroup.HasToolbar = True
        cmdGroup.HasMenu = True
        ' Activate must run after all items are added, because the tab code below depends on the
        ' command IDs it makes available.
        cmdGroup.Activate()


        Dim fNoData = False

        ' Create the command tabs

        Dim iDocType = CInt(swDocumentTypes_e.swDocASSEMBLY)
        Dim bResult As Boolean = True

        ' If the command tabs exists and it is being asked to refresh, release it first.
        Dim oCmdTab As CommandTab
        oCmdTab = _cmdMgr.GetCommandTab(iDocType, title)

        If Not (oCmdTab Is Nothing) Then
            ' fNoData is always False here, so an existing tab is always removed and rebuilt to
            ' match the current tool list.
            If Not fNoData OrElse fFirstTime Then
                _cmdMgr.RemoveCommandTab(oCmdTab)
                oCmdTab = Nothing
            End If
        End If

        If (oCmdTab Is Nothing) Then
            oCmdTab = _cmdMgr.AddCommandTab(iDocType, title)

            Dim oCommandTabBox As CommandTabBox = oCmdTab.AddCommandTabBox()
            Dim cmdIDs = New List(Of Integer)()
            Dim tbTypes = New List(Of Integer)()

            ' Only tools whose DocumentsEnabled flags include Assembly get a button on the
            ' assembly tab. The part and drawing tabs below repeat this with their own flag.
            For Each item In _listAddins.Where(Function(a) (a.DocumentsEnabled And IToolBoxWood.Document.Assembly) > 0)
                cmdIDs.Add(cmdGroup.CommandID(item.CommandId))
                tbTypes.Add(2)
            Next

            bResult = oCommandTabBox.AddCommands(cmdIDs.ToArray(), tbTypes.ToArray())
        End If

        ' Create the command tabs
        iDocType = CInt(swDocumentTypes_e.swDocPART)
        bResult = True

        ' If the command tabs exists and it is being asked to refresh, release it first.
        Dim oCmdTab2 As CommandTab
        oCmdTab2 = _cmdMgr.GetCommandTab(iDocType, title)

        If Not (oCmdTab2 Is Nothing) Then
            If Not fNoData OrElse fFirstTime Then
                _cmdMgr.RemoveCommandTab(oCmdTab2)
                oCmdTab2 = Nothing
            End If
        End If

        If (oCmdTab2 Is Nothing) Then
            oCmdTab2 = _cmdMgr.AddCommandTab(iDocType, title)

            Dim oCommandTabBox2 As CommandTabBox = oCmdTab2.AddCommandTabBox()
            Dim cmdIDs = New List(Of Integer)()
            Dim tbTypes = New List(Of Integer)()
            For Each item In _listAddins.Where(Function(a) (a.DocumentsEnabled And IToolBoxWood.Document.Part) > 0)
                cmdIDs.Add(cmdGroup.CommandID(item.CommandId))
                tbTypes.Add(2)
            Next

            bResult = oCommandTabBox2.AddCommands(cmdIDs.ToArray(), tbTypes.ToArray())
        End If

        ' Create the command tabs
        iDocType = CInt(swDocumentTypes_e.swDocDRAWING)
        bResult = True

        ' If the command tabs exists and it is being asked to refresh, release it first.
        Dim oCmdTab3 As CommandTab
        oCmdTab3 = _cmdMgr.GetCommandTab(iDocType, title)

        If Not (oCmdTab3 Is Nothing) Then
            If Not fNoData OrElse fFirstTime Then
                _cmdMgr.RemoveCommandTab(oCmdTab3)
                oCmdTab3 = Nothing
            End If
        End If

        If (oCmdTab3 Is Nothing) Then
            oCmdTab3 = _cmdMgr.AddCommandTab(iDocType, title)

            Dim oCommandTabBox3 As CommandTabBox = oCmdTab3.AddCommandTabBox()
            Dim cmdIDs = New List(Of Integer)()
            Dim tbTypes = New List(Of Integer)()
            For Each item In _listAddins.Where(Function(a) (a.DocumentsEnabled And IToolBoxWood.Document.Drawing) > 0)
                cmdIDs.Add(cmdGroup.CommandID(item.CommandId))
                tbTypes.Add(2)
            Next

            bResult = oCommandTabBox3.AddCommands(cmdIDs.ToArray(), tbTypes.ToArray())
        End If

        thisAssembly = Nothing

    End Sub

    ''' <summary>
    ''' Enable callback for the fixed entries. It always returns 1 (enabled), so these entries work
    ''' with or without an open document.
    ''' </summary>
    Public Function EnableMenuEntry() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Returns 1 only while the active document is an assembly, and 0 when no document is open or
    ''' it has another type.
    ''' </summary>
    Public Function EnableMenuEntryAssembly() As Integer
        Dim doc As ModelDoc2 = _swApp.ActiveDoc
        Dim isEnabled As Integer = 0

        If doc IsNot Nothing AndAlso doc.[GetType]() = CInt(swDocumentTypes_e.swDocASSEMBLY) Then
            isEnabled = 1
        End If

        Return isEnabled
    End Function

    ''' <summary>
    ''' Same check as the assembly variant, but for parts.
    ''' </summary>
    Public Function EnableMenuEntryPart() As Integer
        Dim doc As ModelDoc2 = _swApp.ActiveDoc
        Dim isEnabled As Integer = 0

        If doc IsNot Nothing AndAlso doc.[GetType]() = CInt(swDocumentTypes_e.swDocPART) Then
            isEnabled = 1
        End If

        Return isEnabled
    End Function

    ''' <summary>
    ''' The exception is swallowed so that disconnect still goes on to release the COM references.
    ''' </summary>
    Private Sub RemoveCommandMgr()
        Try
            _cmdMgr.RemoveCommandGroup(CMainCmdGroupID)
        Catch e As Exception
            'command group doesn't exist yet or not needed
        End Try

    End Sub

    ''' <summary>
    ''' Compares two ID arrays for equality regardless of order. Both are copied and sorted, so
    ''' {3,1,2} matches {1,2,3}, while arrays of different lengths never match. Duplicates count, so
    ''' {1,1} does not match {1,2}.
    ''' </summary>
    Private Function CompareIDs(storedIDs As Integer(), addinIDs As Integer()) As Boolean
        Dim storedList As New List(Of Integer)(storedIDs)
        Dim addinList As New List(Of Integer)(addinIDs)

        addinList.Sort()
        storedList.Sort()

        If addinList.Count <> storedList.Count Then
            Return False
        End If

        For i = 0 To addinList.Count - 1
            If addinList(i) <> storedList(i) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' SOLIDWORKS calls this with the Guid embedded in the callback string. Without a valid
    ''' license, the about box is shown instead, where the user can register.
    ''' </summary>
    Public Sub RunAddin(guid As String)
        If Not _lic.CheckLicenseKey Then
            ShowAboutBox()
            Return
        End If

        Dim item = _listAddins.FirstOrDefault(Function(a) a.Guid.Equals(guid))
        If item IsNot Nothing Then
            Try
                ' Each run creates a new Context that hands the tool the host and the shared
                ' IoService. Any exception from the tool is reported as a message instead of
                ' reaching SOLIDWORKS.
                Dim addinContext As Context = New Context(_swApp, _ioService)
                item.Run(addinContext)
            Catch ex As Exception
                _ioService.SendMessage($"ERROR in {item.Name}: {ex.Message}")
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Maps the active document type to one DocumentsEnabled flag and returns 1 when the tool has
    ''' that flag set. An unknown Guid or an unlisted document type gives 0.
    ''' </summary>
    Public Function EnableMenuAddin(guid As String) As Integer
        Dim isEnabled As Integer = 0

        Dim item = _listAddins.FirstOrDefault(Function(x) x.Guid.Equals(guid))
        If item IsNot Nothing Then
            Dim doc As ModelDoc2 = _swApp.ActiveDoc

            If doc Is Nothing Then
                ' When no document is open, the tool's None flag decides.
                If (item.DocumentsEnabled And IToolBoxWood.Document.None) <> 0 Then
                    isEnabled = 1
                End If

            Else

                Select Case doc.[GetType]()

                    Case CInt(swDocumentTypes_e.swDocPART)
                        If (item.DocumentsEnabled And IToolBoxWood.Document.Part) > 0 Then
                            isEnabled = 1
                        End If

                    Case CInt(swDocumentTypes_e.swDocDRAWING)
                        If (item.DocumentsEnabled And IToolBoxWood.Document.Drawing) > 0 Then
                            isEnabled = 1
                        End If


                    Case CInt(swDocumentTypes_e.swDocASSEMBLY)
                        If (item.DocumentsEnabled And IToolBoxWood.Document.Assembly) > 0 Then
                            isEnabled = 1
                        End If
                End Select

            End If
        End If

        Return isEnabled
    End Function

    ''' <summary>
    ''' The owner is set to the SOLIDWORKS main window so the modal dialog stays above it.
    ''' </summary>
    Public Sub ShowSettings()
        Dim menu As New SettingsMenu(_settings, _listAddins)
        Dim interop As New System.Windows.Interop.WindowInteropHelper(menu)
        interop.Owner = CType(GetSolidWorksWindowHandle(), IntPtr)
        menu.ShowDialog()

    End Sub

    Public Sub ShowHelp()
        ' The manual is looked for next to the add-in assembly and opened with the program
        ' associated with PDF files. If the file is absent, the command does nothing.
        Dim helpFile As New FileInfo(Path.Combine(My.Application.Info.DirectoryPath, "Manual.pdf"))
        If helpFile.Exists Then Process.Start(helpFile.FullName)
    End Sub

    Public Sub ShowAboutBox()
        Common.About.Show(App.Title, App.Description, App.Version, App.Copyright, App.Title, App.Trademark, String.Empty, _lic, Globalization.CultureInfo.CurrentUICulture, GetSolidWorksWindowHandle())
        ' After the dialog closes, a valid serial that differs from the stored one is saved, so
        ' the next ConnectToSW starts licensed.
        If _lic.CheckLicenseKey AndAlso Not _settings.License.Equals(_lic.Sn) Then
            _settings.License = _lic.Sn
            _settings.Save()
        End If
    End Sub

    ''' <summary>
    ''' Only this add-in's own assembly is scanned for tools.
    ''' </summary>
    Public Sub LoadAddins(lstAddins As List(Of AddinItem))
        AddAddinFromAssembly(GetType(SwAddin).Assembly, lstAddins)
    End Sub

    Private Sub AddAddinFromAssembly(assy As Reflection.Assembly, lstAddins As List(Of AddinItem))

        Dim assyName As Reflection.AssemblyName = assy.GetName()

        Dim assyPath As String = String.Empty

        Try
            ' The folder is used only in the log message, and a failure to resolve it leaves it
            ' empty.
            assyPath = Path.GetDirectoryName(New Uri(assyName.CodeBase).LocalPath)
        Catch
        End Try

        Try
            Dim lst = New List(Of Type)

            ' A tool must be an exported type with a public parameterless constructor that
            ' implements IToolBoxWood, because it is created with Activator.CreateInstance.
            Dim types = assy.GetExportedTypes().Where(Function(t) t.GetConstructor(System.Type.EmptyTypes) IsNot Nothing)
            For Each i In types
                If i.GetInterfaces.Contains(GetType(IToolBoxWood)) Then
                    lst.Add(i)
                End If
            Next

            If lst.Count <> 0 Then
                Dim lstItems = New List(Of AddinItem)
                For Each t In lst
                    Dim item = New AddinItem(TryCast(Activator.CreateInstance(t), IToolBoxWood), assy)
                    ' A tool whose Guid is already in the list, compared case-insensitively, is
                    ' skipped.
                    If Not lstAddins.Where(Function(a) a.Guid.Equals(item.Guid, StringComparison.OrdinalIgnoreCase)).Any() Then
                        lstItems.Add(item)
                    End If
                Next
                ' New tools are appended in ascending Order, while items already in the list keep
                ' their place. AddRange runs only after the loop, so an exception anywhere adds
                ' none of this assembly's tools.
                lstAddins.AddRange(lstItems.Select(Function(item) item).OrderBy(Function(item) item.Order).ToList())
            End If
        Catch ex As Exception
            ' Errors are logged at debug level and swallowed, so a broken tool does not stop the
            ' add-in from connecting.
            LogHelper.Log(LogHelper.LogLevel.Debug, $"Assembly '{assyName.FullName}' in '{assyPath}' loaded but error occured while buildung addin", ex)
            'failed to load addin
        End Try
    End Sub

End Class
