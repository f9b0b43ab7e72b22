Imports System.Xml.Linq

' The start: the add-in connected to the stand-in editor as the host connects it.
Public Class StartTests
    <Fact>
    Public Sub Connecting_StartsTheTrial_AndBuildsTheBar_DisconnectingReleasesIt()
        Editor.Start()

        Assert.IsType(Of Licensing3.TrialLicense)(Licensing3.LicenseManager.License)
        Assert.True(Licensing3.LicenseManager.License.IsActive)
        Dim barName = XDocument.Load(Path.Combine(AppSettings.AppPath, "welsatec.xml")).Root.@n
        Assert.NotNull(Editor.Vbe.CommandBars(barName))
        Assert.True(Connect.Initialized)

        Editor.Stop()

        Assert.True(Connect.Aborted)
        Assert.True(AppToolbar.Terminated)
        Assert.False(Connect.Initialized)
    End Sub
End Class
