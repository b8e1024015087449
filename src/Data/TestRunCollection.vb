' Keeps the history of test runs and answers per-test questions across it: the most recent result,
' how often a test ran and a trimmed average of its times. The latest run is tracked as runs are
' inserted, judged by start time rather than by position.
Namespace Data
    Public Class TestRunCollection
        Inherits Collections.ObjectModel.Collection(Of TestRun)

        ReadOnly Property LastRun() As TestRun
            Get
                Return LLastRun
            End Get
        End Property
        Private LLastRun As TestRun
        ''' <summary>
        ''' Only a strictly later start replaces LastRun, so of two runs with equal start times the
        ''' first one inserted stays. Removing runs leaves LastRun unchanged.
        ''' </summary>
        Protected Overrides Sub InsertItem(ByVal Index As Integer, ByVal Item As TestRun)
            If LastRun Is Nothing OrElse Date.Compare(Item.Started, LastRun.Started) > 0 Then
                LLastRun = Item
            End If
            MyBase.InsertItem(Index, Item)
        End Sub

        Function GetLastResult(ByVal Test As Type) As TestResult
            ' Starts at DateTime.MinValue, so any run containing the test qualifies. Nothing is
            ' returned when no run contains it.
            Dim LastRan As DateTime
            For Each Run As TestRun In Me
                If Date.Compare(Run.Started, LastRan) > 0 AndAlso Run(Test) IsNot Nothing Then
                    LastRan = Run.Started
                    GetLastResult = Run(Test)
                End If
            Next
        End Function

        Function GetTimesRan(ByVal Test As Type) As Integer
            For Each Run As TestRun In Me
                If Run(Test) IsNot Nothing Then
                    GetTimesRan += 1
                End If
            Next
        End Function

        Function GetAverageTime(ByVal Test As Type) As TimeSpan
            Dim TotalTime As TimeSpan
            Dim Samples As Integer
            Dim Hi As TimeSpan
            Dim Lo As TimeSpan = TimeSpan.MaxValue
            For Each Run As TestRun In Me
                Dim Result As TestResult = Run(Test)
                If Result IsNot Nothing Then
                    Samples += 1
                    TotalTime += Result.Time
                    If Result.Time > Hi Then Hi = Result.Time
                    If Result.Time < Lo Then Lo = Result.Time
                End If
            Next
            If Samples = 0 Then Return TimeSpan.Zero
            ' With three or more samples the slowest and fastest are dropped: times of 1, 2 and 9
            ' seconds give (12 - 9 - 1) / 1 = 2 seconds. One or two samples give the plain mean.
            If Samples > 2 Then
                TotalTime -= Hi
                TotalTime -= Lo
                Samples -= 2
            End If
            Return New TimeSpan(CLng(TotalTime.Ticks / Samples))
        End Function

    End Class
End Namespace
