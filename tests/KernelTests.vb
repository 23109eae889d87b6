' Jobs 1-4 and 21: the kernel's start, persistent data, load-action providers, catalogue, messages.
Public Class KernelTests
    Implements IDisposable

    Private m_Host As New KernelHost

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Host.Dispose()
    End Sub

    <Fact>
    Public Sub StartLoadsTheDeviceObjectAndMakesProjectPlantAndClipboard()
        Assert.Equal(1, m_Host.Kernel.DeviceObjectCollection.Count)
        Assert.Equal(5, m_Host.Pwbo.Catalogue.Collection.Count)
        Assert.NotNull(m_Host.Pwbo.Project)
        Assert.NotNull(m_Host.Pwbo.Plant)
        Assert.NotNull(m_Host.Pwbo.Clipboard)
    End Sub
End Class
