Imports System.Reflection

Imports System.Collections
Imports TestFramework.Data


Namespace Logging

    ''' <summary>
    ''' Masks the underlying logging system
    ''' </summary>
    ''' <remarks></remarks>
    Public Class LogManager

#Region " Internal Private classes"

        ''' <summary>
        ''' Contains the logic to make up the time profile
        ''' </summary>
        ''' <remarks></remarks>
        Private Class TimeProfileItem

#Region " Public Properties "

            ''' <summary>
            ''' Returns the total amount of time for all of the calls
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property Total() As TimeSpan
                Get
                    Return LTotal
                End Get
            End Property
            Private LTotal As TimeSpan

            ''' <summary>
            ''' Returns the number of calls to the function
            ''' </summary>
            ''' <value></value>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public ReadOnly Property Count() As Integer
                Get
                    Return LCount
                End Get
            End Property
            Private LCount As Integer


#End Region

#Region " Public Methods "

            ''' <summary>
            ''' Adds the time of one call to the total and counts the call
            ''' </summary>
            ''' <param name="Time">The time the call took</param>
            ''' <remarks></remarks>
            Public Sub AddTime(ByVal Time As TimeSpan)

                LTotal += Time
                LCount += 1

            End Sub

            Public Overrides Function ToString() As String

                ' Total time, then call count; 1.5 seconds over 3 calls gives
                ' "00:00:01.5000000/3".
                Return LTotal.ToString & "/" & LCount

            End Function

#End Region

        End Class

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' A missing section, or a value that cannot be converted, returns DefaultValue. A key
        ''' missing from an existing section reads as Nothing, which converts to False rather than
        ''' to DefaultValue.
        ''' </summary>
        Public Shared Function ConfigBool(ByVal Key As String, Optional ByVal DefaultValue As Boolean = False) As Boolean

            Try

                Return CType(Configurations.Item("CodeSite")(Key), Boolean)

            Catch ex As Exception

                Return DefaultValue

            End Try

        End Function

        Public Shared Function ConfigString(ByVal key As String, Optional ByVal DefaultValue As String = "") As String

            Try

                ' Unlike ConfigBool and ConfigInt, a missing key here is caught by the Nothing
                ' check and returns DefaultValue.
                Dim value As String = CType(Configurations.Item("CodeSite")(key), String)

                If value Is Nothing Then value = DefaultValue

                Return value

            Catch ex As Exception

                Return DefaultValue

            End Try

        End Function

        ''' <summary>
        ''' As with ConfigBool, a key missing from an existing section converts Nothing to 0, not to
        ''' DefaultValue.
        ''' </summary>
        Public Shared Function ConfigInt(ByVal key As String, Optional ByVal DefaultValue As Integer = 0) As Integer

            Try

                Return CType(Configurations.Item("CodeSite")(key), Integer)

            Catch ex As Exception

                Return DefaultValue

            End Try

        End Function


#End Region

