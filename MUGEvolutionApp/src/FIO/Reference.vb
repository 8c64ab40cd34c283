' Declares the callback signatures that report completion of asynchronous web-service operations,
' grouped into the FIO and FPS namespaces. Each delegate takes the object that raised the event
' and an event-args object of its own type, and the handler reads that operation's results from
' that object. The delegates hold no state and impose no call order. With Option Strict Off, this
' file permits implicit narrowing conversions and late binding.
Option Strict Off
Option Explicit On

Imports System
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace FIO
    
    ''' <summary>
    ''' The FIO delegates come in six pairs, each plain name matched by a Local-suffixed one, twelve
    ''' in all. They differ only in the args type they carry, and a delegate instance of one type
    ''' cannot be assigned to another even when the shapes match, so a handler must be wired to the
    ''' exact type it subscribes to.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub ACompletedEventHandler(ByVal sender As Object, ByVal e As ACompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub ALocalCompletedEventHandler(ByVal sender As Object, ByVal e As ALocalCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub DCompletedEventHandler(ByVal sender As Object, ByVal e As DCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub DLocalCompletedEventHandler(ByVal sender As Object, ByVal e As DLocalCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub RCompletedEventHandler(ByVal sender As Object, ByVal e As RCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub RLocalCompletedEventHandler(ByVal sender As Object, ByVal e As RLocalCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub VCompletedEventHandler(ByVal sender As Object, ByVal e As VCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub VLocalCompletedEventHandler(ByVal sender As Object, ByVal e As VLocalCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub WCompletedEventHandler(ByVal sender As Object, ByVal e As WCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub WLocalCompletedEventHandler(ByVal sender As Object, ByVal e As WLocalCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub XCompletedEventHandler(ByVal sender As Object, ByVal e As XCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252")>  _
    Public Delegate Sub XLocalCompletedEventHandler(ByVal sender As Object, ByVal e As XLocalCompletedEventArgs)
    
End Namespace

Namespace FPS
    
    ''' <summary>
    ''' The FPS delegates have the same shape, one per operation. When the args class works like
    ''' UserPasswordResetCheckCompletedEventArgs, its typed result properties rethrow the call's
    ''' failure or cancellation, so a handler should test e.Error and e.Cancelled before reading
    ''' them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub ChangePasswordCompletedEventHandler(ByVal sender As Object, ByVal e As ChangePasswordCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub DeviceRegistrationCompletedEventHandler(ByVal sender As Object, ByVal e As DeviceRegistrationCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub DeviceRegistrationRCompletedEventHandler(ByVal sender As Object, ByVal e As DeviceRegistrationRCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub DeviceRegistrationResultsCompletedEventHandler(ByVal sender As Object, ByVal e As DeviceRegistrationResultsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub DeviceRegistrationResultsExCompletedEventHandler(ByVal sender As Object, ByVal e As DeviceRegistrationResultsExCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub DeviceRegistrationResultsRCompletedEventHandler(ByVal sender As Object, ByVal e As DeviceRegistrationResultsRCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub EnrollRetrieveCodesCompletedEventHandler(ByVal sender As Object, ByVal e As EnrollRetrieveCodesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub EnrollRetrieveFieldsCompletedEventHandler(ByVal sender As Object, ByVal e As EnrollRetrieveFieldsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub EnrollRetrieveImageTypesCompletedEventHandler(ByVal sender As Object, ByVal e As EnrollRetrieveImageTypesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub EnrollSaveDataCompletedEventHandler(ByVal sender As Object, ByVal e As EnrollSaveDataCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub EnrollSaveFingerCompletedEventHandler(ByVal sender As Object, ByVal e As EnrollSaveFingerCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub EnrollSaveImageCompletedEventHandler(ByVal sender As Object, ByVal e As EnrollSaveImageCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub ReviewCommentRetrieveCompletedEventHandler(ByVal sender As Object, ByVal e As ReviewCommentRetrieveCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub ReviewCommentSetCompletedEventHandler(ByVal sender As Object, ByVal e As ReviewCommentSetCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub ReviewStatusListCompletedEventHandler(ByVal sender As Object, ByVal e As ReviewStatusListCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub ReviewStatusRetrieveCompletedEventHandler(ByVal sender As Object, ByVal e As ReviewStatusRetrieveCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub ReviewStatusSetCompletedEventHandler(ByVal sender As Object, ByVal e As ReviewStatusSetCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchActivateCompletedEventHandler(ByVal sender As Object, ByVal e As SearchActivateCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchCompletedEventHandler(ByVal sender As Object, ByVal e As SearchCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchHistoryAllCompletedEventHandler(ByVal sender As Object, ByVal e As SearchHistoryAllCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchHistoryAllRCompletedEventHandler(ByVal sender As Object, ByVal e As SearchHistoryAllRCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchHistoryCompletedEventHandler(ByVal sender As Object, ByVal e As SearchHistoryCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchHistoryRCompletedEventHandler(ByVal sender As Object, ByVal e As SearchHistoryRCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchQueueCompletedEventHandler(ByVal sender As Object, ByVal e As SearchQueueCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchQueueWSQCompletedEventHandler(ByVal sender As Object, ByVal e As SearchQueueWSQCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchRCompletedEventHandler(ByVal sender As Object, ByVal e As SearchRCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchRTCompletedEventHandler(ByVal sender As Object, ByVal e As SearchRTCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchResultDataReturnCompletedEventHandler(ByVal sender As Object, ByVal e As SearchResultDataReturnCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchResultReturnCompletedEventHandler(ByVal sender As Object, ByVal e As SearchResultReturnCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchResultReturnRCompletedEventHandler(ByVal sender As Object, ByVal e As SearchResultReturnRCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchResultReturnRTCompletedEventHandler(ByVal sender As Object, ByVal e As SearchResultReturnRTCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchResultThumbnailReturnCompletedEventHandler(ByVal sender As Object, ByVal e As SearchResultThumbnailReturnCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchResultTypesCompletedEventHandler(ByVal sender As Object, ByVal e As SearchResultTypesCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchResultsCompletedEventHandler(ByVal sender As Object, ByVal e As SearchResultsCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchResultsMultiCompletedEventHandler(ByVal sender As Object, ByVal e As SearchResultsMultiCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchResultsRCompletedEventHandler(ByVal sender As Object, ByVal e As SearchResultsRCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchResultsRISCCompletedEventHandler(ByVal sender As Object, ByVal e As SearchResultsRISCCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchTCNCompletedEventHandler(ByVal sender As Object, ByVal e As SearchTCNCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchTwoFingerSlapCompletedEventHandler(ByVal sender As Object, ByVal e As SearchTwoFingerSlapCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub SearchWSQCompletedEventHandler(ByVal sender As Object, ByVal e As SearchWSQCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub UserEnrollCheckCompletedEventHandler(ByVal sender As Object, ByVal e As UserEnrollCheckCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub UserEnrollCompletedEventHandler(ByVal sender As Object, ByVal e As UserEnrollCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub UserLogonCompletedEventHandler(ByVal sender As Object, ByVal e As UserLogonCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub UserLogonRCompletedEventHandler(ByVal sender As Object, ByVal e As UserLogonRCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub UserPasswordResetCheckCompletedEventHandler(ByVal sender As Object, ByVal e As UserPasswordResetCheckCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub UserPasswordResetCompletedEventHandler(ByVal sender As Object, ByVal e As UserPasswordResetCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub UserVerifyCheckCompletedEventHandler(ByVal sender As Object, ByVal e As UserVerifyCheckCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905")>  _
    Public Delegate Sub UserVerifyCompletedEventHandler(ByVal sender As Object, ByVal e As UserVerifyCompletedEventArgs)
    
End Namespace
