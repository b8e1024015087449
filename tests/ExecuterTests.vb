Imports System.Reflection
Imports System.Reflection.Emit
Imports Xunit
Imports TestFramework.Tests.Samples

Public Class ExecuterTests

    <Fact>
    Public Sub EachAssertionRecordsOnePassOrOneFailure()
        Dim Result As Data.TestRun = Run.Samples("Assertions")
        Assert.Empty(Result(GetType(Assertions.AllPass)).Fails.Select(Function(F) F.Message))
        ' AllPass makes twelve assertions, and each one records exactly one pass.
        Assert.Equal(12, Result(GetType(Assertions.AllPass)).Passes)
        Dim Failed As Data.TestResult = Result(GetType(Assertions.AllFail))
        Assert.Equal(0, Failed.Passes)
        ' A failed assertion does not stop the test, so all nine are recorded. Each message is the
        ' given text, then " Expected: ", then the values and the operator, with Nothing printed
        ' as empty; Assert(False) with no text gives "Assertion Failed".
        Assert.Equal({"Assertion Failed", "Flag Expected: False = True", "Count Expected: 3 = 4", " Expected: a <> a",
                      " Expected: 1 = ", " Expected:  <> ", " Expected: 1 Is Nothing", " Expected: 10 > 9.5", "Order Expected: 2 < 1"},
                     Failed.Fails.Select(Function(F) F.Message))
        ' File and Stack locate the failing assertion in the sample source.
        Assert.EndsWith("Samples.vb", Failed.Fails(0).File)
        Assert.Contains("AllFail.Test", Failed.Fails(0).Stack)
    End Sub

    <Fact>
    Public Sub ExecuterRunsEachFoundTestIntoOneRun()
        Dim Runner As Executer = Run.Runner("Run")
        Dim Progress As New List(Of Double)
        AddHandler Runner.StateChanged, Sub()
                                            Progress.Add(Runner.PercentCompleate)
                                            ' A call during the run is ignored.
                                            If Runner.Executing Then Runner.Test()
                                        End Sub
        Runner.Test()
        Assert.Equal(1, Runner.Report.Count)
        Dim Result As Data.TestRun = Runner.Report.LastRun
        ' Of the five sample classes under Run, NeedsArgument (no parameterless constructor) and
        ' Unfinished (MustInherit) are skipped, which leaves 3.
        Assert.Equal(3, Result.Count)
        Assert.True(Result(GetType(Samples.Run.Passing)).Passed)
        Assert.True(Result(GetType(Samples.Run.Passing)).Time > TimeSpan.Zero)
        Assert.Equal("always fails", Result(GetType(Samples.Run.Failing)).Fails.Single.Message)
        Dim Thrown As Data.TestResult = Result(GetType(Samples.Run.Throwing))
        ' The pass made before the throw is kept, and the exception is recorded as one
        ' ExceptionFailure carrying its message.
        Assert.Equal(1, Thrown.Passes)
        Assert.IsType(Of ExceptionFailure)(Thrown.Fails.Single)
        Assert.Equal("thrown inside a test", Thrown.Fails.Single.Message)
        ' With three tests the percentage starts at 0, rises by a third after each test, and 100
        ' is reported twice at the end.
        Assert.Equal({0, 1 / 3 * 100, 2 / 3 * 100, 100, 100}, Progress)
    End Sub

    <Fact>
    Public Sub TestFinderChoosesANamespaceOrOneType()
        Dim Result As Data.TestRun = Run.Samples("Run.Failing")
        Assert.Equal(GetType(Samples.Run.Failing), Result.Single.Test)
        ' Scopes match whole namespace segments, so "Samples.Ru" finds nothing even though
        ' Samples.Run exists.
        Dim Prefix As New TypeFinder(Of TestCase)(GetType(Run).Assembly, "TestFramework.Tests.Samples.Ru")
        Assert.Empty(Prefix.GetTypes)
    End Sub

    <Fact>
    Public Sub SubTestsShareTheResultAndFailSubTestExpectsAFailure()
        ' Only Parent is found, because Child and ThrowingChild derive TestBase.
        Dim Result As Data.TestResult = Run.Samples("SubTests").Single
        Assert.Equal(1, Result.Passes)
        ' Only the passing sub test adds a pass. A FailSubTest whose child fails or throws adds
        ' nothing, and the last one, whose child passes, adds the single failure.
        Assert.Equal("Sub Test " & GetType(SubTests.Child).FullName & " did not fail", Result.Fails.Single.Message)
    End Sub

    <Fact>
    Public Sub OverridesStartInOrderAndWrapEachTestInATransaction()
        RecordingOverride.Events.Clear()
        Dim Result As Data.TestResult = Run.Samples("Overrides").Single
        Assert.Equal(2, Result.Passes)
        Assert.Empty(Result.Fails)
        ' Starts and enters follow dependency order, and rollbacks and stops keep that same order
        ' instead of reversing it.
        Assert.Equal({"start BaseOverride", "start DependentOverride",
                      "enter BaseOverride", "enter DependentOverride",
                      "rollback BaseOverride", "rollback DependentOverride",
                      "stop BaseOverride", "stop DependentOverride"}, RecordingOverride.Events)
    End Sub

    <Fact>
    Public Sub OverrideChecksKeysAndStatesAndDisposeRollsBackAndStops()
        Dim Key As New Object
        Dim Ov As New BaseOverride
        ' Stopping before a start, starting twice, entering with another key and stopping inside a
        ' transaction are all refused; Dispose both rolls back and stops.
        Assert.Throws(Of InvalidOperationException)(Sub() Ov.StopOverride(Key))
        Ov.StartOverride(Key)
        Assert.Throws(Of InvalidOperationException)(Sub() Ov.StartOverride(Key))
        Assert.Throws(Of ArgumentException)(Sub() Ov.EnterTransaction(New Object, Nothing))
        Ov.EnterTransaction(Key, Nothing)
        Assert.Throws(Of InvalidOperationException)(Sub() Ov.StopOverride(Key))
        Ov.Dispose()
        Assert.False(Ov.InTransaction)
        Assert.False(Ov.Overriding)
    End Sub

    <Fact>
    Public Sub CircularOverrideDependencyIsRefused()
        Dim Builder As AssemblyBuilder = AppDomain.CurrentDomain.DefineDynamicAssembly(New AssemblyName("Circular"), AssemblyBuilderAccess.Run)
        Dim Types As ModuleBuilder = Builder.DefineDynamicModule("Circular")
        For Each Base As Type In {GetType(CircularA), GetType(CircularB)}
            ' Each concrete subclass gets a public default constructor, so the Executer can create
            ' it.
            Dim Concrete As TypeBuilder = Types.DefineType(Base.Name & "Override", TypeAttributes.Public, Base)
            Concrete.DefineDefaultConstructor(MethodAttributes.Public)
            Concrete.CreateType()
        Next
        Dim Circular As New Executer(Builder)
        ' The circular dependency surfaces as an InvalidOperationException that wraps an
        ' ArgumentException.
        Dim Refused As Exception = Assert.Throws(Of InvalidOperationException)(Sub() Circular.Test())
        Assert.IsType(Of ArgumentException)(Refused.InnerException)
        ' A refused run leaves the Executer free to run again.
        Assert.False(Circular.Executing)
    End Sub

End Class
