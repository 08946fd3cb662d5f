' Accumulates process history entries and keeps running totals and maxima, updated on each Add, so
' the summary properties are plain reads. Averages divide a total by the entry count with integer
' division, so at least one entry must be added before any average is read.
Option Strict On
Option Explicit On 


Imports System.Web
Imports System.Collections

Friend Class ProcessInfoCollection

  Private _list As ArrayList

  Private _totalAge As TimeSpan
  Private _maxAge As TimeSpan
  Private _totalMem As Integer
  Private _maxMem As Integer
  Private _totalReq As Integer
  Private _maxReq As Integer

  Sub New()
    _list = New ArrayList
    
  End Sub

  Sub Add(ByVal proc As ProcessInfo)
    _list.Add(proc)

    _totalAge = _totalAge.Add(proc.Age)
    ' Compare returns -1 when the stored maximum is shorter than the new age; maxima start at
    ' zero, so the first non-zero value sets them.
    If (TimeSpan.Compare(_maxAge, proc.Age) = -1) Then
      _maxAge = proc.Age
    End If

    _totalMem += proc.PeakMemoryUsed
    If (proc.PeakMemoryUsed > _maxMem) Then
      _maxMem = proc.PeakMemoryUsed
    End If

    _totalReq += proc.RequestCount
    If (proc.RequestCount > _maxReq) Then
      _maxReq = proc.RequestCount
    End If
  End Sub

  Public ReadOnly Property TotalAge() As TimeSpan
    Get
      Return _totalAge
    End Get
  End Property

  Public ReadOnly Property AverageAge() As TimeSpan
    Get
      ' Averages the tick count and truncates, e.g. 10 ticks over 3 entries gives 3 ticks.
      Return _
          New TimeSpan(_totalAge.Ticks \ _list.Count)
    End Get
  End Property

  Public ReadOnly Property MaximumAge() As TimeSpan
    Get
      Return _maxAge
    End Get
  End Property

  Public ReadOnly Property TotalMemory() As Integer
    Get
      Return _totalMem
    End Get
  End Property

  Public ReadOnly Property AverageMemory() As Integer
    Get
      ' This truncates: 250 MB over 3 entries reports 83.
      Return _totalMem \ _list.Count
    End Get
  End Property

  Public ReadOnly Property MaximumMemory() As Integer
    Get
      Return _maxMem
    End Get
  End Property

  Public ReadOnly Property TotalRequests() As Integer
    Get
      Return _totalReq
    End Get
  End Property

  Public ReadOnly Property AverageRequests() As Integer
    Get
      Return _totalReq \ _list.Count
    End Get
  End Property

  Public ReadOnly Property MaximumRequests() As Integer
    Get
      Return _maxReq
    End Get
  End Property

End Class
