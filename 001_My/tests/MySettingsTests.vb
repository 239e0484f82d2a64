Imports Xunit

Public Class MySettingsTests

    <Fact>
    Public Sub DefaultIsOneSynchronizedStoreThatSavesAndReloads()
        Dim settings = Global.My.MySettings.Default
        ' Reading Default twice must yield the identical instance, not a fresh store each time.
        Assert.Same(settings, Global.My.MySettings.Default)
        Assert.True(settings.IsSynchronized)
        settings.Save()
        settings.Reload()
        ' Save followed by Reload must update the existing instance rather than replace it.
        Assert.Same(settings, Global.My.MySettings.Default)
    End Sub
End Class
