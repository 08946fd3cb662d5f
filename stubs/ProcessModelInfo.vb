' Stand-in for the host's ProcessModelInfo.GetHistory (System.Web): only the IIS process model keeps
' a history of worker processes, and Mono's System.Web throws NotImplementedException there. This
' class stands in the project's root namespace, so ProcessHandler finds it before the System.Web
' import, and reports the one worker process that serves the request.
Option Strict On
Option Explicit On

Imports System.Web

Public Class ProcessModelInfo

  Shared Function GetHistory(ByVal numRecords As Integer) As ProcessInfo()
    If (numRecords < 1) Then
      Return New ProcessInfo() {}
    End If

    Dim proc As Process = Process.GetCurrentProcess()
    ' Mono counts the requests that this process has served in the "ASP.NET" category.
    Dim requests As New PerformanceCounter("ASP.NET", "Requests Total", True)

    Return New ProcessInfo() {New ProcessInfo(proc.StartTime, DateTime.Now.Subtract(proc.StartTime), _
                                              proc.Id, CInt(requests.RawValue), ProcessStatus.Alive, _
                                              ProcessShutdownReason.None, _
                                              CInt(proc.PeakWorkingSet64 \ (1024 * 1024)))}
  End Function

End Class
