Imports Xunit
Imports DrabeVia.Zenvilix.ScanningDockDoors

Public Class ServiceTests

    Private Class TestService
        Inherits SvcMain

        Public Sub StopService()
            OnStop()
        End Sub
    End Class

    ' A start that failed before the system manager was made leaves nothing to shut down.
    <Fact>
    Public Sub StopAfterAFailedStartDoesNotThrow()
        Call New TestService().StopService()
    End Sub

End Class
