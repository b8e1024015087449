' Records a test failure as a message, the full stack trace text and the source file of the first
' frame outside the framework's assembly. ExceptionFailure builds one from an exception's own
' stack.
Imports System.Diagnostics

<Serializable()>
Public Class Failure
    Private LMessage As String
    ReadOnly Property Message() As String
        Get
            Return LMessage
        End Get
    End Property
    Private LStack As String
    ReadOnly Property Stack() As String
        Get
            Return LStack
        End Get
    End Property
    Private LFile As String
    ReadOnly Property File() As String
        Get
            Return LFile
        End Get
    End Property
    Sub New(ByVal Message As String, ByVal Stack As StackTrace)
        LMessage = Message
        LStack = Stack.ToString
        ' Skips leading frames from the assembly defining TestCase so File points at test code.
        ' File is Nothing when the frame carries no file information.
        Dim X As Integer = 0
        Do
            If Stack.GetFrame(X).GetMethod().DeclaringType.Assembly Is GetType(TestCase).Assembly Then
                X += 1
            Else
                Exit Do
            End If
        Loop
        LFile = Stack.GetFrame(X).GetFileName
    End Sub
End Class
<Serializable()>
Public Class ExceptionFailure
    Inherits Failure
    Sub New(ByVal Ex As Exception)
        MyBase.New(Ex.Message, New Diagnostics.StackTrace(Ex, True))
    End Sub
End Class
