' TestBase gives a test its assertions and sub-test helpers, and all of them work through the Link
' property. A Link sets that property just before it calls Test. Each assertion ends in Link.Pass
' or Link.Fail, which add to the TestResult that link shares, so any helper used before Link is
' set fails with a null reference. Comparison assertions first convert the expected value to the
' actual value's type, and build a failure message from the Expected template only when the check
' fails. TestCase is the empty subclass that a Link takes as its first test.
Imports TestFramework.Data
Imports TestFramework.Logging

''' <summary>
''' Provides the link to the running test and the assertion functions
''' </summary>
''' <remarks></remarks>
<DebuggerStepThrough()> _
Public MustInherit Class TestBase
    Inherits LoggingBase

#Region " Constants "

    ''' <summary>
    ''' {0} is filled with the sub test's type full name.
    ''' </summary>
    Private Const SubTestDidNotFail As String = "Sub Test {0} did not fail"
    Private Const AssertionFailed As String = "Assertion Failed"
    ''' <summary>
    ''' Filled as message, actual, operator, expected; with no message and the values 3 and 4 the
    ''' text is " Expected: 3 = 4", with a leading space.
    ''' </summary>
    Private Const Expected As String = "{0} Expected: {1} {2} {3}"

#End Region

#Region " Abstract Methods "

    ''' <summary>
    ''' Executes the test
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Sub Test()

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the link the test is executed with
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Link() As Link
        Get
            Return LLink
        End Get
        Set(ByVal value As Link)
            LLink = value
        End Set
    End Property
    ''' <summary>
    ''' Stays Nothing until a Link assigns it before running Test; it is replaced each time the test
    ''' is run through a link.
    ''' </summary>
    Private LLink As Link

#End Region

#Region " Sub Tests "

    ''' <summary>
    ''' The sub test is given this same link, so its passes and failures count in this test's
    ''' result.
    ''' </summary>
    Protected Sub ExecuteSubTest(ByVal SubTest As TestBase)

        Me.Link.ExecuteSubTest(SubTest)

    End Sub

    ''' <summary>
    ''' Expects SubTest to fail, by a failed assertion or by throwing. It runs on a detached link
    ''' that fills Result, so its assertions leave this test's result untouched, and any
    ''' exception is swallowed. A failed assertion is recorded here only when the sub test
    ''' passed; a sub test that does fail adds no pass.
    ''' </summary>
    Protected Sub FailSubTest(ByVal SubTest As TestBase)

        Dim Ex As Exception
        Dim Detached As Link
        Dim Result As New TestResult

        ' The detached link carries this link's overrides, so GetOverride gives the same answers
        ' inside the sub test.
        Detached = Me.Link.CreateDetachedLink(Result)
        Ex = Nothing

        Try

            Detached.ExecuteSubTest(SubTest)

        Catch e As Exception

            Ex = e

        End Try

        If Result.Passed And Ex Is Nothing Then
            Assert(False, String.Format(SubTestDidNotFail, SubTest.GetType.FullName))
        End If

    End Sub

    ''' <summary>
    ''' Returns the first override in the link's list that is of type T, or Nothing when none is.
    ''' </summary>
    Protected Function GetOverride(Of T As Override)() As T

        Return Me.Link.GetOverride(Of T)()

    End Function

#End Region

