' Collects the concrete classes of an assembly that derive from T and have a public parameterless
' constructor. When FullName is given, only the type with that name, or types lying under it, are
' kept. CreateTypes takes the list from GetTypes and calls each type's constructor, so both apply
' the same filter.
Imports System.Reflection
Imports TestFramework.Logging

''' <summary>
''' Finds and creates the types of an assembly that derive from the given type
''' </summary>
''' <remarks></remarks>
Public Class TypeFinder(Of T)

#Region " Constructor "

    Public Sub New(ByVal Asm As Assembly)

        LAssembly = Asm

    End Sub

    Public Sub New(ByVal Asm As Assembly, ByVal FullName As String)

        LAssembly = Asm
        LFullName = FullName

    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property Assembly() As Assembly
        Get
            Return LAssembly
        End Get
    End Property
    Private LAssembly As Assembly

    Public ReadOnly Property FullName() As String
        Get
            Return LFullName
        End Get
    End Property
    Private LFullName As String

#End Region

#Region " Public Methods "

    Public Function CreateTypes() As List(Of T)

        Dim Result As New List(Of T)
        Dim Ctor As ConstructorInfo

        For Each FoundType As Type In GetTypes()

            Ctor = FoundType.GetConstructor(New Type() {})

            If Ctor IsNot Nothing Then

                Try

                    ' A constructor that throws arrives wrapped in TargetInvocationException. It
                    ' is logged and rethrown, so one failing type makes the whole call fail and no
                    ' partial list is returned.
                    Result.Add(CType(Ctor.Invoke(New Object() {}), T))

                Catch ex As TargetInvocationException

                    LogManager.SendException(ex)
                    Throw

                End Try

            End If

        Next

        Return Result

    End Function

    Public Function GetTypes() As List(Of Type)

        Dim Result As New List(Of Type)
        Dim Ctor As ConstructorInfo

        Try

            For Each FoundType As Type In Assembly.GetTypes()

                ' A Nothing or empty FullName applies no name filter.
                If String.IsNullOrEmpty(FullName) OrElse MatchesFullName(FoundType, FullName) Then

                    ' T itself is left out, because IsSubclassOf is false when a type is compared
                    ' with itself.
                    If FoundType.IsClass And Not FoundType.IsAbstract And FoundType.IsSubclassOf(GetType(T)) Then

                        Ctor = FoundType.GetConstructor(New Type() {})

                        If Ctor IsNot Nothing Then Result.Add(FoundType)

                    End If

                End If

            Next

        Catch ex As Exception

            Throw

        End Try

        Return Result

    End Function

#End Region

#Region " Private Methods "

    Private Function MatchesFullName(ByVal CandidateType As Type, ByVal FullName As String) As Boolean

        If CandidateType.FullName = FullName Then Return True

        ' Type.Delimiter is ".", so a filter of "A.B" matches A.B and A.B.C but not A.BC, nor a
        ' nested type whose full name is A.B+Inner.
        Return CandidateType.FullName.StartsWith(FullName & Type.Delimiter)

    End Function

#End Region

End Class
