Option Strict Off
Option Explicit On

Namespace FPS

    ' The arguments of the FPS calls this program does not make; Reference.vb's delegates name them.

    Public Class ChangePasswordCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Keeps the reply array exactly as the constructor receives it: the same reference, with
        ''' no check on length or contents.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend, so only code in this assembly creates these. The base class keeps exception,
        ''' cancelled and userState as Error, Cancelled and UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' AsyncCompletedEventArgs.RaiseExceptionIfNecessary throws when exception is set or
            ' cancelled is True; it is the check the base class offers before these values are
            ' read.
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same layout as ChangePasswordCompletedEventArgs: one results array plus the three base-class
    ''' values.
    ''' </summary>
    Public Class DeviceRegistrationCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' R form of DeviceRegistration. Its constructor matches the plain form's, so only the type
    ''' tells them apart.
    ''' </summary>
    Public Class DeviceRegistrationRCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same layout; the slots hold whatever array the creator passes.
    ''' </summary>
    Public Class DeviceRegistrationResultsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Ex form of DeviceRegistrationResults, with the identical constructor.
    ''' </summary>
    Public Class DeviceRegistrationResultsExCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' R form of DeviceRegistrationResults; all three of its forms share this one shape.
    ''' </summary>
    Public Class DeviceRegistrationResultsRCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' First of the Enroll retrieval carriers; each keeps its array as given.
    ''' </summary>
    Public Class EnrollRetrieveCodesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as EnrollRetrieveCodesCompletedEventArgs.
    ''' </summary>
    Public Class EnrollRetrieveFieldsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same shape again; only the type name differs.
    ''' </summary>
    Public Class EnrollRetrieveImageTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' The Enroll save carriers use the same constructor as the retrieval ones.
    ''' </summary>
    Public Class EnrollSaveDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as EnrollSaveDataCompletedEventArgs.
    ''' </summary>
    Public Class EnrollSaveFingerCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as the other Enroll save carriers.
    ''' </summary>
    Public Class EnrollSaveImageCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' First of the ReviewStatus carriers; the layout is unchanged.
    ''' </summary>
    Public Class ReviewStatusListCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as ReviewStatusListCompletedEventArgs.
    ''' </summary>
    Public Class ReviewStatusRetrieveCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as the other ReviewStatus carriers.
    ''' </summary>
    Public Class ReviewStatusSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' SearchHistory comes in plain and R forms, each with an All variant.
    ''' </summary>
    Public Class SearchHistoryAllCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' R form of SearchHistoryAll, with the identical constructor.
    ''' </summary>
    Public Class SearchHistoryAllRCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Plain SearchHistory; same layout.
    ''' </summary>
    Public Class SearchHistoryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' R form of SearchHistory; same layout.
    ''' </summary>
    Public Class SearchHistoryRCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as the SearchHistory carriers.
    ''' </summary>
    Public Class SearchResultsRISCCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same shape; the array is stored without a copy.
    ''' </summary>
    Public Class SearchTCNCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' The check form of UserEnroll; same layout as UserEnrollCompletedEventArgs.
    ''' </summary>
    Public Class UserEnrollCheckCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as UserEnrollCheckCompletedEventArgs.
    ''' </summary>
    Public Class UserEnrollCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' For comparison, the synchronous FPS.UserLogonR in this program takes its UserLogonRet from
    ''' slot 0 of the reply array.
    ''' </summary>
    Public Class UserLogonCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' R form of UserLogon. In FPS.UserLogonR the same reply's slot 0 is cast to UserLogonRet.
    ''' </summary>
    Public Class UserLogonRCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as the other User carriers.
    ''' </summary>
    Public Class UserPasswordResetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' The check form of UserVerify; same layout.
    ''' </summary>
    Public Class UserVerifyCheckCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class

    ''' <summary>
    ''' Same shape as UserVerifyCheckCompletedEventArgs.
    ''' </summary>
    Public Class UserVerifyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
    End Class
End Namespace
