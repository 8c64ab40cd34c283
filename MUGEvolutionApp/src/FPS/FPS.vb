Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace FPS

    ''' <summary>
    ''' Proxy of the FPS web service, with only the calls this program makes. The out values of
    ''' each call come back in the slot order of its CompletedEventArgs in Reference.vb.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="FPSSoap", [Namespace]:="http://dataworksplus.com/FPS/FPSService")>  _
    Public Class FPS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Slots as SearchWSQCompletedEventArgs: 0 ReferenceId, 1 Success, 2 ErrorStr.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://dataworksplus.com/FPS/FPSService/SearchWSQ", RequestNamespace:="http://dataworksplus.com/FPS/FPSService", ResponseNamespace:="http://dataworksplus.com/FPS/FPSService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SearchWSQ(<System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal WSQ() As Byte, ByVal Finger As Integer, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal WSQJudge() As Byte, ByVal FingerJudge As Integer, ByVal MachineName As String, ByVal DeviceId As String, ByVal UserName As String, <System.Runtime.InteropServices.OutAttribute()> ByRef ReferenceId As String, <System.Runtime.InteropServices.OutAttribute()> ByRef Success As Boolean, <System.Runtime.InteropServices.OutAttribute()> ByRef ErrorStr As String)
            ' Invoke sends the seven inputs in this order as the request's elements and returns
            ' the reply's values as an object array. With no return value, the array holds only
            ' the three out values, so ReferenceId is slot 0.
            Dim results() As Object = Me.Invoke("SearchWSQ", New Object() {WSQ, Finger, WSQJudge, FingerJudge, MachineName, DeviceId, UserName})
            ' A value of the wrong type raises InvalidCastException in the caller. CheckQueueWSQ's
            ' handler then reports the failure and marks the server disconnected.
            ReferenceId = CType(results(0),String)
            Success = CType(results(1),Boolean)
            ' On failure, CheckQueueWSQ appends ErrorStr to its pause message.
            ErrorStr = CType(results(2),String)
        End Sub

        ''' <summary>
        ''' Slots as SearchResultsCompletedEventArgs: 0 SearchPending, 1 NumberOfHits, 2 Success, 3 ErrorStr.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://dataworksplus.com/FPS/FPSService/SearchResults", RequestNamespace:="http://dataworksplus.com/FPS/FPSService", ResponseNamespace:="http://dataworksplus.com/FPS/FPSService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SearchResults(ByVal ReferenceId As String, <System.Runtime.InteropServices.OutAttribute()> ByRef SearchPending As Boolean, <System.Runtime.InteropServices.OutAttribute()> ByRef NumberOfHits As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef Success As Boolean, <System.Runtime.InteropServices.OutAttribute()> ByRef ErrorStr As String)
            ' ReferenceId is the id SearchWSQ handed back. CheckQueueWSQ stores it as the record's
            ' MessageId, and CheckForMessagesWSQ passes it here.
            Dim results() As Object = Me.Invoke("SearchResults", New Object() {ReferenceId})
            ' While SearchPending is True, CheckForMessagesWSQ returns and leaves the record
            ' listed, so the same id is polled again on a later tick.
            SearchPending = CType(results(0),Boolean)
            NumberOfHits = CType(results(1),Integer)
            Success = CType(results(2),Boolean)
            ' When Success is False, CheckForMessagesWSQ drops the record and sends this text to
            ' the device as the error reply.
            ErrorStr = CType(results(3),String)
        End Sub

        ''' <summary>
        ''' Slots as SearchResultDataReturnCompletedEventArgs: 0 DataPrompts, 1 DataVals, 2 NumDataItems, 3 Success, 4 ErrorStr.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://dataworksplus.com/FPS/FPSService/SearchResultDataReturn", RequestNamespace:="http://dataworksplus.com/FPS/FPSService", ResponseNamespace:="http://dataworksplus.com/FPS/FPSService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SearchResultDataReturn(ByVal ReferenceId As String, ByVal HitNumber As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef DataPrompts() As String, <System.Runtime.InteropServices.OutAttribute()> ByRef DataVals() As String, <System.Runtime.InteropServices.OutAttribute()> ByRef NumDataItems As Integer, <System.Runtime.InteropServices.OutAttribute()> ByRef Success As Boolean, <System.Runtime.InteropServices.OutAttribute()> ByRef ErrorStr As String)
            ' HitNumber counts from 1. CheckForMessagesWSQ asks for i + 1 with i running from 0 to
            ' NumberOfHits - 1, so three hits are fetched as 1, 2 and 3.
            Dim results() As Object = Me.Invoke("SearchResultDataReturn", New Object() {ReferenceId, HitNumber})
            ' DataPrompts and DataVals are read as parallel arrays. The caller indexes both from 0
            ' to NumDataItems - 1, so each needs at least that many entries.
            DataPrompts = CType(results(0),String())
            DataVals = CType(results(1),String())
            NumDataItems = CType(results(2),Integer)
            Success = CType(results(3),Boolean)
            ErrorStr = CType(results(4),String)
        End Sub

        ''' <summary>
        ''' Slots as SearchResultThumbnailReturnCompletedEventArgs: 0 Image, 1 Success, 2 ErrorStr.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://dataworksplus.com/FPS/FPSService/SearchResultThumbnailReturn", RequestNamespace:="http://dataworksplus.com/FPS/FPSService", ResponseNamespace:="http://dataworksplus.com/FPS/FPSService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SearchResultThumbnailReturn(ByVal ReferenceId As String, ByVal HitNumber As Integer, <System.Runtime.InteropServices.OutAttribute(), System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByRef Image() As Byte, <System.Runtime.InteropServices.OutAttribute()> ByRef Success As Boolean, <System.Runtime.InteropServices.OutAttribute()> ByRef ErrorStr As String)
            ' GetHitImage asks only for hit 1, however many hits there are.
            Dim results() As Object = Me.Invoke("SearchResultThumbnailReturn", New Object() {ReferenceId, HitNumber})
            ' Image may be Nothing. The caller checks for that and needs UBound above 1, at least
            ' three bytes, before marking an image found.
            Image = CType(results(0),Byte())
            Success = CType(results(1),Boolean)
            ' A failed Success here does not stop the reply; the hit is then reported without an
            ' image.
            ErrorStr = CType(results(2),String)
        End Sub

        ''' <summary>
        ''' Unlike the subs above, this call has a return value, so results(0) is that value and no
        ''' out slots follow.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://dataworksplus.com/FPS/FPSService/UserLogonR", RequestNamespace:="http://dataworksplus.com/FPS/FPSService", ResponseNamespace:="http://dataworksplus.com/FPS/FPSService", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UserLogonR(ByVal UserName As String, ByVal Password As String) As UserLogonRet
            Dim results() As Object = Me.Invoke("UserLogonR", New Object() {UserName, Password})
            ' frmLogon reads Success, ErrorStr, Warning and WarningMsg from the returned object.
            Return CType(results(0),UserLogonRet)
        End Function
    End Class
End Namespace
