Imports RenleTro.CabineTrack.Zenvilix
Imports Xunit

Public Class TagManagerTests

    Private Const DuplicateTime_ms As Integer = 300

    Private Function NewTagManager() As TagManager
        Return New TagManager(0, DuplicateTime_ms, 1000, 500)
    End Function

    <Fact>
    Public Sub SameTidAndPortalWithinDuplicateTimeIsNotAccepted()
        Dim Mgr As TagManager = NewTagManager()
        Assert.Equal(TagManager.TagStatus.Accepted, Mgr.AddTag("E2801160", "Dock_1_In"))
        Assert.NotEqual(TagManager.TagStatus.Accepted, Mgr.AddTag("E2801160", "Dock_1_In"))
    End Sub

    <Fact>
    Public Sub SameTidAndPortalAfterDuplicateTimeIsAccepted()
        Dim Mgr As TagManager = NewTagManager()
        Assert.Equal(TagManager.TagStatus.Accepted, Mgr.AddTag("E2801160", "Dock_1_In"))
        Threading.Thread.Sleep(DuplicateTime_ms + 100)
        Assert.Equal(TagManager.TagStatus.Accepted, Mgr.AddTag("E2801160", "Dock_1_In"))
    End Sub

    <Fact>
    Public Sub SameTidAtAnotherPortalIsAccepted()
        Dim Mgr As TagManager = NewTagManager()
        Assert.Equal(TagManager.TagStatus.Accepted, Mgr.AddTag("E2801160", "Dock_1_In"))
        Assert.Equal(TagManager.TagStatus.Accepted, Mgr.AddTag("E2801160", "Dock_1_Out"))
        Assert.Equal(TagManager.TagStatus.Accepted, Mgr.AddTag("E2801161", "Dock_1_In"))
    End Sub

End Class
