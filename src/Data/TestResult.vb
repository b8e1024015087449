' Holds the outcome of one test type within a run: its elapsed time, the number of passing
' assertions and the recorded failures, from which the pass state is derived.
Namespace Data
    Public Class TestResult
        Public Time As TimeSpan
        Private LTest As Type
        Property Test() As Type
            Get
                Return LTest
            End Get
            Set(ByVal value As Type)
                LTest = value
            End Set
        End Property
        Private LFails As New Collections.ObjectModel.Collection(Of Failure)
        ReadOnly Property Fails() As Collections.ObjectModel.Collection(Of Failure)
            Get
                Return LFails
            End Get
        End Property
        Private LPasses As Integer
        Property Passes() As Integer
            Get
                Return LPasses
            End Get
            Set(ByVal value As Integer)
                LPasses = value
            End Set
        End Property
        ''' <summary>
        ''' True exactly when no failure was recorded; the pass count plays no part.
        ''' </summary>
        ReadOnly Property Passed() As Boolean
            Get
                Return Fails.Count = 0
            End Get
        End Property
    End Class
End Namespace
