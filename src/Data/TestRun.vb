' Collects the results of one execution, keyed by test type, and recomputes run-wide counts from
' them on every read. Started is stamped when the object is created, and the caller fills in
' RunTime afterwards.
Namespace Data
    Public Class TestRun
        Inherits Collections.ObjectModel.Collection(Of TestResult)
        Public Started As Date = Date.Now
        Public RunTime As TimeSpan
        ''' <summary>
        ''' Add also goes through here. A second result for the same test type is rejected, because
        ''' lookup by type returns only the first match.
        ''' </summary>
        Protected Overrides Sub InsertItem(ByVal Index As Integer, ByVal Item As TestResult)
            If Me(Item.Test) Is Nothing Then
                MyBase.InsertItem(Index, Item)
            Else
                Throw New ArgumentException("TestResults for the same test can not be in the same TestRun", "Item")
            End If
        End Sub

        ''' <summary>
        ''' Linear search comparing Type references, returning Nothing when the test is absent.
        ''' </summary>
        Default Overloads ReadOnly Property Item(ByVal Key As Type) As TestResult
            Get
                For Each Result As TestResult In Me
                    If Result.Test Is Key Then Return Result
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Each result is either passed or failed, so Passes plus Fails always equals Count.
        ''' </summary>
        ReadOnly Property Passes() As Integer
            Get
                For Each Result As TestResult In Me
                    If Result.Passed Then Passes += 1
                Next
            End Get
        End Property

        ReadOnly Property Fails() As Integer
            Get
                For Each Result As TestResult In Me
                    If Not Result.Passed Then Fails += 1
                Next
            End Get
        End Property

        ReadOnly Property PassedAssertions() As Integer
            Get
                For Each Result As TestResult In Me
                    PassedAssertions += Result.Passes
                Next
            End Get
        End Property

        ReadOnly Property FailedAssertions() As Integer
            Get
                For Each Result As TestResult In Me
                    FailedAssertions += Result.Fails.Count
                Next
            End Get
        End Property
    End Class
End Namespace
