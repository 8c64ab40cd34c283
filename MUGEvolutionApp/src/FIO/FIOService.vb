' Wraps a SOAP web service as a client proxy built on SoapHttpClientProtocol, exposing twelve
' remote operations: R, W, A, X, D, V and a Local counterpart of each. Every operation can be
' called synchronously or through an event-based async pair. Synchronous calls go through Invoke,
' which sends the arguments as a wrapped, literal SOAP request and returns an object array: the
' integer return value first, then the ByRef parameters in order. Async calls go through
' InvokeAsync with a cached SendOrPostCallback per operation, whose handler repackages the outcome
' into the matching CompletedEventArgs and raises the matching event. The constructor reads the
' endpoint from application settings, and the shadowed Url and UseDefaultCredentials properties
' share one flag so that a localhost endpoint gets default credentials until the caller decides
' otherwise.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace FIO
    
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these members, and DesignerCategory "code"
    ''' stops the designer from treating the class as a visual component. The binding namespace must
    ''' match the namespace used in every SOAP action and request/response namespace below, or the
    ''' service will not recognise the messages.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4252"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="FIOServiceSoap", [Namespace]:="http://calnenex.com/FIO/FIOService")>  _
    Public Class FIOService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these twelve delegates serves one operation. It is created the first time that
        ''' operation's async method runs and reused afterwards, and InvokeAsync calls it when the
        ''' response or failure arrives.
        ''' </summary>
        Private ROperationCompleted As System.Threading.SendOrPostCallback
        
        Private WOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AOperationCompleted As System.Threading.SendOrPostCallback
        
        Private XOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DOperationCompleted As System.Threading.SendOrPostCallback
        
        Private VOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RLocalOperationCompleted As System.Threading.SendOrPostCallback
        
        Private WLocalOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ALocalOperationCompleted As System.Threading.SendOrPostCallback
        
        Private XLocalOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DLocalOperationCompleted As System.Threading.SendOrPostCallback
        
        Private VLocalOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether a caller, rather than the constructor's localhost rule, chose
        ''' UseDefaultCredentials. While it is False, the Url setter may switch default credentials
        ''' back off when the endpoint moves away from localhost.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter, whose reset depends on
            ' useDefaultCredentialsSetExplicitly, which is still False at this point. The branch
            ' below then decides the credentials for the configured endpoint.
            Me.Url = My.MySettings.Default.MUGEvolutionApp_FIO_FIOService
            ' Example: a configured endpoint on localhost port 8080 takes this branch; localhost
            ' on the default port 80, or any other host, takes the Else branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Order matters: the shadowed setter on the line above sets the flag to True, so
                ' it is cleared here to record that this choice came from the localhost rule and
                ' may be undone by a later Url change.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the current credential setting is treated as the
                ' caller's, so later Url changes never reset it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are switched off only when all three tests hold: the old URL
                ' is a localhost address on port 1024 or higher, no caller has set
                ' UseDefaultCredentials, and the new URL is not such an address. Example: moving
                ' from localhost:8080 to a remote host turns them off, while moving to
                ' localhost:9090 keeps them. If the first two tests pass and value is a string Uri
                ' rejects, the exception is thrown here, before MyBase.Url changes.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the current value, counts as an explicit choice and
                ' stops later Url changes from touching the setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' These twelve events are raised only when the matching async call completes; synchronous
        ''' calls never raise them. Handlers receive the result array, error, cancelled flag and
        ''' userState.
        ''' </summary>
        Public Event RCompleted As RCompletedEventHandler
        
        Public Event WCompleted As WCompletedEventHandler
        
        Public Event ACompleted As ACompletedEventHandler
        
        Public Event XCompleted As XCompletedEventHandler
        
        Public Event DCompleted As DCompletedEventHandler
        
        Public Event VCompleted As VCompletedEventHandler
        
        Public Event RLocalCompleted As RLocalCompletedEventHandler
        
        Public Event WLocalCompleted As WLocalCompletedEventHandler
        
        Public Event ALocalCompleted As ALocalCompletedEventHandler
        
        Public Event XLocalCompleted As XLocalCompletedEventHandler
        
        Public Event DLocalCompleted As DLocalCompletedEventHandler
        
        Public Event VLocalCompleted As VLocalCompletedEventHandler
        
        ''' <summary>
        ''' The SOAP action ends in R. In wrapped literal style, the parameters are sent as child
        ''' elements of a single request element named after the operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/R", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function R(ByVal N As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByRef C() As Byte, ByRef E As String) As Integer
            ' Invoke blocks until the response arrives and throws on a SOAP fault or transport
            ' failure. In that case the assignments below are skipped, so C and E keep the
            ' caller's values.
            Dim results() As Object = Me.Invoke("R", New Object() {N, C, E})
            ' results(0) is the return value, and results(1) and results(2) are the ByRef
            ' parameters in declaration order; N is ByVal, so it has no slot.
            C = CType(results(1),Byte())
            E = CType(results(2),String)
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as userState, which is handed back unchanged in the RCompleted
        ''' event args.
        ''' </summary>
        Public Overloads Sub RAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String)
            Me.RAsync(N, C, E, Nothing)
        End Sub
        
        ''' <summary>
        ''' C and E are taken ByVal here, so values returned by the server reach the caller only
        ''' through RCompleted's event args, never through these parameters.
        ''' </summary>
        Public Overloads Sub RAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String, ByVal userState As Object)
            ' The first async R call creates the delegate and later calls reuse it; nothing in the
            ' class clears the field again.
            If (Me.ROperationCompleted Is Nothing) Then
                Me.ROperationCompleted = AddressOf Me.OnROperationCompleted
            End If
            ' Returns at once. The callback runs when the call finishes, on the synchronization
            ' context captured when the call started, such as the UI thread in a forms
            ' application.
            Me.InvokeAsync("R", New Object() {N, C, E}, Me.ROperationCompleted, userState)
        End Sub
        
        Private Sub OnROperationCompleted(ByVal arg As Object)
            ' RCompletedEvent is the hidden backing field VB creates for the RCompleted event.
            ' With no subscriber, the outcome, including any error, is dropped.
            If (Not (Me.RCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results has the same layout as the array in R; when the call failed, Error is
                ' set instead and reading the results should not be relied on.
                RaiseEvent RCompleted(Me, New RCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/W", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function W(ByVal N As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal C() As Byte, ByRef E As String) As Integer
            Dim results() As Object = Me.Invoke("W", New Object() {N, C, E})
            ' Here results(1) is E, not C, because only ByRef parameters come back.
            E = CType(results(1),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub WAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String)
            Me.WAsync(N, C, E, Nothing)
        End Sub
        
        Public Overloads Sub WAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String, ByVal userState As Object)
            ' Same lazy pattern as RAsync, but with its own delegate so completions reach
            ' WCompleted rather than RCompleted.
            If (Me.WOperationCompleted Is Nothing) Then
                Me.WOperationCompleted = AddressOf Me.OnWOperationCompleted
            End If
            Me.InvokeAsync("W", New Object() {N, C, E}, Me.WOperationCompleted, userState)
        End Sub
        
        Private Sub OnWOperationCompleted(ByVal arg As Object)
            ' Without a WCompleted subscriber the call still runs on the server, but its outcome
            ' is discarded.
            If (Not (Me.WCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent WCompleted(Me, New WCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/A", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function A(ByVal N As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal C() As Byte, ByRef E As String) As Integer
            ' The array has two slots because C is ByVal and is not echoed back.
            Dim results() As Object = Me.Invoke("A", New Object() {N, C, E})
            E = CType(results(1),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub AAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String)
            Me.AAsync(N, C, E, Nothing)
        End Sub
        
        Public Overloads Sub AAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String, ByVal userState As Object)
            If (Me.AOperationCompleted Is Nothing) Then
                Me.AOperationCompleted = AddressOf Me.OnAOperationCompleted
            End If
            ' Uses AOperationCompleted, so completions reach ACompleted only.
            Me.InvokeAsync("A", New Object() {N, C, E}, Me.AOperationCompleted, userState)
        End Sub
        
        Private Sub OnAOperationCompleted(ByVal arg As Object)
            If (Not (Me.ACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ACompleted(Me, New ACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/X", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function X(ByVal N As String, ByRef F As Boolean, ByRef E As String) As Integer
            Dim results() As Object = Me.Invoke("X", New Object() {N, F, E})
            ' results(1) is F and results(2) is E, both converted from the deserialized objects
            ' with CType.
            F = CType(results(1),Boolean)
            E = CType(results(2),String)
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' F and E go out by value; their updated values arrive only through XCompleted.
        ''' </summary>
        Public Overloads Sub XAsync(ByVal N As String, ByVal F As Boolean, ByVal E As String)
            Me.XAsync(N, F, E, Nothing)
        End Sub
        
        Public Overloads Sub XAsync(ByVal N As String, ByVal F As Boolean, ByVal E As String, ByVal userState As Object)
            If (Me.XOperationCompleted Is Nothing) Then
                Me.XOperationCompleted = AddressOf Me.OnXOperationCompleted
            End If
            ' Uses XOperationCompleted, so completions reach XCompleted only.
            Me.InvokeAsync("X", New Object() {N, F, E}, Me.XOperationCompleted, userState)
        End Sub
        
        Private Sub OnXOperationCompleted(ByVal arg As Object)
            If (Not (Me.XCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent XCompleted(Me, New XCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/D", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function D(ByVal N As String, ByRef E As String) As Integer
            Dim results() As Object = Me.Invoke("D", New Object() {N, E})
            ' results(1) is E, the only ByRef parameter.
            E = CType(results(1),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub DAsync(ByVal N As String, ByVal E As String)
            Me.DAsync(N, E, Nothing)
        End Sub
        
        Public Overloads Sub DAsync(ByVal N As String, ByVal E As String, ByVal userState As Object)
            If (Me.DOperationCompleted Is Nothing) Then
                Me.DOperationCompleted = AddressOf Me.OnDOperationCompleted
            End If
            ' The argument array has two entries, matching the two parameters of D.
            Me.InvokeAsync("D", New Object() {N, E}, Me.DOperationCompleted, userState)
        End Sub
        
        Private Sub OnDOperationCompleted(ByVal arg As Object)
            If (Not (Me.DCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DCompleted(Me, New DCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/V", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function V(ByVal N As String, ByVal M As String, ByVal H As String, <System.Xml.Serialization.XmlElementAttribute("R")> ByRef R1 As Boolean, ByRef E As String) As Integer
            Dim results() As Object = Me.Invoke("V", New Object() {N, M, H, R1, E})
            ' results(1) is R1 and results(2) is E; N, M and H are ByVal and do not come back.
            R1 = CType(results(1),Boolean)
            E = CType(results(2),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub VAsync(ByVal N As String, ByVal M As String, ByVal H As String, ByVal R1 As Boolean, ByVal E As String)
            Me.VAsync(N, M, H, R1, E, Nothing)
        End Sub
        
        ''' <summary>
        ''' All five values are sent in declaration order. The returned R1 and E arrive only through
        ''' VCompleted.
        ''' </summary>
        Public Overloads Sub VAsync(ByVal N As String, ByVal M As String, ByVal H As String, ByVal R1 As Boolean, ByVal E As String, ByVal userState As Object)
            If (Me.VOperationCompleted Is Nothing) Then
                Me.VOperationCompleted = AddressOf Me.OnVOperationCompleted
            End If
            Me.InvokeAsync("V", New Object() {N, M, H, R1, E}, Me.VOperationCompleted, userState)
        End Sub
        
        Private Sub OnVOperationCompleted(ByVal arg As Object)
            If (Not (Me.VCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VCompleted(Me, New VCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape as R; only the SOAP action and operation name differ. The call still goes to
        ''' the remote endpoint through Invoke like every other operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/RLocal", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RLocal(ByVal N As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByRef C() As Byte, ByRef E As String) As Integer
            Dim results() As Object = Me.Invoke("RLocal", New Object() {N, C, E})
            ' As in R, the byte array comes back in results(1) and replaces the caller's array.
            C = CType(results(1),Byte())
            E = CType(results(2),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub RLocalAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String)
            Me.RLocalAsync(N, C, E, Nothing)
        End Sub
        
        Public Overloads Sub RLocalAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String, ByVal userState As Object)
            If (Me.RLocalOperationCompleted Is Nothing) Then
                Me.RLocalOperationCompleted = AddressOf Me.OnRLocalOperationCompleted
            End If
            ' Uses its own callback, so completions reach RLocalCompleted, not RCompleted.
            Me.InvokeAsync("RLocal", New Object() {N, C, E}, Me.RLocalOperationCompleted, userState)
        End Sub
        
        Private Sub OnRLocalOperationCompleted(ByVal arg As Object)
            If (Not (Me.RLocalCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RLocalCompleted(Me, New RLocalCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/WLocal", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function WLocal(ByVal N As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal C() As Byte, ByRef E As String) As Integer
            Dim results() As Object = Me.Invoke("WLocal", New Object() {N, C, E})
            E = CType(results(1),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub WLocalAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String)
            Me.WLocalAsync(N, C, E, Nothing)
        End Sub
        
        Public Overloads Sub WLocalAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String, ByVal userState As Object)
            If (Me.WLocalOperationCompleted Is Nothing) Then
                Me.WLocalOperationCompleted = AddressOf Me.OnWLocalOperationCompleted
            End If
            ' Completions go to WLocalCompleted through WLocalOperationCompleted.
            Me.InvokeAsync("WLocal", New Object() {N, C, E}, Me.WLocalOperationCompleted, userState)
        End Sub
        
        Private Sub OnWLocalOperationCompleted(ByVal arg As Object)
            If (Not (Me.WLocalCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent WLocalCompleted(Me, New WLocalCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/ALocal", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ALocal(ByVal N As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal C() As Byte, ByRef E As String) As Integer
            Dim results() As Object = Me.Invoke("ALocal", New Object() {N, C, E})
            E = CType(results(1),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub ALocalAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String)
            Me.ALocalAsync(N, C, E, Nothing)
        End Sub
        
        Public Overloads Sub ALocalAsync(ByVal N As String, ByVal C() As Byte, ByVal E As String, ByVal userState As Object)
            If (Me.ALocalOperationCompleted Is Nothing) Then
                Me.ALocalOperationCompleted = AddressOf Me.OnALocalOperationCompleted
            End If
            ' Completions go to ALocalCompleted through ALocalOperationCompleted.
            Me.InvokeAsync("ALocal", New Object() {N, C, E}, Me.ALocalOperationCompleted, userState)
        End Sub
        
        Private Sub OnALocalOperationCompleted(ByVal arg As Object)
            If (Not (Me.ALocalCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ALocalCompleted(Me, New ALocalCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/XLocal", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function XLocal(ByVal N As String, ByRef F As Boolean, ByRef E As String) As Integer
            Dim results() As Object = Me.Invoke("XLocal", New Object() {N, F, E})
            F = CType(results(1),Boolean)
            E = CType(results(2),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub XLocalAsync(ByVal N As String, ByVal F As Boolean, ByVal E As String)
            Me.XLocalAsync(N, F, E, Nothing)
        End Sub
        
        Public Overloads Sub XLocalAsync(ByVal N As String, ByVal F As Boolean, ByVal E As String, ByVal userState As Object)
            If (Me.XLocalOperationCompleted Is Nothing) Then
                Me.XLocalOperationCompleted = AddressOf Me.OnXLocalOperationCompleted
            End If
            ' Completions go to XLocalCompleted through XLocalOperationCompleted.
            Me.InvokeAsync("XLocal", New Object() {N, F, E}, Me.XLocalOperationCompleted, userState)
        End Sub
        
        Private Sub OnXLocalOperationCompleted(ByVal arg As Object)
            If (Not (Me.XLocalCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent XLocalCompleted(Me, New XLocalCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/DLocal", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DLocal(ByVal N As String, ByRef E As String) As Integer
            Dim results() As Object = Me.Invoke("DLocal", New Object() {N, E})
            E = CType(results(1),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub DLocalAsync(ByVal N As String, ByVal E As String)
            Me.DLocalAsync(N, E, Nothing)
        End Sub
        
        Public Overloads Sub DLocalAsync(ByVal N As String, ByVal E As String, ByVal userState As Object)
            If (Me.DLocalOperationCompleted Is Nothing) Then
                Me.DLocalOperationCompleted = AddressOf Me.OnDLocalOperationCompleted
            End If
            ' Completions go to DLocalCompleted through DLocalOperationCompleted.
            Me.InvokeAsync("DLocal", New Object() {N, E}, Me.DLocalOperationCompleted, userState)
        End Sub
        
        Private Sub OnDLocalOperationCompleted(ByVal arg As Object)
            If (Not (Me.DLocalCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DLocalCompleted(Me, New DLocalCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://calnenex.com/FIO/FIOService/VLocal", RequestNamespace:="http://calnenex.com/FIO/FIOService", ResponseNamespace:="http://calnenex.com/FIO/FIOService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VLocal(ByVal N As String, ByVal M As String, ByVal H As String, <System.Xml.Serialization.XmlElementAttribute("R")> ByRef R1 As Boolean, ByRef E As String) As Integer
            Dim results() As Object = Me.Invoke("VLocal", New Object() {N, M, H, R1, E})
            ' results(1) is R1 and results(2) is E, as in V.
            R1 = CType(results(1),Boolean)
            E = CType(results(2),String)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub VLocalAsync(ByVal N As String, ByVal M As String, ByVal H As String, ByVal R1 As Boolean, ByVal E As String)
            Me.VLocalAsync(N, M, H, R1, E, Nothing)
        End Sub
        
        Public Overloads Sub VLocalAsync(ByVal N As String, ByVal M As String, ByVal H As String, ByVal R1 As Boolean, ByVal E As String, ByVal userState As Object)
            If (Me.VLocalOperationCompleted Is Nothing) Then
                Me.VLocalOperationCompleted = AddressOf Me.OnVLocalOperationCompleted
            End If
            ' Completions go to VLocalCompleted through VLocalOperationCompleted.
            Me.InvokeAsync("VLocal", New Object() {N, M, H, R1, E}, Me.VLocalOperationCompleted, userState)
        End Sub
        
        Private Sub OnVLocalOperationCompleted(ByVal arg As Object)
            If (Not (Me.VLocalCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VLocalCompleted(Me, New VLocalCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class, which finds the pending call by its userState, so pass the
        ''' same object that was given to the Async method.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Checks only the host and port: it returns True when the host is localhost in any letter
        ''' case and the port is 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed string makes the Uri constructor throw UriFormatException,
            ' which propagates to the caller: the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Uri supplies the scheme's default port when none is given, so localhost over plain
            ' http (port 80) fails this test while localhost:8080 passes. A loopback IP address
            ' also fails, because only the host name is compared.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
