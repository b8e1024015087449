Namespace Logging

    ''' <summary>
    ''' Base class for objects whose calls are traced
    ''' </summary>
    ''' <remarks></remarks>
    <Tracing()> _
    Public MustInherit Class LoggingBase
        Inherits ContextBoundObject

    End Class

End Namespace
