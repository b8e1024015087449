Imports Xunit

' LogManager and the call tracing hold shared state.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Run

    ''' <summary>Runs the sample tests under Samples.Scope, a namespace or a type, and returns the run.</summary>
    Function Samples(ByVal Scope As String) As Data.TestRun
        Dim Runner As New Executer(GetType(Run).Assembly)
        Runner.TestFinder = New TypeFinder(Of TestCase)(Runner.Assembly, "TestFramework.Tests.Samples." & Scope)
        Runner.Test()
        Return Runner.Report.LastRun
    End Function

End Module
