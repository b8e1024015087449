Imports TestFramework

Namespace Arithmetic

    ''' <summary>
    ''' Derives TestCase, so the Executer finds and runs it, and each assertion below records one
    ''' pass or one failure in its result.
    ''' </summary>
    Public Class AdditionTest
        Inherits TestCase
        Public Overrides Sub Test()
            AssertIsEqual(2 + 2, 4)
            AssertGreater(3, 2.5, "three is more than two and a half")
            ' GetOverride returns the Clock instance that the Executer started for the run.
            AssertNotNothing(GetOverride(Of Clock)(), "the clock override reaches the test")
        End Sub
    End Class

    Public Class DivisionTest
        Inherits TestCase
        Public Overrides Sub Test()
            AssertIsEqual(7 \ 2, 3.5, "integer division keeps the fraction")
            ' The sub test's assertions count in DivisionTest's own result rather than in a result
            ' of their own.
            ExecuteSubTest(New RemainderTest)
        End Sub
    End Class

    ''' <summary>
    ''' Derives TestBase rather than TestCase, so the finder never runs it as a test on its own; it
    ''' runs only through ExecuteSubTest.
    ''' </summary>
    Public Class RemainderTest
        Inherits TestBase
        Public Overrides Sub Test()
            AssertIsEqual(7 Mod 2, 1)
        End Sub
    End Class

End Namespace

''' <summary>Started first; AdditionTest reaches it with GetOverride.</summary>
Public Class Clock
    Inherits Override
    ''' <summary>
    ''' Clock has no OverrideDependency, so it starts before Counter; stops keep the same order,
    ''' printing "stop Clock" before "stop Counter".
    ''' </summary>
    Protected Overrides Sub StartOverrideInternal()
        Console.WriteLine("  start Clock")
    End Sub
    Protected Overrides Sub StopOverrideInternal()
        Console.WriteLine("  stop Clock")
    End Sub
    Protected Overrides Sub EnterTransactionInternal()
    End Sub
    Protected Overrides Sub RollbackTransactionInternal()
    End Sub
End Class

''' <summary>Counts the tests it wraps; starts after Clock.</summary>
<OverrideDependency(GetType(Clock))>
Public Class Counter
    Inherits Override
    ''' <summary>
    ''' Rises each time a transaction is entered around a test, and a rollback never resets it, so
    ''' it totals the tests seen since the start.
    ''' </summary>
    Public Count As Integer
    Protected Overrides Sub StartOverrideInternal()
        Console.WriteLine("  start Counter")
    End Sub
    Protected Overrides Sub StopOverrideInternal()
        Console.WriteLine("  stop Counter after {0} tests", Count)
    End Sub
    Protected Overrides Sub EnterTransactionInternal()
        Count += 1
    End Sub
    Protected Overrides Sub RollbackTransactionInternal()
    End Sub
End Class

Module Program

    Function Main(ByVal Args As String()) As Integer
        Dim Output As String = If(Args.Length > 0, Args(0), "results.xml")
        Dim Runner As New Executer(GetType(Program).Assembly)
        ' The event fires before the first test and after each one; with three tests it reports 0,
        ' 33.3, 66.7, 100 and then 100 again.
        AddHandler Runner.StateChanged, Sub(Sender, E) Console.WriteLine("Progress: {0}%", Runner.PercentCompleate)
        Runner.Test()

        Dim Run As Data.TestRun = Runner.Report.LastRun
        Console.WriteLine("{0} tests: {1} passed, {2} failed", Run.Count, Run.Passes, Run.Fails)
        For Each Result As Data.TestResult In Run
            Console.WriteLine("{0}: {1}, {2} passes, {3} ms", Result.Test.FullName, If(Result.Passed, "passed", "failed"), Result.Passes, Result.Time.TotalMilliseconds)
            For Each Failure As Failure In Result.Fails
                Console.WriteLine("  {0} ({1})", Failure.Message, Failure.File)
            Next
        Next

        ' Export returns a stream of NUnit XML, File.Create replaces any existing file, and Using
        ' closes both streams.
        Using Xml As IO.Stream = New Data.NUnit().Export(Run), File As IO.Stream = IO.File.Create(Output)
            Xml.CopyTo(File)
        End Using
        Console.WriteLine("Results written to {0}", Output)
        Return 0
    End Function

End Module
