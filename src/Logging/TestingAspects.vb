Imports System
Imports System.Runtime.Remoting.Contexts
Imports System.Runtime.Remoting.Messaging
Imports System.Collections.Specialized
Imports TestFramework.Data

Namespace Logging
    ''' <summary>
    ''' An aspect that traces called into and out of the class it is applied to
    ''' </summary>
    ''' <remarks></remarks>
    <AttributeUsage(AttributeTargets.Class)> _
    Public Class TracingAttribute
        Inherits ContextAttribute
#Region " Public Methods "

        Public Sub New()
            ' "CallTracing" is the name this context attribute is registered under.
            MyBase.New("CallTracing")
        End Sub

        Public Overrides Sub GetPropertiesForNewContext(ByVal ccm As System.Runtime.Remoting.Activation.IConstructionCallMessage)
            ' Objects created under this attribute get a context that carries TracingProperty,
            ' which supplies a TracingAspect sink for each object.
            ccm.ContextProperties.Add(New TracingProperty())
        End Sub

#End Region
    End Class

    ''' <summary>
    ''' An object class that logs the call and the return to the given log object
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TracingAspect : Implements IMessageSink

#Region " Public Methods "

        Public Sub New(ByVal NextSink As IMessageSink)

            m_next = NextSink

        End Sub

        ''' <summary>
        ''' Indicates that the code is current logging
        ''' </summary>
        ''' <remarks>One flag per thread, so a call on another thread is still traced</remarks>
        <ThreadStatic()> Private Shared Logging As Boolean

        ''' <summary>
        ''' Indicates if the actual parameters should be logged
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared LogParams As Boolean = _
            CType(Configurations.Item("CodeSite")("Debug"), Boolean)

        ''' <summary>
        ''' Indicates if the return should be logged
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared LogReturn As Boolean = LogParams

#End Region

#Region " Private Instance Fields "

        ' Reference to next message sink in the chain.  This will be
        ' set when the sink is instantiated
        Private m_next As IMessageSink

        ''' <summary>
        ''' The name of the type and the method called
        ''' </summary>
        ''' <remarks></remarks>
        Private m_typeAndName As String

#End Region

