Imports Xunit

' LogManager and the call tracing hold shared state.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Run

    ''' <summary>An Executer over the sample tests under Samples.Scope, a namespace or a type.</summary>
    Function Runner(ByVal Scope As String) As Executer
        Runner = New Executer(GetType(Run).Assembly)
        Runner.TestFinder = New TypeFinder(Of TestCase)(Runner.Assembly, "TestFramework.Tests.Samples." & Scope)
    End Function

    ''' <summary>Runs the sample tests under Samples.Scope and returns the run.</summary>
    Function Samples(ByVal Scope As String) As Data.TestRun
        Dim Scoped As Executer = Runner(Scope)
        Scoped.Test()
        Return Scoped.Report.LastRun
    End Function

End Module
