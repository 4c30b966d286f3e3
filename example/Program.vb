Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

''' <summary>
''' Does the host's part, and no more: makes the stand-in host with a part document, creates the
''' add-in, connects it, prints the command group it built, calls each callback named on the
''' command line as the host does (e.g. "RunAddin({guid})" or "ShowHelp"), then disconnects.
''' </summary>
Module Program

    ''' <summary>
    ''' Exceptions from a callback or from DisconnectFromSW are caught and printed, so once the
    ''' connect succeeds the exit code is always 0.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim swApp As New SldWorks() With {.Revision = "30.1.0"}
        ' The part is opened and made active before the add-in connects, so callbacks that look at
        ' the active document find this part.
        swApp.NewDocument(swDocumentTypes_e.swDocPART, "Teil1.SLDPRT")

        Dim addin As New ToolBox.Wood.SwAddin()
        Console.WriteLine($"ConnectToSW: {addin.ConnectToSW(swApp, 1)}")
        PrintCommands(swApp)

        For Each callback In args
            ' For example, "RunAddin(abc)" gives open 8, name "RunAddin" and the one argument
            ' "abc", while "ShowHelp" gives open -1 and no arguments; TrimEnd drops every trailing
            ' ')', and an argument is always passed as a single string.
            Dim open = callback.IndexOf("("c)
            Dim name = If(open < 0, callback, callback.Substring(0, open))
            Dim callArgs = If(open < 0, New Object() {}, New Object() {callback.Substring(open + 1).TrimEnd(")"c)})
            ' The message count before the call, so that only the message boxes this callback
            ' raised are printed below.
            Dim seen = swApp.Messages.Count
            Try
                ' A late-bound call on the object the add-in handed to SetAddinCallbackInfo, as
                ' the host does with the names stored in CallbackFunction and EnableMethod.
                Dim result = CallByName(swApp.CallbackTarget, name, CallType.Method, callArgs)
                ' A callback that returns Nothing, or a Sub, prints the fallback text.
                Console.WriteLine($"{callback} -> {If(result, "(kein Rückgabewert)")}")
            Catch ex As Exception
                Console.WriteLine($"{callback} -> {ex.GetType().Name}: {ex.Message}")
            End Try
            For Each msg In swApp.Messages.Skip(seen)
                Console.WriteLine($"  Meldung: {msg.Text}")
            Next
        Next

        Try
            Console.WriteLine($"DisconnectFromSW: {addin.DisconnectFromSW()}")
        Catch ex As Exception
            Console.WriteLine($"DisconnectFromSW: {ex.GetType().Name}: {ex.Message}")
        End Try
        ' Counts the groups still held after disconnecting, which shows whether the add-in removed
        ' its command group.
        Console.WriteLine($"Befehlsgruppen nach dem Trennen: {swApp.CommandManager.Groups.Count}")
        Return 0
    End Function

    Private Sub PrintCommands(swApp As SldWorks)
        For Each group In swApp.CommandManager.Groups
            Console.WriteLine($"Befehlsgruppe {group.UserID} '{group.Title}', aktiv: {group.IsActive}")
            For i = 0 To group.Items.Count - 1
                Dim item = group.Items(i)
                Console.WriteLine($"  [{group.CommandID(i)}] Id {item.UserID,5}  Symbol {item.ImageListIndex,2}  {item.Name}: {item.CallbackFunction} / {item.EnableMethod}")
            Next
            Console.WriteLine($"  Symbolleisten: {String.Join(", ", DirectCast(group.IconList, String()))}")
            Console.WriteLine($"  Hauptsymbole: {String.Join(", ", DirectCast(group.MainIconList, String()))}")
            For Each cmdTab In swApp.CommandManager.Tabs
                ' A tab box holds command ids that are unique in the host, and subtracting the
                ' group's first id gives the item index because ids run on from CommandID(0): id
                ' 40002 with first id 40000 is item 2.
                Dim names = cmdTab.Boxes.SelectMany(Function(b) b.CommandIDs).Select(Function(id) group.Items(id - group.CommandID(0)).Name)
                Console.WriteLine($"  Registerkarte für Dokumenttyp {cmdTab.DocumentType}: {String.Join(", ", names)}")
            Next
        Next
    End Sub

End Module
