Imports Xunit
Imports TestFramework.Tests.Samples

Public Class DataTests

    <Fact>
    Public Sub NUnitExportNestsSuitesPerNamespace()
        ' Three tests run under the Run scope and two of them fail: the one that asserts false and
        ' the one that throws.
        Dim Xml As XDocument = XDocument.Load(New Data.NUnit().Export(Run.Samples("Run")))
        Assert.Equal("3", Xml.Root.@total)
        Assert.Equal("2", Xml.Root.@failures)
        Dim Failing As XElement = Xml...<test-case>.Single(Function(E) E.@name = GetType(Samples.Run.Failing).FullName)
        Assert.Equal("always fails", Failing.<failure>.<message>.Value)
        Assert.Contains("Failing.Test", Failing.<failure>.<stack-trace>.Value)
        ' The outermost suite is named "TestFramework.Tests", and under it comes one nested suite
        ' per namespace segment down to Run.
        Assert.Equal({"TestFramework.Tests", "TestFramework", "Tests", "Samples", "Run"},
                     Failing.Ancestors("test-suite").Reverse.Select(Function(S) S.@name))
        ' The Run suite sums the passed assertions of its tests: one each for Passing, Failing and
        ' Throwing gives 3.
        Assert.Equal("3", Failing.Parent.Parent.@asserts)
        ' A type outside any namespace goes into the top suite.
        Dim Loose As New Data.TestRun
        Loose.Add(New Data.TestResult With {.Test = GetType(Global.Unnamespaced)})
        Xml = XDocument.Load(New Data.NUnit().Export(Loose))
        Assert.Equal("Unnamespaced", Xml.Root.<test-suite>.<results>.<test-case>.@name)
    End Sub

    <Fact>
    Public Sub NUnitExportMarksPassingSuitesAndWritesA24HourTime()
        Dim Passed As Data.TestRun = Run.Samples("Run.Passing")
        Passed.Started = New Date(2026, 12, 15, 17, 5, 0)
        Dim Xml As XDocument = XDocument.Load(New Data.NUnit().Export(Passed))
        ' Hour 17 stays 17 rather than becoming 5 with an AM or PM mark.
        Assert.Equal("17:05:00", Xml.Root.@time)
        Assert.All(Xml...<test-suite>, Sub(Suite) Assert.Equal("true", Suite.@success))
    End Sub

    <Fact>
    Public Sub ReportKeepsTheHistoryOfRuns()
        Dim Runner As Executer = Run.Runner("Run.Passing")
        Runner.Test()
        Runner.Test()
        Dim Report As Data.TestRunCollection = Runner.Report
        Report.Add(New Data.TestRun With {.Started = Date.Today.AddDays(-1)})
        ' The added run started yesterday, so LastRun stays the second run at index 1 and not the
        ' run added last.
        Assert.Same(Report(1), Report.LastRun)
        ' Only the two runs made by Test hold the type, so the empty run added by hand does not
        ' count.
        Assert.Equal(2, Report.GetTimesRan(GetType(Samples.Run.Passing)))
        Assert.Same(Report(1)(GetType(Samples.Run.Passing)), Report.GetLastResult(GetType(Samples.Run.Passing)))
        Assert.Null(Report.GetLastResult(GetType(Samples.Run.Failing)))
    End Sub

    <Fact>
    Public Sub AverageTimeDropsOneHighestAndOneLowestAboveTwoSamples()
        Dim History As New Data.TestRunCollection
        For Each Seconds As Integer In {1, 10, 2, 3}
            Dim One As New Data.TestRun
            One.Add(New Data.TestResult With {.Test = GetType(Samples.Run.Passing), .Time = TimeSpan.FromSeconds(Seconds)})
            History.Add(One)
            ' With two samples the plain mean is kept: (1 + 10) / 2 = 5.5 s.
            If History.Count = 2 Then Assert.Equal(TimeSpan.FromSeconds(5.5), History.GetAverageTime(GetType(Samples.Run.Passing)))
        Next
        ' With four samples the highest (10) and the lowest (1) are dropped, leaving (2 + 3) / 2 =
        ' 2.5 s.
        Assert.Equal(TimeSpan.FromSeconds(2.5), History.GetAverageTime(GetType(Samples.Run.Passing)))
        ' A type with no results gives zero rather than an error.
        Assert.Equal(TimeSpan.Zero, History.GetAverageTime(GetType(Samples.Run.Failing)))
    End Sub

    <Fact>
    Public Sub ConfigurationsReadsASectionOfTheProgramsConfig()
        Assert.Equal("true", Data.Configurations.Item("CodeSite")("Debug"))
        Assert.Null(Data.Configurations.Item("Missing"))
    End Sub

End Class
