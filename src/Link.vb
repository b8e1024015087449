Imports TestFramework.Data
Imports TestFramework.Logging

''' <summary>
''' Links all of the tests together in a common string of tests
''' </summary>
''' <remarks></remarks>
Public Class Link

#Region " Constructor "

    ''' <summary>
    ''' Creates a new link
    ''' </summary>
    ''' <param name="FirstTest">The first test to be run in the chain</param>
    ''' <param name="Result">The result to share with all dependent tests</param>
    ''' <param name="Overriders">A list of overrideds and the objects used to actually perform the override</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal FirstTest As TestCase, ByVal Result As TestResult, ByVal Overriders As List(Of Override))

        Me.FirstTest = FirstTest
        Me.Result = Result
        ' The same list object is handed to every detached link made from this one.
        Me.Overriders = Overriders

    End Sub

#End Region

#Region " Public Functions "

    ''' <summary>
    ''' When True, the first test stops at a debugger break, launching a debugger if none is
    ''' attached.
    ''' </summary>
    Public Property StepIn() As Boolean
        Get
            Return LStepIn
        End Get
        Set(ByVal value As Boolean)
            LStepIn = value
        End Set
    End Property
    Private LStepIn As Boolean

    ''' <summary>
    ''' Executes the test object as the test itself, but shares
    ''' the result objects and overrides with all dependent Link objects
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Test()

        LogManager.EnterMethod(FirstTest.GetType.FullName)

        Dim s As New Stopwatch
        ' Times the whole test including its sub tests. Time is set in Finally, so a throwing
        ' test still gets a time.
        s.Start()

        Try

            'Execute the first test, but delay the testresult processing until afterward
            ExecuteFirstTest()

            SectionOutput(Nothing)

        Catch ex As Exception

            LogManager.SendException(ex)

            SectionOutput(ex)

            ' Added after the summary is written, so the summary's failure count excludes it
            ' and shows "Exceptions: 1" instead. E.g. 3 passes, 1 failure and an exception log
            ' "Failed:  Assertions Run: 4 Passed: 3 Failed: 1 Exceptions: 1", and Fails then
            ' holds 2 items.
            Result.Fails.Add(New ExceptionFailure(ex))

        Finally

            Result.Time = s.Elapsed

        End Try

    End Sub

    Private Sub SectionOutput(ByVal Ex As Exception)

        'For log post-mortem analysis
        Dim sb As New Text.StringBuilder
        Dim c As Drawing.Color
        If Result.Passed And Ex Is Nothing Then
            sb.Append("Passed: ")
            c = Drawing.Color.Green
        Else
            sb.Append("Failed: ")
            c = Drawing.Color.Red
        End If
        sb.Append(" Assertions Run: ")
        sb.Append(Result.Passes + Result.Fails.Count)
        sb.Append(" Passed: ")
        sb.Append(Result.Passes)
        If Result.Fails.Count > 0 Then
            sb.Append(" Failed: ")
            sb.Append(Result.Fails.Count)
        End If
        If Ex IsNot Nothing Then sb.Append(" Exceptions: 1")

        LogManager.ExitMethod(FirstTest, sb.ToString, c)

    End Sub

#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Executes the first test with the current result context
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerStepThrough()> _
    Private Sub ExecuteFirstTest()

        ' Must be set before Test runs, since every assertion goes through Link.
        FirstTest.Link = Me
        If StepIn Then
            If Not Diagnostics.Debugger.IsAttached Then
                Diagnostics.Debugger.Launch()
            End If
            Diagnostics.Debugger.Break()
        End If
        FirstTest.Test()

    End Sub

#End Region

#Region " Public Sub Test Functions "

    ''' <summary>
    ''' Executes a test and shares the result object with the SubTest
    ''' </summary>
    ''' <param name="SubTest">The sub test to execute</param>
    ''' <remarks></remarks>
    <DebuggerStepThrough()> _
    Public Sub ExecuteSubTest(ByVal SubTest As TestBase)

        LogManager.EnterMethod(SubTest.GetType.FullName)

        Try

            ' The sub test's Link now points here, so its assertions share this result.
            SubTest.Link = Me
            SubTest.Test()

        Finally
            ' In Finally so the timing entry is closed even when the sub test throws; the
            ' exception still propagates.
            LogManager.ExitMethod(SubTest.GetType.FullName)

        End Try

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Contains the result common to the tests executed by this instance
    ''' </summary>
    ''' <remarks></remarks>
    Private Result As TestResult

    ''' <summary>
    ''' Contains a list of overrides to apply with respect to tests
    ''' </summary>
    ''' <remarks></remarks>
    Private Overriders As List(Of Override)

    ''' <summary>
    ''' Contains the first test to execute
    ''' </summary>
    ''' <remarks></remarks>
    Private FirstTest As TestCase

#End Region

#Region " Public Functions "

    Public Function GetOverride(Of T As Override)() As T

        ' The first override in list order that is a T, or derives from T, wins.
        For Each o As Override In Overriders

            If TypeOf o Is T Then

                Return CType(o, T)

            End If

        Next

        Return Nothing

    End Function


#End Region

#Region " Detached Links "

    ''' <summary>
    ''' This creates a link that fills the given result instead of this one's, preventing
    ''' failures from propagating to the result of the tests sharing this instance
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CreateDetachedLink(ByVal Result As TestResult) As Link

        ' FirstTest is Nothing here, so this link is only for ExecuteSubTest; Test would
        ' dereference FirstTest.
        Return New Link(Nothing, Result, Overriders)

    End Function

#End Region

#Region " Assertion Functions "

    <DebuggerStepThrough()> _
    Public Sub Fail(ByVal Message As String, ByVal Stack As StackTrace)

        Result.Fails.Add(New Failure(Message, Stack))

    End Sub

    ''' <summary>
    ''' Increments the number of passed assertions by 1
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerStepThrough()> _
    Public Sub Pass()

        Result.Passes += 1

    End Sub

#End Region

End Class
