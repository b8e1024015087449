Imports System.Configuration

Namespace Data
    Public Class Configurations
        Public Shared ReadOnly Property Item(ByVal Section As String) As System.Collections.Specialized.NameValueCollection
            Get
                ' Reads a section under the TestFramework group; a missing section gives Nothing.
                Return CType(ConfigurationManager.GetSection("TestFramework/" & Section), System.Collections.Specialized.NameValueCollection)
            End Get
        End Property
    End Class
End Namespace
