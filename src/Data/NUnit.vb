' Turns a TestRun into an NUnit-style test-results XML document. Export fills the nested
' serialization classes below: one top test-suite named after the tested assembly, a tree of
' test-suite elements built from each test type's namespace by GetSuites, and one test-case per
' result placed in the innermost suite. Suite totals are added up as cases are placed, and the
' finished tree is serialized into a memory stream that is rewound for the caller to read.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports System.CodeDom.Compiler
Imports System.Diagnostics

Namespace Data
    Public Class NUnit
        ''' <summary>
        ''' Returns a new MemoryStream at position 0 that the caller owns. An empty run still
        ''' serializes, with the name left unset and zero totals.
        ''' </summary>
        Public Function Export(Run As TestRun) As System.IO.Stream
            ' Counts failed tests, not failure records, and becomes the failures attribute.
            Dim FailCount As Integer
            Dim Serial As New System.Xml.Serialization.XmlSerializer(GetType(resultType))
            Dim Output As New System.IO.MemoryStream
            Dim Result As New resultType
            If Run.Count > 0 Then
                ' The name comes from the assembly of the first result's test type, and the top
                ' suite reuses it.
                Result.name = Run(0).Test.Assembly.GetName.Name
            End If
            Result.date = Run.Started.ToString("yyyy-MM-dd")
            Result.time = Run.Started.ToString("HH:mm:ss")
            Result.TestSuite = New testsuiteType
            Result.TestSuite.name = Result.name
            ' Top-suite figures come from the run as a whole. The per-case accumulation further
            ' down only touches the namespace suites.
            Result.TestSuite.success = (Run.Fails = 0)
            Result.TestSuite.time = Run.RunTime.TotalSeconds
            Result.TestSuite.asserts = Run.PassedAssertions
            For Each Test As TestResult In Run
                Dim TestCase As New testcaseType
                TestCase.name = Test.Test.FullName
                TestCase.asserts = Test.Passes
                TestCase.executed = True
                TestCase.success = Test.Passed
                TestCase.time = Test.Time.TotalSeconds
                If Not Test.Passed Then FailCount += 1
                For Each Failure As Failure In Test.Fails
                    Dim NFail As New NunitFailure
                    NFail.message = Failure.Message
                    NFail.stacktrace = Failure.Stack
                    ' Item holds a single element, so each failure replaces the one before it and
                    ' only the last failure of a test is written.
                    TestCase.Item = NFail
                Next
                ' The suites are the namespace chain of the test type below the top suite,
                ' outermost first. The test case goes into the innermost one, or into the top suite
                ' when the type has no namespace.
                Dim suites As List(Of testsuiteType) = GetSuites(Test.Test, Result.TestSuite.results.Items)
                If suites.Count = 0 Then
                    Result.TestSuite.results.Items.Add(TestCase)
                Else
                    suites(suites.Count - 1).results.Items.Add(TestCase)
                End If
                ' Every suite on the chain takes this case's passes and time, not just the
                ' innermost one. Its success turns False once any case under it fails, so for
                ' A.B.MyTest both A and B reflect MyTest.
                For Each S As testsuiteType In suites
                    S.asserts += Test.Passes
                    S.time += Test.Time.TotalSeconds
                    S.success = S.success And Test.Passed
                Next
            Next
            Result.total = Run.Count
            Result.failures = FailCount
            Serial.Serialize(Output, Result)
            ' Rewinds past the bytes Serialize just wrote so the caller reads from the start.
            Output.Position = 0
            Return Output
        End Function

        ''' <summary>
        ''' Walks the dotted full name of T without its last segment. At each level it finds or
        ''' creates a child suite of that name in the current item list, then descends into that
        ''' suite's results. For A.B.MyTest under the top suite it returns [A, B], and for a type
        ''' with no namespace the loop never runs and the list is empty. New suites start with
        ''' success True, so the And in Export can only lower it. They are added to the shared list,
        ''' so later tests in the same namespace reuse them.
        ''' </summary>
        Private Function GetSuites(T As Type, Suites As List(Of SuitCaseBase)) As List(Of testsuiteType)

            Dim Path As New Queue(Of String)
            Dim ToRet As New List(Of testsuiteType)
            For Each Sect As String In Split(T.FullName, Type.Delimiter)
                Path.Enqueue(Sect)
            Next
            While Path.Count <> 1
                Dim Name As String = Path.Dequeue
                Dim SuitTarget As testsuiteType = Nothing
                ' There is no early exit, so if two suites share a name the later one in the list
                ' wins.
                For Each Suit As SuitCaseBase In Suites
                    If TypeOf Suit Is testsuiteType Then
                        If Name = CType(Suit, testsuiteType).name Then
                            SuitTarget = CType(Suit, testsuiteType)
                        End If
                    End If
                Next
                If SuitTarget Is Nothing Then
                    SuitTarget = New testsuiteType
                    SuitTarget.name = Name
                    SuitTarget.success = True
                    Suites.Add(SuitTarget)
                End If
                ToRet.Add(SuitTarget)
                Suites = SuitTarget.results.Items
            End While
            Return ToRet
        End Function

        ''' <summary>
        ''' Root element with no XML namespace. Export never sets notrun, so it is written as 0.
        ''' </summary>
        <System.Serializable(), _
         DesignerCategory("code"), _
         DebuggerStepThrough(), _
         GeneratedCode("xsd", "2.0.50727.42"), _
         XmlRoot("test-results", _
                 [Namespace]:="", _
                 IsNullable:=False)> _
        Public Class resultType
            <XmlElement("test-suite")> _
            Public TestSuite As testsuiteType
            <XmlAttribute()> _
            Public name As String
            <XmlAttribute()> _
            Public total As Decimal
            <XmlAttribute()> _
            Public failures As Decimal
            <XmlAttribute("not-run")> _
            Public notrun As Decimal
            <XmlAttribute()> _
            Public [date] As String
            <XmlAttribute()> _
            Public time As String

        End Class

        <Serializable(), _
         XmlType(TypeName:="test-suite"), _
         DebuggerStepThrough(), _
         GeneratedCode("xsd", "2.0.50727.42"), _
         DesignerCategory("code")> _
        Public Class testsuiteType
            Inherits SuitCaseBase
            <XmlArrayItem("category", IsNullable:=False)> _
            Public categories() As Category
            ''' <summary>
            ''' Created with each suite so Export and GetSuites can add items to it without a null
            ''' check.
            ''' </summary>
            Public results As New resultsType
            <XmlAttribute()> _
            Public name As String
            <XmlAttribute()> _
            Public description As String
            <XmlAttribute()> _
            Public success As Boolean
            <XmlAttribute()> _
            Public time As Double
            <XmlAttribute()> _
            Public asserts As String
        End Class

        <GeneratedCode("xsd", "2.0.50727.42"), _
         DebuggerStepThrough(), _
         DesignerCategory("code")> _
        <Serializable()> _
        Public Class Category
            <XmlAttribute()> _
            Public name As String
        End Class

        <Serializable(), _
         GeneratedCode("xsd", "2.0.50727.42"), _
         DebuggerStepThrough(), _
         DesignerCategory("code")> _
        Public Class Reason
            Public message As String

        End Class

        <Serializable(), _
         GeneratedCode("xsd", "2.0.50727.42"), _
         DebuggerStepThrough(), _
         DesignerCategory("code")> _
        Public Class NunitFailure
            Public message As String
            <XmlElement("stack-trace")> _
            Public stacktrace As String

        End Class

        <Serializable(), _
         XmlType(TypeName:="test-case"), _
         DebuggerStepThrough(), _
         GeneratedCode("xsd", "2.0.50727.42"), _
         DesignerCategory("code")> _
        Public Class testcaseType
            Inherits SuitCaseBase
            <XmlArrayItem("category", IsNullable:=False)> _
            Public categories() As Category
            ''' <summary>
            ''' Written as a reason or a failure element depending on the runtime type of the
            ''' object. Export only ever stores NunitFailure here.
            ''' </summary>
            <XmlElement("reason", GetType(Reason)), _
             XmlElement("failure", GetType(NunitFailure))> _
            Public Item As Object
            <XmlAttribute()> _
            Public name As String
            <XmlAttribute()> _
            Public description As String
            <XmlAttribute()> _
            Public success As String
            <XmlAttribute()> _
            Public time As String
            <XmlAttribute()> _
            Public executed As String
            <XmlAttribute()> _
            Public asserts As String

        End Class

        <Serializable(), _
         DebuggerStepThrough(), _
         DesignerCategory("code"), _
         GeneratedCode("xsd", "2.0.50727.42")> _
        Public Class resultsType

            ''' <summary>
            ''' Each entry is written as test-suite or test-case according to its runtime type,
            ''' keeping list order. The empty SuitCaseBase lets one list hold both.
            ''' </summary>
            <XmlElement("test-suite", GetType(testsuiteType)), _
             XmlElement("test-case", GetType(testcaseType))> _
            Public Items As New List(Of SuitCaseBase)()

        End Class

        Public MustInherit Class SuitCaseBase

        End Class

    End Class
End Namespace