#Region " Assertion Functions "

    Protected Sub Assert(ByVal Condition As Boolean)

        Assert(Condition, AssertionFailed)

    End Sub

    ''' <summary>
    ''' A pass only adds one to the shared pass count. A failure records the message with a stack
    ''' trace that includes file and line information where available, and logs it under the
    ''' category "Crimson".
    ''' </summary>
    Protected Sub Assert(ByVal Condition As Boolean, ByVal Message As String)

        If Condition Then
            Me.Link.Pass()
        Else
            Me.Link.Fail(Message, New StackTrace(True))
            LogManager.SendMsg(Message, Drawing.Color.Crimson)
        End If

    End Sub

    ''' <summary>
    ''' Left and Right are formatted only when Condition is false; a true Condition counts one pass
    ''' with an empty message.
    ''' </summary>
    Private Sub AssertExpected(ByVal Condition As Boolean, ByVal Message As String, ByVal Left As Object, ByVal Op As String, ByVal Right As Object)

        If Condition Then
            Assert(True, "")
        Else
            Assert(False, String.Format(Expected, Message, Left, Op, Right))
        End If

    End Sub

    ''' <summary>
    ''' Brings Right to Left's type so that CompareTo compares like with like. For Left 5 (Int32)
    ''' and Right 5L (Int64) the types differ and Left's type code is Int32, so Right becomes Int32
    ''' 5 and 5.CompareTo(5) gives 0. Both arguments must be non-Nothing, because Left.GetType runs
    ''' first.
    ''' </summary>
    Private Function ConvertExpected(ByVal Left As IComparable, ByVal Right As IComparable) As IComparable

        If Left.GetType Is Right.GetType Then Return Right

        ' If either side is not IConvertible, Right comes back unchanged and Left.CompareTo has to
        ' cope with the mixed types itself.
        If TypeOf Left Is IConvertible And TypeOf Right Is IConvertible Then

            ' Conversions use the thread's current culture, so converting a string such as "1,5"
            ' to Double depends on that culture's decimal separator.
            Dim Provider As IFormatProvider = Threading.Thread.CurrentThread.CurrentCulture

            ' Type codes not listed here, such as Object, leave Right unchanged. A failed
            ' conversion throws out of the assertion instead of recording a failure: "abc" to
            ' Int32 raises FormatException, and 300 to Byte raises OverflowException.
            Select Case CType(Left, IConvertible).GetTypeCode
                Case TypeCode.Boolean
                    Right = CType(Right, IConvertible).ToBoolean(Provider)
                Case TypeCode.Byte
                    Right = CType(Right, IConvertible).ToByte(Provider)
                Case TypeCode.Char
                    Right = CType(Right, IConvertible).ToChar(Provider)
                Case TypeCode.DateTime
                    Right = CType(Right, IConvertible).ToDateTime(Provider)
                Case TypeCode.Decimal
                    Right = CType(Right, IConvertible).ToDecimal(Provider)
                Case TypeCode.Double
                    Right = CType(Right, IConvertible).ToDouble(Provider)
                Case TypeCode.Int16
                    Right = CType(Right, IConvertible).ToInt16(Provider)
                Case TypeCode.Int32
                    Right = CType(Right, IConvertible).ToInt32(Provider)
                Case TypeCode.Int64
                    Right = CType(Right, IConvertible).ToInt64(Provider)
                Case TypeCode.SByte
                    Right = CType(Right, IConvertible).ToSByte(Provider)
                Case TypeCode.Single
                    Right = CType(Right, IConvertible).ToSingle(Provider)
                Case TypeCode.String
                    Right = CType(Right, IConvertible).ToString(Provider)
                Case TypeCode.UInt16
                    Right = CType(Right, IConvertible).ToUInt16(Provider)
                Case TypeCode.UInt32
                    Right = CType(Right, IConvertible).ToUInt32(Provider)
                Case TypeCode.UInt64
                    Right = CType(Right, IConvertible).ToUInt64(Provider)
            End Select

        End If

        Return Right

    End Function

    Protected Sub AssertIsTrue(ByVal Condition As Boolean)
        ' On failure the message reads " Expected: False = True".
        AssertExpected(Condition, "", Condition, "=", True)
    End Sub

    Protected Sub AssertIsTrue(ByVal Condition As Boolean, ByVal Message As String)
        AssertExpected(Condition, Message, Condition, "=", True)
    End Sub

    Protected Sub AssertIsFalse(ByVal Condition As Boolean)
        ' Not Condition decides the outcome, while the message shows the raw Condition.
        AssertExpected(Not Condition, "", Condition, "=", False)
    End Sub

    Protected Sub AssertIsFalse(ByVal Condition As Boolean, ByVal Message As String)
        AssertExpected(Not Condition, Message, Condition, "=", False)
    End Sub

    Protected Sub AssertIsEqual(ByVal Left As IComparable, ByVal Right As IComparable)
        AssertIsEqual(Left, Right, "")
    End Sub

    Protected Sub AssertIsEqual(ByVal Left As IComparable, ByVal Right As IComparable, ByVal Message As String)
        ' Two Nothing values count as equal; Nothing and a value do not.
        If Left Is Nothing Or Right Is Nothing Then
            AssertExpected(Left Is Nothing And Right Is Nothing, Message, Left, "=", Right)
        Else
            ' The comparison uses the converted Right, but the message shows Right as it was
            ' passed in.
            AssertExpected(Left.CompareTo(ConvertExpected(Left, Right)) = 0, Message, Left, "=", Right)
        End If
    End Sub

    Protected Sub AssertNotEqual(ByVal Left As IComparable, ByVal Right As IComparable)
        AssertNotEqual(Left, Right, "")
    End Sub

    Protected Sub AssertNotEqual(ByVal Left As IComparable, ByVal Right As IComparable, ByVal Message As String)
        ' If exactly one side is Nothing, the values count as unequal and the assertion
        ' passes; two Nothing values count as equal.
        If Left Is Nothing Or Right Is Nothing Then
            ' Xor is true exactly when one side is Nothing.
            AssertExpected(Left Is Nothing Xor Right Is Nothing, Message, Left, "<>", Right)
        Else
            AssertExpected(Not Left.CompareTo(ConvertExpected(Left, Right)) = 0, Message, Left, "<>", Right)
        End If
    End Sub

    Protected Sub AssertIsNothing(ByVal Obj As Object)
        ' The right operand is the literal text "Nothing", so a failure reads " Expected: 5 Is
        ' Nothing".
        AssertExpected(Obj Is Nothing, "", Obj, "Is", "Nothing")
    End Sub

    Protected Sub AssertIsNothing(ByVal Obj As Object, ByVal Message As String)
        AssertExpected(Obj Is Nothing, Message, Obj, "Is", "Nothing")
    End Sub

    Protected Sub AssertNotNothing(ByVal Obj As Object)
        AssertExpected(Obj IsNot Nothing, "", Obj, "IsNot", "Nothing")
    End Sub

    Protected Sub AssertNotNothing(ByVal Obj As Object, ByVal Message As String)
        AssertExpected(Obj IsNot Nothing, Message, Obj, "IsNot", "Nothing")
    End Sub

    Protected Sub AssertGreater(ByVal Greater As IComparable, ByVal Lesser As IComparable)
        ' Passes when Greater sorts after Lesser: AssertGreater(3, 2L) converts 2L to Int32 2, and
        ' 3.CompareTo(2) is positive.
        AssertExpected(Greater.CompareTo(ConvertExpected(Greater, Lesser)) > 0, "", Greater, ">", Lesser)
    End Sub

    Protected Sub AssertGreater(ByVal Greater As IComparable, ByVal Lesser As IComparable, ByVal Message As String)
        AssertExpected(Greater.CompareTo(ConvertExpected(Greater, Lesser)) > 0, Message, Greater, ">", Lesser)
    End Sub

    Protected Sub AssertLess(ByVal Lesser As IComparable, ByVal Greater As IComparable)
        ' Passes only when CompareTo is negative, so equal values fail both this and
        ' AssertGreater.
        AssertExpected(Lesser.CompareTo(ConvertExpected(Lesser, Greater)) < 0, "", Lesser, "<", Greater)
    End Sub

    Protected Sub AssertLess(ByVal Lesser As IComparable, ByVal Greater As IComparable, ByVal Message As String)
        AssertExpected(Lesser.CompareTo(ConvertExpected(Lesser, Greater)) < 0, Message, Lesser, "<", Greater)
    End Sub

#End Region

    Public Delegate Sub DelegateFunctionType()

End Class

''' <exclude />
Public MustInherit Class TestCase
    Inherits TestBase

End Class
