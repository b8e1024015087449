' The test cases and overrides that the tests run through an Executer, one namespace a scope.

Namespace Samples.Assertions

    Public Class AllPass
        Inherits TestCase
        Public Overrides Sub Test()
            Assert(True)
            Assert(True, "message")
            AssertIsTrue(True)
            AssertIsFalse(False, "message")
            ' A Long 5 and an Integer 5 count as equal.
            AssertIsEqual(5L, 5)
            ' Two Nothing values count as equal, and further down Nothing differs from 1.
            AssertIsEqual(Nothing, Nothing, "message")
            AssertNotEqual(1, 2)
            AssertNotEqual(Nothing, 1, "message")
            AssertIsNothing(Nothing)
            AssertNotNothing(Me, "message")
            AssertGreater(2.5, 1)
            AssertLess(1.5, 2, "message")
        End Sub
    End Class

    Public Class AllFail
        Inherits TestCase
        Public Overrides Sub Test()
            ' Each line here fails, yet the test goes on, so every line records a failure with the
            ' message the Executer tests expect.
            Assert(False)
            AssertIsTrue(False, "Flag")
            AssertIsEqual(3, 4, "Count")
            AssertNotEqual("a", "a")
            ' Nothing prints as empty text, giving the message " Expected: 1 = ".
            AssertIsEqual(1, Nothing)
            AssertNotEqual(Nothing, Nothing)
            AssertIsNothing(1)
            AssertGreater(10, 9.5)
            AssertLess(2, 1, "Order")
        End Sub
    End Class

End Namespace

Namespace Samples.Run

    Public Class Passing
        Inherits TestCase
        Public Overrides Sub Test()
            AssertIsTrue(True)
        End Sub
    End Class

    Public Class Failing
        Inherits TestCase
        Public Overrides Sub Test()
            ' The failed assertion does not end the test, so the next line still records a pass.
            Assert(False, "always fails")
            AssertIsTrue(True)
        End Sub
    End Class

    Public Class Throwing
        Inherits TestCase
        Public Overrides Sub Test()
            AssertIsTrue(True)
            ' The pass above is recorded before the exception ends the test.
            Throw New InvalidOperationException("thrown inside a test")
        End Sub
    End Class

    ''' <summary>
    ''' This type has no parameterless constructor and cannot be created, so a run over Samples.Run
    ''' leaves it out; the MustInherit class below is left out too.
    ''' </summary>
    Public Class NeedsArgument
        Inherits TestCase
        Public Sub New(ByVal Argument As Integer)
        End Sub
        Public Overrides Sub Test()
        End Sub
    End Class

    Public MustInherit Class Unfinished
        Inherits TestCase
    End Class

End Namespace

Namespace Samples.SubTests

    Public Class Parent
        Inherits TestCase
        ''' <summary>
        ''' ExecuteSubTest expects the sub test to pass, while FailSubTest expects it to fail and
        ''' counts a thrown exception as that failure.
        ''' </summary>
        Public Overrides Sub Test()
            ExecuteSubTest(New Child(True))
            FailSubTest(New Child(False))
            FailSubTest(New ThrowingChild)
            ' This child passes, so FailSubTest records a "did not fail" failure that names the
            ' child's type.
            FailSubTest(New Child(True))
        End Sub
    End Class

    ''' <summary>
    ''' Derives TestBase, so it runs only as a sub test and never on its own.
    ''' </summary>
    Public Class Child
        Inherits TestBase
        Private Passes As Boolean
        Public Sub New(ByVal Passes As Boolean)
            Me.Passes = Passes
        End Sub
        Public Overrides Sub Test()
            AssertIsTrue(Passes)
        End Sub
    End Class

    Public Class ThrowingChild
        Inherits TestBase
        Public Overrides Sub Test()
            Throw New InvalidOperationException("thrown inside a sub test")
        End Sub
    End Class

End Namespace

Namespace Samples.Overrides

    Public Class UsesOverride
        Inherits TestCase
        Public Overrides Sub Test()
            ' The Executer started this override and entered its transaction before calling Test,
            ' so the override is found and InTransaction is true.
            Dim Dependent As DependentOverride = GetOverride(Of DependentOverride)()
            AssertNotNothing(Dependent)
            AssertIsTrue(Dependent.InTransaction)
        End Sub
    End Class

End Namespace

Namespace Samples

    ''' <summary>Records each step of every override in Events.</summary>
    Public MustInherit Class RecordingOverride
        Inherits Override
        ''' <summary>
        ''' All recording overrides share this list, so tests clear it before a run; otherwise it
        ''' keeps growing.
        ''' </summary>
        Public Shared Events As New List(Of String)
        Private Sub Record(ByVal Action As String)
            ' The concrete type's name is recorded, giving entries such as "enter
            ' DependentOverride".
            Events.Add(Action & " " & Me.GetType.Name)
        End Sub
        Protected Overrides Sub StartOverrideInternal()
            Record("start")
        End Sub
        Protected Overrides Sub StopOverrideInternal()
            Record("stop")
        End Sub
        Protected Overrides Sub EnterTransactionInternal()
            Record("enter")
        End Sub
        Protected Overrides Sub RollbackTransactionInternal()
            Record("rollback")
        End Sub
    End Class

    ''' <summary>
    ''' Starts and enters after BaseOverride, on which it depends.
    ''' </summary>
    <OverrideDependency(GetType(BaseOverride))>
    Public Class DependentOverride
        Inherits RecordingOverride
    End Class

    Public Class BaseOverride
        Inherits RecordingOverride
    End Class

    ''' <summary>Depend on each other; only concrete subclasses made at run time are found.</summary>
    <OverrideDependency(GetType(CircularB))>
    Public MustInherit Class CircularA
        Inherits RecordingOverride
    End Class

    <OverrideDependency(GetType(CircularA))>
    Public MustInherit Class CircularB
        Inherits RecordingOverride
    End Class

End Namespace

Namespace Global

    ' A type outside any namespace, for the export.
    Public Class Unnamespaced
    End Class

End Namespace
