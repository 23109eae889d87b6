' Test helper: does the host's part as the example does: registers the device object stand-in,
' creates the frame stand-ins and the kernel, and waits for asynchronous outcomes.
Imports Microsoft.Win32

Friend Class KernelHost
    Implements IDisposable

    ''' <summary>One registry path a test process, so that test runs side by side do not meet.</summary>
    Public Shared ReadOnly RegistryPath As String = "Software\PWBOTests" & Process.GetCurrentProcess.Id

    Public ReadOnly Folder As String
    Public ReadOnly UIKernel As New Frame.clsUIKernel
    Public ReadOnly Database As New Frame.clsDatabase
    Public ReadOnly Kernel As PWBO.clsPWBO

    ''' <summary>
    ''' Starts a kernel in folder (a new one when Nothing); register adds registry entries first.
    ''' </summary>
    Public Sub New(Optional ByVal folder As String = Nothing, Optional ByVal register As Action = Nothing)
        If folder Is Nothing Then
            folder = Path.Combine(Path.GetTempPath, "pwbo-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
            Directory.CreateDirectory(folder)
        End If
        Me.Folder = folder
        Registry.LocalMachine.DeleteSubKeyTree(RegistryPath, False)
        RegisterDeviceObject("DeviceObject", GetType(DeviceObject.clsDeviceObject).Assembly.Location)
        If register IsNot Nothing Then register()
        DeviceObject.clsDeviceObject.Delay = 0
        Frame.clsUIThread.Start()
        Kernel = New PWBO.clsPWBO(New Frame.clsSystemInformation(folder, folder, RegistryPath), UIKernel, New Frame.clsGuiThreadInvoker, Database)
        UIKernel.ControlInformation = Kernel
    End Sub

    Public Shared Sub RegisterDeviceObject(ByVal name As String, ByVal dllpath As String)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(RegistryPath & "\DeviceObjects\" & name)
            key.SetValue("PATH", dllpath)
            key.SetValue("OBJECT", "clsDeviceObject")
        End Using
    End Sub

    Public ReadOnly Property Pwbo As IPACTwareKernel
        Get
            Return Kernel
        End Get
    End Property

    Public ReadOnly Property Project As IPACTwareProject
        Get
            Return Kernel.Project
        End Get
    End Property

    ''' <summary>Adds a node of the catalogue id under parentid ("" for the root); gives its id or "".</summary>
    Public Function AddNode(ByVal parentid As String, ByVal catalogueid As String) As String
        Return Project.EndAddProjectNodeFromCatalogue(Project.BeginAddProjectNodeFromCatalogue("", parentid, catalogueid, Nothing, Nothing))
    End Function

    Public Function Node(ByVal id As String) As IPACTwareProjectNode
        Return Project.GetProjectNode(id)
    End Function

    ''' <summary>Waits up to five seconds for the condition.</summary>
    Public Shared Function WaitFor(ByVal condition As Func(Of Boolean)) As Boolean
        Dim until As DateTime = DateTime.Now.AddSeconds(5)
        While Not condition()
            If DateTime.Now > until Then Return False
            Thread.Sleep(20)
        End While
        Return True
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        DeviceObject.clsDeviceObject.Delay = 0
        For Each window As Frame.clsWindow In UIKernel.Windows
            If Not window.IsClosed Then window.CloseByUser()
        Next
        Kernel.Dispose()
        Registry.LocalMachine.DeleteSubKeyTree(RegistryPath, False)
    End Sub
End Class
