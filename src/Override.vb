#Region " Attributes "

''' <summary>
''' Indicates a dependency between a type of IGenerateUnitTests and
''' a type of IAutomatedUnitTesting
''' </summary>
''' <remarks></remarks>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)> _
Public Class OverrideDependencyAttribute
    Inherits Attribute

#Region " Constructor "

    ''' <summary>
    ''' Creates a new instance of the attribute, based on the specified dependency type
    ''' </summary>
    ''' <param name="Dependency">The dependency defined by this attribute</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal Dependency As Type)

        ' AllowMultiple is set, so a class can carry several of these, one per dependency
        ' type.
        LDependency = Dependency

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the dependency
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Dependency() As Type
        Get
            Return LDependency
        End Get
    End Property
    Private LDependency As Type

#End Region

End Class

#End Region

#Region " Overrides "



#Region "Base classes"

''' <summary>
''' Overrides the default behavior of the system
''' </summary>
''' <remarks></remarks>
Public MustInherit Class Override
    Implements IDisposable

#Region " Abstract Methods "

    ''' <summary>
    ''' Starts the actual override after the lock has been acquired
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Sub StartOverrideInternal()

    ''' <summary>
    ''' Stops the actual override before the lock is released
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Sub StopOverrideInternal()

    ''' <summary>
    ''' Executes after the lock is acquired
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Sub EnterTransactionInternal()

    ''' <summary>
    ''' Executes before the lock is released
    ''' </summary>
    ''' <remarks></remarks>
    Protected MustOverride Sub RollbackTransactionInternal()

#End Region

#Region " Disposal "

    ''' <summary>
    ''' Indicates that the object has been disposed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property IsDisposed() As Boolean
        Get
            Return LIsDisposed
        End Get
    End Property
    ''' <summary>
    ''' Indicates that the object has been disposed
    ''' </summary>
    ''' <remarks></remarks>
    Private LIsDisposed As Boolean

    ''' <summary>
    ''' Stops the override and disposes any use of the object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose

        ' The flag is set before rollback and stop run, so a second Dispose does nothing even
        ' if one of them threw.
        If Not IsDisposed Then

            LIsDisposed = True

            ' Rollback has to come first, because StopOverride throws while a transaction is
            ' still open.
            If InTransaction Then RollbackTransaction(Key)

            ' Uses the stored key, so disposing needs no key from the caller.
            If Overriding Then StopOverride(Key)

            DisposeInternal()

        End If

    End Sub

    Protected Overridable Sub DisposeInternal()

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the link from the base test object
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Property Link() As Link
        Get
            Return LLink
        End Get
        Private Set(ByVal value As Link)
            LLink = value
        End Set
    End Property
    Private LLink As Link

    ''' <summary>
    ''' Determines the current key
    ''' </summary>
    ''' <remarks></remarks>
    Private Key As Object

    ''' <summary>
    ''' Since all methods use the same key compare, we centralize this function
    ''' </summary>
    ''' <param name="Key">The key to be compared to our key, to see if we match</param>
    ''' <exception cref="ArgumentException">Throws an argument exception if not keys do not match</exception>
    ''' <remarks></remarks>
    Private Sub CheckKey(ByVal Key As Object)
        ' Keys are compared by reference, so only the very object passed to StartOverride
        ' matches; an equal but distinct object is rejected.
        If Not Me.Key Is Key Then Throw New ArgumentException("The provided key was not correct.")
    End Sub

    ''' <summary>
    ''' Indicates that the Start methods had been called and the matching Stop 
    ''' methods have not been called.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Overriding() As Boolean
        Get
            Return LOverriding
        End Get
    End Property
    Private LOverriding As Boolean

    ''' <summary>
    ''' Indicates that the transaction has been entered
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property InTransaction() As Boolean
        Get
            Return LInTransaction
        End Get
    End Property
    Private LInTransaction As Boolean

#End Region

#Region " Override Management "

    ''' <summary>
    ''' Any object, Nothing included, can serve as the key. The same instance must then be
    ''' passed to StopOverride, EnterTransaction and RollbackTransaction.
    ''' </summary>
    Public Sub StartOverride(ByVal Key As Object)

        If Overriding Then Throw New InvalidOperationException("This override has already been started.")

        ' The key and flag are recorded only after this returns, so a start that throws leaves
        ' the override not started.
        StartOverrideInternal()

        Me.Key = Key

        LOverriding = True

    End Sub

    Public Sub StopOverride(ByVal Key As Object)

        ' Checks run in this order: not started, transaction still open, wrong key.
        If Not Overriding Then Throw New InvalidOperationException("This override has not been started.")

        If InTransaction Then Throw New InvalidOperationException("This override is still in a transaction.")

        CheckKey(Key)

        ' State is cleared only after this returns. If it throws, the override stays started
        ' and keeps its key.
        StopOverrideInternal()

        Me.Key = Nothing

        LOverriding = False

    End Sub

#End Region

#Region " Transaction Management "

    Public Sub EnterTransaction(ByVal Key As Object, ByVal Link As Link)

        If Not Overriding Then Throw New InvalidOperationException("This override has not been started.")

        If InTransaction Then Throw New InvalidOperationException("This override is already in a transaction.")

        CheckKey(Key)

        ' Set before EnterTransactionInternal so the subclass can use the link while entering.
        Me.Link = Link

        EnterTransactionInternal()

        LInTransaction = True

    End Sub

    ''' <summary>
    ''' No Overriding check is needed here: a transaction can only be entered while overriding,
    ''' and StopOverride refuses while one is open.
    ''' </summary>
    Public Sub RollbackTransaction(ByVal Key As Object)

        If Not InTransaction Then Throw New InvalidOperationException("This override is not in a transaction.")

        CheckKey(Key)

        ' The link is cleared only afterwards, so the rollback can still use it.
        RollbackTransactionInternal()

        Me.Link = Nothing

        LInTransaction = False

    End Sub

#End Region

End Class

#End Region

#End Region
