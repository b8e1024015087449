Imports System.Configuration.ConfigurationManager
Imports System.Collections.Specialized

Namespace Data

    ''' <summary>
    ''' Provides access to application configuration
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Configurations

#Region " Public Methods "

        ''' <summary>
        ''' Returns the configuration settings of the specified section
        ''' </summary>
        ''' <param name="Section">The section to retrieve the configuration settings from</param>
        ''' <returns>The settings of the section or nothing</returns>
        ''' <remarks></remarks>
        Public Shared ReadOnly Property Item(ByVal Section As String) As NameValueCollection

            Get
                ' Returns Nothing when the section is absent. A section whose handler yields
                ' something other than a NameValueCollection throws InvalidCastException here.
                Return CType(GetSection(Section), NameValueCollection)
            End Get

        End Property

#End Region

    End Class

End Namespace
