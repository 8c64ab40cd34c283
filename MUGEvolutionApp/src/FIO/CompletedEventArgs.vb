Option Strict Off
Option Explicit On

Namespace FIO

    ''' <summary>
    ''' Slots: 0 the result, 1 C, 2 E.
    ''' </summary>
    Public Class RCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Holds the returned values in the slot order of the summary above. The constructor stores
        ''' the caller's array reference, so later changes to that array are seen here as well.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend, so only code in this assembly creates these. AsyncCompletedEventArgs keeps
        ''' exception, cancelled and userState as Error, Cancelled and UserState. Its
        ''' RaiseExceptionIfNecessary throws when exception is set or cancelled is True.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' No length check is made; an array of any length, or Nothing, is stored as given.
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Slots as RCompletedEventArgs: 0 the result, 1 C, 2 E.
    ''' </summary>
    Public Class RLocalCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' The layout is identical to RCompletedEventArgs but the type is separate, so a handler
        ''' typed for one of the two cannot receive the other.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Slots: 0 the result, 1 E.
    ''' </summary>
    Public Class WCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' With two slots, E sits at index 1 here but at index 2 in the three-slot R, X and V
        ''' forms, so code reading E must use the index of its own class.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Slots as WCompletedEventArgs: 0 the result, 1 E.
    ''' </summary>
    Public Class WLocalCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Same constructor as WCompletedEventArgs; the local and remote forms differ only in type
        ''' name.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Slots: 0 the result, 1 E.
    ''' </summary>
    Public Class ACompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' A has two slots like W and D, not three like R, X or V.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Slots as ACompletedEventArgs: 0 the result, 1 E.
    ''' </summary>
    Public Class ALocalCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Local counterpart of ACompletedEventArgs, with the same two slots.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Slots: 0 the result, 1 F, 2 E.
    ''' </summary>
    Public Class XCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Three slots like R, but index 1 holds F rather than C, so R and X arrays are not
        ''' interchangeable.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Slots as XCompletedEventArgs: 0 the result, 1 F, 2 E.
    ''' </summary>
    Public Class XLocalCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Local counterpart of XCompletedEventArgs.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Slots: 0 the result, 1 E.
    ''' </summary>
    Public Class DCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Two-slot form like W and A.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Slots as DCompletedEventArgs: 0 the result, 1 E.
    ''' </summary>
    Public Class DLocalCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Local counterpart of DCompletedEventArgs.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Slots: 0 the result, 1 R, 2 E.
    ''' </summary>
    Public Class VCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Three-slot form whose index 1 is R, the third distinct middle slot after C and F.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Slots as VCompletedEventArgs: 0 the result, 1 R, 2 E.
    ''' </summary>
    Public Class VLocalCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Local counterpart of VCompletedEventArgs, sharing its three slots.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
End Namespace
