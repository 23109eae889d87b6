' The host's part: registers the device object stand-in, creates the frame stand-ins and the
' kernel, then uses the kernel's jobs step by step and prints what each did.
Imports Microsoft.Win32

Module modExample

    Private Const CREGISTRY_PATH As String = "Software\PWBOExample"

    Sub Main()
        Dim folder As String = Path.Combine(Path.GetTempPath, "pwbo-example") & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        ' The kernel's constructor lists the subkeys of DeviceObjects under this path in
        ' LocalMachine and loads each one, so the registration must be written before the kernel
        ' is created; writing below LocalMachine usually needs administrator rights.
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(CREGISTRY_PATH & "\DeviceObjects\DeviceObject")
            key.SetValue("PATH", GetType(DeviceObject.clsDeviceObject).Assembly.Location)
            key.SetValue("OBJECT", "clsDeviceObject")
        End Using

        ' Started before the kernel and before the Invoke calls further down that run work on this
        ' thread.
        Frame.clsUIThread.Start()
        Dim uikernel As New Frame.clsUIKernel
        Dim database As New Frame.clsDatabase
        Dim kernel As New PWBO.clsPWBO(New Frame.clsSystemInformation(folder, folder, CREGISTRY_PATH), uikernel, New Frame.clsGuiThreadInvoker, database)
        ' The kernel answers the UI kernel's control requests: its GetControl gives a new progress
        ' control for the progress id and Nothing for any other id.
        uikernel.ControlInformation = kernel
        Dim pwbo As IPACTwareKernel = kernel
        Dim project As IPACTwareProject = pwbo.Project

        Console.WriteLine("Catalogue:")
        ' Hidden nodes come from the visibility that the kernel's Dispose stored on a previous
        ' run.
        For Each catnode As IPACTwareCatalogueNode In pwbo.Catalogue.Collection
            Console.WriteLine("  " & catnode.Name & If(catnode.Visible, "", " (hidden)"))
        Next

        ' Each End call waits for its Begin, so the steps run in order; an empty parent id adds at
        ' the root, and the returned id is the parent for the next two adds.
        Dim comm As String = project.EndAddProjectNodeFromCatalogue(project.BeginAddProjectNodeFromCatalogue("add", "", DeviceObject.clsDeviceObject.CatalogueIdHARTCommunication, Nothing, Nothing))
        Dim device As String = project.EndAddProjectNodeFromCatalogue(project.BeginAddProjectNodeFromCatalogue("add", comm, DeviceObject.clsDeviceObject.CatalogueIdHARTDeviceA, Nothing, Nothing))
        Dim gateway As String = project.EndAddProjectNodeFromCatalogue(project.BeginAddProjectNodeFromCatalogue("add", comm, DeviceObject.clsDeviceObject.CatalogueIdGateway, Nothing, Nothing))
        Console.WriteLine("Added: " & String.Join(", ", NodeTags(project)))
        Console.WriteLine("Add of a HART device at the root gives """ & project.EndAddProjectNodeFromCatalogue(project.BeginAddProjectNodeFromCatalogue("add", "", DeviceObject.clsDeviceObject.CatalogueIdHARTDeviceA, Nothing, Nothing)) & """")

        ' Slow enough to see the progress window.
        DeviceObject.clsDeviceObject.Delay = 1500
        ' The True argument connects the parents as well, so the device and the communication node
        ' above it should end up online, as the loop below prints.
        Console.WriteLine("Connect " & project.GetProjectNode(device).Tagname & " with its parents: " & project.EndConnectNode(project.BeginConnectNode("connect", device, False, True, Nothing, Nothing)))
        DeviceObject.clsDeviceObject.Delay = 0
        For Each node As IPACTwareProjectNode In project.Collection
            Console.WriteLine("  " & node.Tagname & ": " & node.OnlineState.ToString)
        Next

        ' The whole subtree of the communication node is copied, and the returned clipboard id is
        ' what the paste takes.
        Dim clipid As String = pwbo.Clipboard.EndAddProjectNode(pwbo.Clipboard.BeginAddProjectNode("copy", project.GetProjectNode(comm), Nothing, Nothing))
        Console.WriteLine("Copied " & pwbo.Clipboard.Collection.Count & " nodes to the clipboard")
        Dim pasted As String = project.EndAddProjectNodeFromClipboard(project.BeginAddProjectNodeFromClipboard("paste", "", clipid, Nothing, Nothing))
        Console.WriteLine("Pasted at the root: " & project.GetProjectNode(pasted).Tagname & "; project: " & String.Join(", ", NodeTags(project)))

        Dim plantnode As IPACTwarePlantNode = pwbo.Plant.EndAddPlantNode(pwbo.Plant.BeginAddPlantNode("plant", Nothing, Nothing, "Tank 1", Nothing, project.GetProjectNode(device), Nothing, Nothing))
        Console.WriteLine("Plant node " & plantnode.Caption & " shows " & plantnode.ProjectNode.Tagname)

        Console.WriteLine("Changed before save: project " & project.Changed & ", plant " & pwbo.Plant.Changed)
        ' Saving should clear both Changed flags, which the next line prints beside the values
        ' from before the save.
        database.Save("Example.pw5", True)
        Console.WriteLine("Saved as " & project.Name & ": project changed " & project.Changed & ", plant changed " & pwbo.Plant.Changed)

        Dim dialog As Frame.clsWindow = Nothing
        ' The control is created and shown on the UI thread, because Windows Forms controls must
        ' be used from the thread that created them.
        Frame.clsUIThread.Invoke(Sub() dialog = uikernel.ShowWindow(New PWBO.ctrlChanged, kernel))
        Console.WriteLine("Changed-data dialog open: " & dialog.Form.Text)
        If Not dialog.WaitClosed(10000) Then
            Console.WriteLine("No answer within 10 s: the example clicks Yes")
            ' Clicking Yes should leave AskChangedState at 2, the kernel's code for yes.
            Frame.clsUIThread.Invoke(Sub() CType(dialog.Control, PWBO.ctrlChanged).btYes.PerformClick())
            dialog.WaitClosed(5000)
        End If
        Console.WriteLine("AskChangedState: " & kernel.AskChangedState)

        ' Dispose stores the catalogue visibility for the next run and then disposes the
        ' clipboard, the plant and the project.
        kernel.Dispose()
        Console.WriteLine("Kernel disposed")
    End Sub

    Private Function NodeTags(ByVal project As IPACTwareProject) As List(Of String)
        Dim tags As New List(Of String)
        For Each node As IPACTwareProjectNode In project.Collection
            tags.Add(node.Tagname)
        Next
        Return tags
    End Function

End Module
