Imports pelnevio.todoService.WPFFramework

Public Class LicenserTests

    ''' <summary>
    ''' The test host configures no licence keys: the check stays in force and startup would stop.
    ''' </summary>
    <Fact>
    Public Sub WithoutConfiguredKeysInitFails()
        Assert.False(Licenser.Init())
    End Sub
End Class
