' The kernel's start, persistent data, load-action providers, catalogue, changed flag and name, messages.
Imports Microsoft.Win32

''' <summary>
''' xUnit creates a new instance of this class for each test and disposes it afterwards, so every
''' test starts with its own kernel from the field initializer. Tests that need extra registry
''' entries or a folder written by an earlier kernel replace that host through Restart.
''' </summary>
Public Class KernelTests
    Implements IDisposable

    ''' <summary>
    ''' The path does not exist, so registering it as a device object's DLL makes the kernel report
    ''' a "not found" error that names the path in angle brackets.
    ''' </summary>
    Private Const Missing As String = "/nonexistent/pwbo/Missing.dll"
    ''' <summary>
    ''' The field is not ReadOnly because Restart swaps in a new host.
    ''' </summary>
    Private m_Host As New KernelHost

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    ''' <summary>Replaces the running kernel by a new one (same folder when given).</summary>
    Private Sub Restart(Optional ByVal folder As String = Nothing, Optional ByVal register As Action = Nothing)
        ' Both hosts use the same per-process RegistryPath, and Dispose deletes that tree.
        ' Disposing after constructing the new host would therefore wipe the entries the new
        ' kernel was just started with.
        m_Host.Dispose()
        m_Host = New KernelHost(folder, register)
    End Sub

    ''' <summary>
    ''' First throws when no catalogue node has the id. After a restart this fetches the node object
    ''' from the new kernel, so a reference from the old kernel is not reused.
    ''' </summary>
    Private Function CatalogueNode(ByVal id As String) As IPACTwareCatalogueNode
        Return m_Host.Pwbo.Catalogue.Collection.First(Function(n) n.Id = id)
    End Function

    ''' <summary>
    ''' The descriptor carries only an id. The persistent-data test stores under one instance and
    ''' then under a new instance with the same id, and reads the second value back through the
    ''' first, so the data is matched by Id and not by object.
    ''' </summary>
    Private Class Descriptor
        Implements IPACTwareDescriptor
        Private ReadOnly m_Id As String
        Public Sub New(ByVal id As String)
            m_Id = id
        End Sub
        Public ReadOnly Property Id As String Implements IPACTwareDescriptor.Id
            Get
                Return m_Id
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Event handlers are called asynchronously and may run while the test thread reads the list,
    ''' so each addition takes the list's lock.
    ''' </summary>
    Private Shared Sub Note(ByVal events As List(Of String), ByVal text As String)
        SyncLock events
            events.Add(text)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The class needs no body of its own. The provider tests tell providers apart only by
    ''' instance.
    ''' </summary>
    Private Class Provider
        Implements IPACTwareAsyncActionProvider
    End Class

    <Fact>
    Public Sub StartSkipsABadPathLoadsTheRestAndMakesProjectPlantAndClipboard()
        ' The host always registers the working DeviceObject entry before running this callback,
        ' so the kernel starts with one good entry and one bad entry.
        Restart(register:=Sub() KernelHost.RegisterDeviceObject("Bad", Missing))
        Assert.Contains(m_Host.UIKernel.Messages, Function(m) m.Contains("<" & Missing & ">"))
        ' The bad entry adds nothing, so only the working device object is in the collection.
        Assert.Equal(1, m_Host.Kernel.DeviceObjectCollection.Count)
        ' All five catalogue entries come from the one loaded device object. Their names are
        ' listed in the catalogue test.
        Assert.Equal(5, m_Host.Pwbo.Catalogue.Collection.Count)
        Assert.NotNull(m_Host.Pwbo.Plant)
        Assert.NotNull(m_Host.Pwbo.Clipboard)
        ' The project listens to the loaded device object: its new node reaches the project.
        Dim id As String = m_Host.AddNode("", DeviceObject.clsDeviceObject.CatalogueIdHARTCommunication)
        Assert.NotNull(m_Host.Node(id))
    End Sub

    <Fact>
    Public Sub EachFailingEntryReportsItsErrorAndNoneLoadedGives208()
        ' GetTempFileName creates an empty file. The path exists but the file is not an assembly,
        ' so it triggers the "cannot load" error instead of the "cannot find" error given for
        ' Missing.
        Dim notassembly As String = Path.GetTempFileName
        Restart(register:=Sub()
                              KernelHost.RegisterDeviceObject("Bad", Missing)
                              KernelHost.RegisterDeviceObject("Image", notassembly)
                              ' This overwrites only OBJECT on the working entry and keeps its
                              ' PATH. The DLL still loads, but the class lookup inside it fails.
                              Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(KernelHost.RegistryPath & "\DeviceObjects\DeviceObject")
                                  key.SetValue("OBJECT", "NoSuchClass")
                              End Using
                          End Sub)
        ' The file is needed only while the kernel starts inside Restart, so it can be deleted
        ' once Restart returns.
        File.Delete(notassembly)
        Dim messages As List(Of String) = m_Host.UIKernel.Messages
        ' Four messages arrive: one for each of the three failing entries, then the final message
        ' (208) because no device object loaded at all.
        Assert.Equal(4, messages.Count)
        Assert.Contains(messages, Function(m) m.Contains("<" & Missing & ">") AndAlso m.Contains("nicht finden"))
        Assert.Contains(messages, Function(m) m.Contains("<" & notassembly & ">") AndAlso m.Contains("nicht laden"))
        Assert.Contains(messages, Function(m) m.Contains("Object <DeviceObject.NoSuchClass> not in DLL"))
        Assert.Equal("PACTware konnte die Gerätetreiber Instanz nicht laden!", messages.Last)
        ' With no device object loaded the catalogue is empty, yet the kernel still creates a
        ' project.
        Assert.Empty(m_Host.Pwbo.Catalogue.Collection)
        Assert.NotNull(m_Host.Project)
    End Sub

    <Fact>
    Public Sub PersistentDataIsStoredReplacedAndUnknownIdGivesEmpty()
        ' The kernel itself implements the load-action interface. Its results come back both from
        ' End and as events, and the events may arrive later.
        Dim la As IPACTwareLoadAction = m_Host.Kernel
        Dim events As New List(Of String)
        AddHandler la.SetPersistentDataEvent, Sub(s, e) Note(events, "set " & e.InvokeId & " " & e.Success)
        AddHandler la.GetPersistentDataEvent, Sub(s, e) Note(events, "get " & e.InvokeId & " " & e.Success & " " & e.Data)
        Dim a As New Descriptor("A")
        Assert.True(la.EndSetPersistentData(la.BeginSetPersistentData("1", a, "first", Nothing, Nothing)))
        ' A new Descriptor with the same id "A" replaces "first", as the next read through the
        ' original instance shows.
        Assert.True(la.EndSetPersistentData(la.BeginSetPersistentData("2", New Descriptor("A"), "second", Nothing, Nothing)))
        Assert.Equal("second", la.EndGetPersistentData(la.BeginGetPersistentData("3", a, Nothing, Nothing)))
        ' An unknown id returns "". Its event reports Success False with empty data, which is why
        ' the expected text below ends in a space.
        Assert.Equal("", la.EndGetPersistentData(la.BeginGetPersistentData("4", New Descriptor("B"), Nothing, Nothing)))
        ' End can return before the matching event is raised, so the test waits for all four
        ' events before it compares their order.
        Assert.True(KernelHost.WaitFor(Function() events.Count = 4))
        Assert.Equal({"set 1 True", "set 2 True", "get 3 True second", "get 4 False "}, events)
    End Sub

    <Fact>
    Public Sub ProviderIsAddedOnceAndRemovingAnUnregisteredOneGivesFalse()
        Dim la As IPACTwareLoadAction = m_Host.Kernel
        Dim events As New List(Of String)
        AddHandler la.AddActionProviderEvent, Sub(s, e) Note(events, "add " & e.InvokeId & " " & e.Success)
        AddHandler la.RemoveActionProviderEvent, Sub(s, e) Note(events, "remove " & e.InvokeId & " " & e.Success)
        Dim p As New Provider
        Assert.True(la.EndAddActionProvider(la.BeginAddActionProvider("1", p, Nothing, Nothing)))
        ' Adding the same instance a second time returns False and raises a failing event; the
        ' provider is not registered twice.
        Assert.False(la.EndAddActionProvider(la.BeginAddActionProvider("2", p, Nothing, Nothing)))
        Assert.True(la.EndRemoveActionProvider(la.BeginRemoveActionProvider("3", p, Nothing, Nothing)))
        ' The provider was already removed under invoke id "3", so this second removal finds
        ' nothing.
        Assert.False(la.EndRemoveActionProvider(la.BeginRemoveActionProvider("4", p, Nothing, Nothing)))
        ' A provider that was never added cannot be removed either.
        Assert.False(la.EndRemoveActionProvider(la.BeginRemoveActionProvider("5", New Provider, Nothing, Nothing)))
        Assert.True(KernelHost.WaitFor(Function() events.Count = 5))
        Assert.Equal({"add 1 True", "add 2 False", "remove 3 True", "remove 4 False", "remove 5 False"}, events)
    End Sub

    <Fact>
    Public Sub CatalogueIsListedAndAHiddenNodeStaysHiddenAfterARestart()
        ' The names are compared in collection order, so the catalogue keeps the order in which
        ' the device object supplies its entries.
        Assert.Equal({"HART Communication", "HART-Profibus Gateway", "HART Device A", "HART Device B", "Profibus Device"},
                     m_Host.Pwbo.Catalogue.Collection.Select(Function(n) n.Name))
        Dim gateway As IPACTwareCatalogueNode = CatalogueNode(DeviceObject.clsDeviceObject.CatalogueIdGateway)
        Assert.True(gateway.EndSetVisible(gateway.BeginSetVisible("", False, Nothing, Nothing)))
        ' Passing the same folder makes the new kernel read the catalogue state file the old one
        ' wrote there.
        Restart(m_Host.Folder)
        ' The test waits instead of asserting at once, which allows the hidden state to be applied
        ' after the constructor returns.
        Assert.True(KernelHost.WaitFor(Function() Not CatalogueNode(DeviceObject.clsDeviceObject.CatalogueIdGateway).Visible))
        ' Five entries minus the hidden gateway leaves 4 visible.
        Assert.Equal(4, m_Host.Pwbo.Catalogue.Collection.Where(Function(n) n.Visible).Count)
    End Sub

    <Fact>
    Public Sub ANodeShownAgainIsNoLongerHiddenAfterTheNextRestart()
        For Each id As String In {DeviceObject.clsDeviceObject.CatalogueIdGateway, DeviceObject.clsDeviceObject.CatalogueIdProfibusDevice}
            ' Only the results of the later steps are checked; both hides here are just setup.
            CatalogueNode(id).EndSetVisible(CatalogueNode(id).BeginSetVisible("", False, Nothing, Nothing))
        Next
        Restart(m_Host.Folder)
        Dim gateway As IPACTwareCatalogueNode = CatalogueNode(DeviceObject.clsDeviceObject.CatalogueIdGateway)
        Assert.True(KernelHost.WaitFor(Function() Not gateway.Visible))
        ' Showing the gateway again is written to the state file, which the next restart reads.
        Assert.True(gateway.EndSetVisible(gateway.BeginSetVisible("", True, Nothing, Nothing)))
        Restart(m_Host.Folder)
        ' Only the Profibus device is left in the state file, as "key;0".
        Dim profibus As IPACTwareCatalogueNode = CatalogueNode(DeviceObject.clsDeviceObject.CatalogueIdProfibusDevice)
        ' Each line is the entry's key (DtmRootPath, ProgId and Name run together) followed by
        ' ";0". A node that was shown again is dropped from the file rather than written as
        ' visible, so one line remains. The file name is spelled as the kernel writes it.
        Assert.Equal({profibus.DtmRootPath & profibus.ProgId & profibus.Name & ";0"}, File.ReadAllLines(m_Host.Folder & "PACTwareCatatalogueState.dat"))
        Assert.True(KernelHost.WaitFor(Function() Not profibus.Visible))
        ' A node with no line in the state file is visible after a restart.
        Assert.True(CatalogueNode(DeviceObject.clsDeviceObject.CatalogueIdGateway).Visible)
    End Sub

    <Fact>
    Public Sub TriggerSetsChangedAndASaveNamesTheProjectAndClearsIt()
        Dim project As IPACTwareProject = m_Host.Project
        Dim events As New List(Of String)
        ' The handler reads Changed when the event fires, so the recorded text shows the flag's
        ' value at that moment.
        AddHandler project.ChangedEvent, Sub(s, e) Note(events, "changed " & project.Changed)
        AddHandler project.NameChangeEvent, Sub(s, e) Note(events, "name " & project.Name)
        Assert.True(project.EndTriggerProjectChange(project.BeginTriggerProjectChange("", Nothing, Nothing)))
        Assert.True(project.Changed)
        ' True marks a successful save. It sets the project name and clears the flag.
        m_Host.Database.Save("/p/a.pw", True)
        Assert.False(project.Changed)
        Assert.Equal("/p/a.pw", project.Name)
        Assert.True(KernelHost.WaitFor(Function() events.Count = 3))
        ' The name event comes before the flag is cleared: "changed True", then the name, then
        ' "changed False".
        Assert.Equal({"changed True", "name /p/a.pw", "changed False"}, events)
    End Sub

    <Fact>
    Public Sub HiddenSavesAreIgnoredFailedSavesKeepTheFlagOpenClearsItAndANodeChangeSetsIt()
        Dim project As IPACTwareProject = m_Host.Project
        project.EndTriggerProjectChange(project.BeginTriggerProjectChange("", Nothing, Nothing))
        ' A save with False still renames the project but leaves the changed flag set.
        m_Host.Database.Save("/p/b.pw", False)
        Assert.Equal("/p/b.pw", project.Name)
        Assert.True(project.Changed)
        ' A name whose file part starts with "~$" is ignored entirely: the name stays "/p/b.pw"
        ' and the flag stays set.
        m_Host.Database.Save("/p/~$b.pw", True)
        Assert.Equal("/p/b.pw", project.Name)
        Assert.True(project.Changed)
        ' Opening takes the new name and clears the flag.
        m_Host.Database.Open("/p/c.pw")
        Assert.Equal("/p/c.pw", project.Name)
        Assert.False(project.Changed)
        Dim id As String = m_Host.AddNode("", DeviceObject.clsDeviceObject.CatalogueIdHARTCommunication)
        ' Adding the node set the flag; this successful save clears it again.
        m_Host.Database.Save("/p/c.pw", True)
        Assert.False(project.Changed)
        ' Changing a node's data in the device object sets the project's changed flag.
        CType(m_Host.Kernel.DeviceObjectCollection(0), DeviceObject.clsDeviceObject).SetNodeData(m_Host.Node(id), "new")
        Assert.True(project.Changed)
        ' Opening keeps the flag while a node reports a change.
        m_Host.Database.Open("/p/c.pw")
        Assert.True(project.Changed)
    End Sub

    <Fact>
    Public Sub AnUnknownIdGivesTheDefaultTextWithItsNumber()
        ' No message text is defined for 213, so the default text with the number is shown.
        Global.PWBO.modMessage.ShowMessage(213)
        Assert.Equal({"Programmfehler! Fehlernummer 213"}, m_Host.UIKernel.Messages)
    End Sub

    <Fact>
    Public Sub TranslationWinsAndAnIdWithoutOneKeepsTheBuiltInText()
        Dim folder As String = Path.Combine(Path.GetTempPath, "pwbo-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        ' "1031.lng" in the kernel's folder supplies translated texts from its [Errors] section.
        ' Here only entry 201 is replaced, and "%s" is filled with the node name.
        File.WriteAllLines(folder & "1031.lng", {"[Errors]", "201=Modul <%s> passt hier nicht."})
        ' The folder is passed on so the new kernel reads the translation file from it.
        Restart(folder, Sub() KernelHost.RegisterDeviceObject("Bad", Missing))
        m_Host.AddNode("", DeviceObject.clsDeviceObject.CatalogueIdHARTDeviceA)
        ' The missing-DLL message has no entry in the file, so its built-in text is kept. The
        ' Replace makes the comparison indifferent to whether the registry key is reported as
        ' "Bad" or "bad".
        Assert.Equal({"PACTware konnte das DeviceObjects\bad Object <" & Missing & "> nicht finden!", "Modul <HART Device A> passt hier nicht."},
                     m_Host.UIKernel.Messages.Select(Function(m) m.Replace("DeviceObjects\Bad", "DeviceObjects\bad")))
    End Sub
End Class