#Region " IMessageSink Implementations "

        ''' <summary>
        ''' Returns the next message sink in the chain
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property NextSink() As IMessageSink Implements IMessageSink.NextSink
            Get
                Return m_next
            End Get
        End Property

        ''' <summary>
        ''' Handles a synchronous Message
        ''' </summary>
        ''' <param name="msg"></param>
        ''' <returns></returns>
        ''' <remarks>We ignore any calls that we are inside of</remarks>
        Public Function SyncProcessMessage(ByVal msg As IMessage) As IMessage Implements IMessageSink.SyncProcessMessage

            ' Logging is shared by every sink on this thread. While arguments or a return value
            ' are being formatted, any calls they make into traced objects pass straight through
            ' untraced instead of recursing into the log.
            If Not Logging Then PreProcess(msg)

            ' The call is always forwarded. An exception thrown by the target comes back inside
            ' the return message rather than being thrown here.
            Dim Ret As IMessage = m_next.SyncProcessMessage(msg)

            If Not Logging Then PostProcess(msg, Ret)

            Return Ret

        End Function

        ''' <summary>
        ''' Inherited from IMessageSink.  Exists for completeness, we not expect 
        ''' that we will need to process Asynchronous Messages and we do not
        ''' handle them here.
        ''' </summary>
        ''' <param name="Msg"></param>
        ''' <param name="ReplySink"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function AsyncProcessMessage( _
                ByVal Msg As IMessage, ByVal ReplySink As IMessageSink) As IMessageCtrl _
                Implements IMessageSink.AsyncProcessMessage

            ' Should never be called
            Throw New InvalidOperationException

        End Function

        ''' <summary>
        ''' Logs information about the call
        ''' </summary>
        ''' <param name="Msg"></param>
        ''' <remarks></remarks>
        Private Sub PreProcess(ByVal Msg As IMessage)

            'Only enter method calls
            If Not TypeOf Msg Is IMethodMessage Then Return

            ' Now, log if we can
            Dim MsgMethod As IMethodMessage = CType(Msg, IMethodMessage)

            'Get the real object
            Dim Type As Type = Type.GetType(MsgMethod.TypeName)
            ' PostProcess builds the same name from its own message, as a nested call overwrites
            ' this field.
            m_typeAndName = Type.Name & "." & MsgMethod.MethodName

            LogManager.EnterMethod(m_typeAndName)

            ' Get parameters
            If LogParams AndAlso MsgMethod.ArgCount > 0 Then

                ' Set before ToString runs on the arguments, because those calls may themselves
                ' enter traced objects.
                Logging = True

                Try

                    Dim s As New StringCollection

                    For i As Integer = 0 To MsgMethod.ArgCount - 1
                        ' Nothing arguments are written as "NULL" instead of calling ToString on
                        ' them; e.g. (Count=3, Name=Nothing) gives "Count = 3" and "Name = NULL".
                        If MsgMethod.GetArg(i) Is Nothing Then
                            s.Add(MsgMethod.GetArgName(i) & " = NULL")
                        Else
                            s.Add(MsgMethod.GetArgName(i) & " = " & _
                                  MsgMethod.GetArg(i).ToString())
                        End If
                    Next

                    LogManager.SendCollection("Params", s)

                Finally

                    ' Reset in Finally so that a throwing ToString does not leave tracing switched
                    ' off for every object.
                    Logging = False

                End Try

            End If

        End Sub

        ''' <summary>
        ''' Logs information about the return
        ''' </summary>
        ''' <param name="Msg"></param>
        ''' <param name="MsgReturn"></param>
        ''' <remarks></remarks>
        Private Sub PostProcess(ByVal Msg As IMessage, ByVal MsgReturn As IMessage)

            ' Messages that are not method calls were not entered in PreProcess, so they get no
            ' exit either.
            If TypeOf Msg Is IMethodMessage = False Then Return
            If TypeOf MsgReturn Is IMethodReturnMessage = False Then Return

            Dim RetMsg As IMethodReturnMessage = CType(MsgReturn, IMethodReturnMessage)
            Dim MsgMethod As IMethodMessage = CType(Msg, IMethodMessage)

            'Log if there was an exception
            If RetMsg.Exception IsNot Nothing Then LogManager.SendException(RetMsg.Exception)

            'Log the return if we are set to do so
            If LogReturn Then

                Logging = True

                Try

                    If RetMsg.ReturnValue IsNot Nothing Then

                        ' Value types and strings are written inline as text; any other object is
                        ' passed whole to Send.
                        If RetMsg.ReturnValue.GetType.IsValueType Or TypeOf RetMsg.ReturnValue Is String Then
                            LogManager.SendMsg("Return " & RetMsg.ReturnValue.ToString)
                        Else
                            LogManager.Send("Return", RetMsg.ReturnValue)
                        End If

                    End If

                Finally

                    Logging = False

                End Try

            End If

            ' This sits outside the LogReturn branch, so every entered call is exited whether or
            ' not return values are logged.
            LogManager.ExitMethod(Type.GetType(MsgMethod.TypeName).Name & "." & MsgMethod.MethodName)

        End Sub

#End Region

    End Class

    ''' <summary>
    ''' The property to add to the context
    ''' </summary>
    ''' <remarks></remarks>
    <DebuggerStepThrough()> _
    Public Class TracingProperty : Implements IContextProperty, IContributeObjectSink

#Region " IContextProperty Implementation "

        Public Function GetObjectSink(ByVal o As System.MarshalByRefObject, ByVal NextSink As System.Runtime.Remoting.Messaging.IMessageSink) As System.Runtime.Remoting.Messaging.IMessageSink Implements System.Runtime.Remoting.Contexts.IContributeObjectSink.GetObjectSink
            ' A new sink is created per object, so m_typeAndName is never shared between objects.
            Return New TracingAspect(NextSink)
        End Function

        Public ReadOnly Property Name() As String Implements System.Runtime.Remoting.Contexts.IContextProperty.Name
            Get
                Return "CallTracingProperty"
            End Get
        End Property

#End Region

#Region " IContextProperty Implementation "

        Public Sub Freeze(ByVal newContext As System.Runtime.Remoting.Contexts.Context) Implements System.Runtime.Remoting.Contexts.IContextProperty.Freeze

        End Sub

        ''' <summary>
        ''' Any context is accepted.
        ''' </summary>
        Public Function IsNewContextOK(ByVal newCtx As System.Runtime.Remoting.Contexts.Context) As Boolean Implements System.Runtime.Remoting.Contexts.IContextProperty.IsNewContextOK

            Return True

        End Function

#End Region

    End Class

End Namespace