#Region " Private Methods "

        ''' <summary>
        ''' Ensures we load the initial configuration
        ''' </summary>
        ''' <remarks></remarks>
        Shared Sub New()

            ' Runs once, before the first use of any shared member of LogManager.
            LoadConfiguration()

        End Sub

        Public Shared Sub LoadConfiguration()

            LogMethods = ConfigBool("LogMethods")

        End Sub

        ''' <summary>
        ''' Sends an object
        ''' </summary>
        ''' <param name="msg"></param>
        ''' <param name="obj"></param>
        ''' <remarks></remarks>
        Public Shared Sub Send(ByVal msg As String, ByVal obj As Object)

            ' Prepare data for CodeSite
            msg = msg.Replace("&", "&amp;")
            msg = msg.Replace(">", "&gt;")
            msg = msg.Replace("<", "&lt;")

            Trace.WriteLine(msg)

            Try

                ' Each property without parameters by name; a getter that throws ends the list.
                For Each Prop As PropertyInfo In obj.GetType.GetProperties
                    If Prop.GetIndexParameters.Length = 0 Then Trace.WriteLine(Prop.GetValue(obj, Nothing), Prop.Name)
                Next

            Catch ex As Reflection.TargetInvocationException

            End Try

        End Sub

        ''' <summary>
        ''' Sends a collection
        ''' </summary>
        ''' <param name="Msg"></param>
        ''' <param name="Collection"></param>
        ''' <remarks></remarks>
        Public Shared Sub SendCollection(ByVal Msg As String, ByVal Collection As IEnumerable)

            ' Prepare data for CodeSite
            Msg = Msg.Replace("&", "&amp;")
            Msg = Msg.Replace(">", "&gt;")
            Msg = Msg.Replace("<", "&lt;")

            Trace.WriteLine(Msg)
            For Each Item As Object In Collection
                Trace.WriteLine(Item)
            Next

        End Sub

        ''' <summary>
        ''' Sends a simple message
        ''' </summary>
        ''' <param name="msg"></param>
        ''' <remarks></remarks>
        Public Shared Sub SendMsg(ByVal msg As String)

            ' Prepare data for CodeSite
            msg = msg.Replace("&", "&amp;")
            msg = msg.Replace(">", "&gt;")
            msg = msg.Replace("<", "&lt;")

            Trace.WriteLine(msg)

        End Sub

        ''' <summary>
        ''' Sends a simple message with a background color
        ''' </summary>
        ''' <param name="msg"></param>
        ''' <remarks></remarks>
        Public Shared Sub SendMsg(ByVal msg As String, ByVal background As Drawing.Color)

            ' Prepare data for CodeSite
            msg = msg.Replace("&", "&amp;")
            msg = msg.Replace(">", "&gt;")
            msg = msg.Replace("<", "&lt;")

            ' The color's name serves as the category, e.g. "Red: Failed: ...".
            Trace.WriteLine(msg, background.Name)

        End Sub

        Public Shared Sub SendProfile()

            For Each Entry As DictionaryEntry In TimeProfile
                Trace.WriteLine(Entry.Value, CStr(Entry.Key))
            Next

        End Sub

#Region "Methods"

        ''' <summary>
        ''' Indicates that we should log the methods and timing information
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared LogMethods As Boolean

        ''' <summary>
        ''' Logs the start of a function
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub EnterMethod()

            ' When LogMethods is False, enter and exit both return before touching the timing
            ' stack, so the stack stays balanced.
            If Not LogMethods Then Exit Sub

            ' Frame 1 is the method that called EnterMethod. The name is built from the type name
            ' and method name, e.g. "TestBase.Assert".
            Dim mb As MethodBase = (New StackTrace).GetFrame(1).GetMethod
            EnterMethod(mb.DeclaringType.Name & "." & mb.Name)

        End Sub


        ''' <summary>
        ''' Logs the start of a function
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub EnterMethod(ByVal Name As String)

            If Not LogMethods Then Exit Sub

            ' Name is logged, but only a start time is pushed and Name is not stored, so exits are
            ' matched to entries purely by order.
            Trace.WriteLine(Name, "Enter")
            StartTime()

        End Sub

        ''' <summary>
        ''' Logs the end of a function
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub ExitMethod()

            If Not LogMethods Then Exit Sub

            Dim mb As MethodBase = (New StackTrace).GetFrame(1).GetMethod
            ExitMethod(mb.DeclaringType.Name & "." & mb.Name)

        End Sub

        ''' <summary>
        ''' Logs the end of a function
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub ExitMethod(ByVal Name As String)

            If Not LogMethods Then Exit Sub

            'Calculate the difference
            EndTime(Name)
            Trace.WriteLine(Name, "Exit")

        End Sub


        ''' <summary>
        ''' Indicates that we are entering the method.
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <param name="methodName"></param>
        ''' <remarks></remarks>
        Public Shared Sub EnterMethod(ByVal obj As Object, ByVal methodName As String)

            ' Every obj overload is keyed by the object's type full name, so each pairs with the
            ' others and with EnterMethod(obj.GetType.FullName).
            EnterMethod(obj.GetType.FullName)
            SendMsg(methodName)

        End Sub

        ''' <summary>
        ''' Indicates that we are exiting the method
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <param name="methodName"></param>
        ''' <remarks></remarks>
        Public Shared Sub ExitMethod(ByVal obj As Object, ByVal methodName As String)

            ExitMethod(obj.GetType.FullName)
            SendMsg(methodName)

        End Sub

        ''' <summary>
        ''' Indicates that we are exiting the method
        ''' </summary>
        ''' <param name="obj"></param>
        ''' <param name="methodName"></param>
        ''' <remarks></remarks>
        Public Shared Sub ExitMethod(ByVal obj As Object, ByVal methodName As String, ByVal status As Drawing.Color)

            ExitMethod(obj.GetType.FullName)
            SendMsg(methodName, status)

        End Sub

