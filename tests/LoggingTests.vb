Imports Xunit
Imports TestFramework.Logging

''' <summary>Keeps what reaches the log while it is listening.</summary>
Class LogCapture
    Inherits TraceListener

    Public ReadOnly Text As New Text.StringBuilder

    Sub New()
        ' It registers in the constructor and is removed in Dispose, so a Using block bounds
        ' exactly what is captured.
        Trace.Listeners.Add(Me)
    End Sub

    Public Overrides Sub Write(ByVal Message As String)
        Text.Append(Message)
    End Sub

    Public Overrides Sub WriteLine(ByVal Message As String)
        Text.AppendLine(Message)
    End Sub

    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' It is removed first, so Trace stops writing to it before the base listener is disposed.
        Trace.Listeners.Remove(Me)
        MyBase.Dispose(Disposing)
    End Sub

End Class

Public Class LoggingTests

    <Fact>
    Public Sub ARunLogsFailuresSummariesExceptionsAndTotals()
        Using Log As New LogCapture
            Run.Samples("Run")
            Dim Text As String = Log.Text.ToString
            Assert.Contains("Crimson: always fails", Text)
            ' Each test logs a summary led by Red when it failed or Green when it passed, with
            ' counts of assertions run, passed and failed; failure messages are led by Crimson.
            Assert.Contains("Red: Failed:  Assertions Run: 2 Passed: 1 Failed: 1", Text)
            Assert.Contains("Green: Passed:  Assertions Run: 1 Passed: 1", Text)
            Assert.Contains("System.InvalidOperationException: thrown inside a test", Text)
            ' The run ends with a total line that counts tests, not assertions.
            Assert.Contains("3 tests run, 1 passed, 2 failed", Text)
        End Using
    End Sub

    <Fact>
    Public Sub SendingMembersWriteToTheLog()
        Using Log As New LogCapture
            LogManager.SendMsg("a < b & c")
            LogManager.SendCollection("Items", {"one", "two"})
            LogManager.SendError("broken")
            Dim Lines As String() = Log.Text.ToString.Split({Environment.NewLine}, StringSplitOptions.None)
            ' SendMsg escapes & and < as XML entities; SendCollection writes its name and then
            ' each item on its own line.
            Assert.Equal({"a &lt; b &amp; c", "Items", "one", "two"}, Lines.Take(4))
            ' SendError goes out as a trace error event, so the line ends with the event type, id
            ' 0 and the text.
            Assert.EndsWith("Error: 0 : broken", Lines(4))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigReadsTheCodeSiteSection()
        Assert.True(LogManager.ConfigBool("Debug"))
        Assert.Equal("true", LogManager.ConfigString("Debug"))
        Assert.Equal("default", LogManager.ConfigString("Missing", "default"))
        ' The value "true" is not an integer, so ConfigInt falls back to the given default of 5.
        Assert.Equal(5, LogManager.ConfigInt("Debug", 5))
    End Sub

    <Fact>
    Public Sub TheProfileHoldsEachTestAndTheTimingsStayBalanced()
        Run.Samples("Run.Passing")
        ' Each entry has been closed, so an exit with no entry left records nothing.
        LogManager.ExitMethod("Unentered")
        Using Log As New LogCapture
            LogManager.SendProfile()
            ' The profile names each entered test by its full type name followed by ": ".
            Assert.Contains(GetType(Samples.Run.Passing).FullName & ": ", Log.Text.ToString)
            Assert.DoesNotContain("Unentered", Log.Text.ToString)
        End Using
    End Sub

    <Fact>
    Public Sub TracedCallsLogTheirArgumentsReturnsAndExceptions()
        ' It is made before the capture starts, so its construction does not appear in the
        ' expected lines.
        Dim Runner As New Executer(GetType(Run).Assembly)
        Using Log As New LogCapture
            Runner.StepIn = False
            Dim Percent As Double = Runner.PercentCompleate
            Dim Report As Data.TestRunCollection = Runner.Report
            Assert.Throws(Of InvalidOperationException)(Sub() Call New Samples.SubTests.ThrowingChild().Test())
            ' Properties are logged as get_ and set_ methods. A setter lists its Params, a getter
            ' its Return value, and an object return lists its members; a thrown exception is
            ' logged after Enter with no Exit line.
            Assert.Equal({"Enter: Executer.set_StepIn", "Params", "value = False", "Exit: Executer.set_StepIn",
                          "Enter: Executer.get_PercentCompleate", "Return 0", "Exit: Executer.get_PercentCompleate",
                          "Enter: Executer.get_Report", "Return", "LastRun: ", "Count: 0", "Exit: Executer.get_Report",
                          "Enter: ThrowingChild.Test", "System.InvalidOperationException: thrown inside a sub test"},
                         Log.Text.ToString.Split({Environment.NewLine}, StringSplitOptions.None).Take(14))
        End Using
    End Sub

End Class
