' Runs every test case found in an assembly, wrapped in that assembly's overrides, and records the
' results as a new TestRun in Report. Overrides are sorted so dependencies come first. They are
' started once, enter a transaction before each test, are rolled back after it, and are stopped at
' the end. Progress changes raise StateChanged, and a summary is logged when the run finishes.
Imports System.Reflection
Imports TestFramework.Logging
Imports System.Drawing

Public Class Executer
    Inherits TestFramework.TestCase
    ''' <summary>
    ''' Raised on every PercentCompleate assignment, including the 0 and 100 that Executing sets.
    ''' </summary>
    Event StateChanged As EventHandler
    Protected Overridable Sub OnStateChanged()
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

    Private LAssembly As Assembly
    ReadOnly Property Assembly() As Assembly
        Get
            Return LAssembly
        End Get
    End Property


    Sub New(ByVal Asm As Assembly)
        LAssembly = Asm
    End Sub

    Private LTestFinder As TypeFinder(Of TestCase)
    Property TestFinder() As TypeFinder(Of TestCase)
        Get
            ' Built lazily on first read from the constructor's assembly, unless a finder was
            ' assigned.
            If LTestFinder Is Nothing Then LTestFinder = New TypeFinder(Of TestCase)(Assembly)
            Return LTestFinder
        End Get
        Set(ByVal value As TypeFinder(Of TestCase))
            LTestFinder = value
        End Set
    End Property

    Private LExecuting As Boolean
    Property Executing() As Boolean
        Get
            Return LExecuting
        End Get
        Private Set(ByVal value As Boolean)
            LExecuting = value
            ' Starting resets progress to 0 and stopping sets it to 100, each raising
            ' StateChanged.
            If LExecuting Then
                PercentCompleate = 0
            Else
                PercentCompleate = 100
            End If
        End Set
    End Property

    Private LPercentCompleate As Double
    Property PercentCompleate() As Double
        Get
            Return LPercentCompleate
        End Get
        Private Set(ByVal value As Double)
            LPercentCompleate = value
            OnStateChanged()
        End Set
    End Property

    Private LStepIn As Boolean
    Property StepIn() As Boolean
        Get
            Return LStepIn
        End Get
        Set(ByVal value As Boolean)
            LStepIn = value
        End Set
    End Property

    ''' <summary>
    ''' Orders overrides so each type comes after the types it depends on through
    ''' OverrideDependencyAttribute. Generations grows across comparisons: a type without
    ''' dependencies goes to the front, and one with dependencies goes right after the latest of
    ''' them. Pending detects cycles.
    ''' </summary>
    Private Class OverrideComparer
        Implements IComparer(Of Override)
        Private Generations As New List(Of Type)
        Private Pending As New List(Of Type)
        Public Function Compare(ByVal X As Override, ByVal Y As Override) As Integer Implements IComparer(Of Override).Compare
            SetGeneration(X.GetType)
            SetGeneration(Y.GetType)
            Return Generations.IndexOf(X.GetType) - Generations.IndexOf(Y.GetType)
        End Function
        Private Sub SetGeneration(ByVal T As Type)
            If Generations.Contains(T) Then Return
            Dim Deps As List(Of Type) = GetDependencies(T)
            If Deps.Count = 0 Then
                Generations.Insert(0, T)
                Return
            End If
            ' T is met again while its own dependencies are still being resolved, so the chain
            ' loops back to it.
            If Pending.Contains(T) Then Throw New ArgumentException("A circular dependency was found in the overrides.")
            Pending.Add(T)
            Dim LastSet As Type = Nothing
            For Each T2 As Type In GetDependencies(T)
                SetGeneration(T2)
                If LastSet Is Nothing Then
                    LastSet = T2
                Else
                    If Generations.IndexOf(LastSet) < Generations.IndexOf(T2) Then
                        LastSet = T2
                    End If
                End If
            Next
            Pending.Remove(T)
            Generations.Insert(Generations.IndexOf(LastSet) + 1, T)
        End Sub
        ''' <summary>
        ''' Takes the transitive closure breadth-first, including inherited attributes and visiting
        ''' each type once. T seeds the list so it is never re-added and is removed at the end, so A
        ''' depending on B, and B on C, gives [B, C].
        ''' </summary>
        Shared Function GetDependencies(ByVal T As Type) As List(Of Type)
            Dim ToRet As New List(Of Type)
            ToRet.Add(T)
            Dim Index As Integer
            While Index <> ToRet.Count
                For Each Attrib As OverrideDependencyAttribute In ToRet(Index).GetCustomAttributes(GetType(OverrideDependencyAttribute), True)
                    If Not ToRet.Contains(Attrib.Dependency) Then ToRet.Add(Attrib.Dependency)
                Next
                Index += 1
            End While
            ToRet.RemoveAt(0)
            Return ToRet
        End Function
    End Class

    ''' <summary>
    ''' Returns at once if a run is in progress. The run joins Report before any test executes, so
    ''' it is visible while incomplete.
    ''' </summary>
    Public Overrides Sub Test()
        If Executing Then Return
        Dim OverrideFinder As New TypeFinder(Of Override)(Assembly)
        Dim Overriders As Collections.Generic.List(Of Override) = OverrideFinder.CreateTypes
        ' This single object is passed to every override call of the run.
        Dim State As New Object
        Overriders.Sort(New OverrideComparer)
        Dim Run As New Data.TestRun
        Report.Add(Run)
        Dim TimeClock As New Stopwatch
        TimeClock.Start()
        ' Set only here, so the Finally below always resets it.
        Executing = True
        Try
            Dim Tests As List(Of TestCase) = TestFinder.CreateTypes
            For Each o As Override In Overriders
                o.StartOverride(State)
            Next
            For Each T As TestCase In Tests
                Dim Result As New Data.TestResult
                Result.Test = T.GetType
                Dim L As New Link(T, Result, Overriders)
                L.StepIn = StepIn
                ' Rollback runs even if the test throws. The exception then reaches the outer
                ' Catch, and the remaining tests are skipped.
                Try
                    For Each o As Override In Overriders
                        o.EnterTransaction(State, L)
                    Next
                    L.Test()
                Finally
                    For Each o As Override In Overriders
                        If o.InTransaction Then o.RollbackTransaction(State)
                    Next
                End Try
                Run.Add(Result)
                ' For example, 3 of 12 tests done gives 25.
                PercentCompleate = Run.Count / Tests.Count * 100
            Next
        Catch ex As Exception
            LogManager.SendException(ex)
        Finally
            For Each o As Override In Overriders
                ' Each stop has its own Try, so one failing override does not keep the others from
                ' stopping or keep Executing from being cleared.
                Try
                    If o.Overriding Then
                        o.StopOverride(State)
                    End If
                Catch ex As Exception
                    LogManager.SendException(ex)
                End Try
            Next
            Executing = False
        End Try
        ' Runs after the Finally, so an aborted run still records its time and partial counts.
        TimeClock.Stop()
        Run.RunTime = TimeClock.Elapsed
        LogManager.SendMsg(String.Format("Time: {0}", TimeClock.Elapsed.TotalSeconds.ToString("N3")), Color.Teal)
        LogManager.SendMsg(String.Format("{0} tests run, {1} passed, {2} failed", Run.Count, Run.Passes, Run.Fails))
        LogManager.SendMsg(String.Format("{0} passed assertions, {1} failed assertions", Run.PassedAssertions, Run.FailedAssertions))
    End Sub

    Private LReport As New Data.TestRunCollection
    ReadOnly Property Report() As Data.TestRunCollection
        Get
            Return LReport
        End Get
    End Property

End Class