#End Region

        Public Shared Sub SendException(ByVal e As Exception)

            'This reduces the potential for conflicting HTML tags.

            If e.Data.Count > 0 Then

                For i As Integer = 0 To e.Data.Count

                    ' Data is a dictionary, so i is looked up as a key, not as a position. A key
                    ' that is absent yields Nothing and is skipped.
                    If e.Data.Item(i) IsNot Nothing Then
                        ' This writes back into the exception's own Data, so whoever holds this
                        ' exception sees the escaped values.
                        e.Data.Item(i) = e.Data.Item(i).ToString().Replace("&", "&amp;")
                        e.Data.Item(i) = e.Data.Item(i).ToString().Replace(">", "&gt;")
                        e.Data.Item(i) = e.Data.Item(i).ToString().Replace("<", "&lt;")
                    End If

                Next

            End If

            Trace.WriteLine(e.Message & Environment.NewLine & e.StackTrace, e.GetType.FullName)

        End Sub

        Public Shared Sub SendError(ByVal Message As String)

            'This reduces the potential for conflicting HTML tags.
            Message = Message.Replace("&", "&amp;")
            Message = Message.Replace(">", "&gt;")
            Message = Message.Replace("<", "&lt;")

            Trace.TraceError(Message)

        End Sub

#End Region

#Region " Private Declarations"

        ''' <summary>
        ''' Indicates that we are collecting time profile information
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Times As New ArrayList

        ''' <summary>
        ''' Profiles the timing information based on the full name of the method
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared TimeProfile As New Hashtable

#End Region

#Region " Timing Functions "

        Private Shared Sub ClearStack()
            For i As Integer = 0 To Times.Count - 1
            Next
        End Sub


        ''' <summary>
        ''' Now has the resolution of the system clock, so very short calls can measure as zero.
        ''' </summary>
        Private Shared Sub StartTime()

            'Start timing
            Times.Add(Now)

        End Sub

        ''' <summary>
        ''' Pops the most recent start time, so timed calls must nest strictly. An exit with no
        ''' start left reads index -1, throws ArgumentOutOfRangeException, and is ignored by the
        ''' Catch.
        ''' </summary>
        Private Shared Sub EndTime(ByVal Method As String)

            Try

                'End timing
                Dim Diff As TimeSpan = Now - CDate(Times(Times.Count - 1))

                'Remove the start
                Times.RemoveAt(Times.Count - 1)

                ' Hashtable returns Nothing for an unknown key, so the first timing of a name
                ' creates its item. Entries are keyed by name alone, so overloads with the same
                ' name share one entry.
                Dim tpi As TimeProfileItem = CType(TimeProfile(Method), TimeProfileItem)
                If tpi Is Nothing Then
                    tpi = New TimeProfileItem
                    TimeProfile(Method) = tpi
                End If

                tpi.AddTime(Diff)

            Catch ex As ArgumentOutOfRangeException

            End Try


        End Sub

#End Region

    End Class

End Namespace
