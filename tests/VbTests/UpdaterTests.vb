Imports Xunit

Public Class UpdaterTests

    <Fact>
    Public Sub GetMaxVersion_ComparesMajorThenMinor()
        Dim list As New List(Of Updater.Version) From {
            New Updater.Version("1.9"), New Updater.Version("2.1"), New Updater.Version("2.10"), New Updater.Version("1.20")}
        ' Parts compare as numbers, major first: 2.10 beats 2.1 since 10 is more than 1, and 1.20
        ' loses to any 2.x.
        Assert.Equal("2.10", Updater.UpdateManager.getMaxVersion(list).ToString())
        ' An empty list gives an empty Version, not Nothing.
        Assert.True(Updater.UpdateManager.getMaxVersion(New List(Of Updater.Version)).isEmpty())
    End Sub

    <Fact>
    Public Sub Version_ParsesAndCompares()
        ' A third part is ignored, so 3.4.7 equals 3.4.
        Assert.Equal(New Updater.Version("3.4"), New Updater.Version("3.4.7"))
        Assert.NotEqual(New Updater.Version("3.4"), New Updater.Version("3.5"))
        Assert.True(New Updater.Version("not a version").isEmpty())
    End Sub

End Class
