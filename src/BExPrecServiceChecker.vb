Public Class BExPrecServiceChecker
    ' Stops every other running service whose name begins with this service's name without
    ' " Multi Instance", so that no earlier precalculation service serves the same servers.
    Public Shared Sub CheckAndStopServices()
        Try
            Dim lThisName As String
            Using lThis As New BExPrecServiceMulti()
                lThisName = lThis.ServiceName
            End Using
            Dim lBaseName As String = lThisName.Substring(0, lThisName.Length - " Multi Instance".Length)
            For Each lService As ServiceController In ServiceController.GetServices()
                If lService.ServiceName <> lThisName AndAlso lService.Status = ServiceControllerStatus.Running AndAlso (lService.ServiceName.StartsWith(lBaseName) OrElse lService.DisplayName.StartsWith(lBaseName)) Then
                    Trace.WriteLine("Stopping service " & lService.ServiceName)
                    lService.Stop()
                    lService.WaitForStatus(ServiceControllerStatus.Stopped)
                End If
            Next
        Catch ex As Exception
            Trace.WriteLine("Error in stopping other precalculation services")
            Trace.WriteLine(ex.Message)
            'ignore this error
        End Try
    End Sub
End Class
