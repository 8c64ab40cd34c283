' Holds the reply types of a web service client. There are two groups: plain data classes, whose
' properties XmlSerializer fills from XML reply elements, and AsyncCompletedEventArgs subclasses,
' which hand the results of asynchronous calls to event handlers. Each data class pairs a Success
' flag and an ErrorStr message with values for its call, such as reference ids, hit counts, image
' data and prompt/value arrays. Each event-args class keeps the raw results array passed to its
' Friend constructor. It exposes fixed positions of that array as typed read-only properties, and
' throws first if the call failed or was cancelled. The order of positions in each results array
' must therefore match these getters exactly, and several event-args classes wrap a whole data
' class at position 0 instead.
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace FPS

    ''' <summary>
    ''' Serializable permits runtime serialization of instances, and DebuggerStepThrough makes the
    ''' debugger step over these accessors. XmlTypeAttribute binds the class to the service's XML
    ''' namespace, which XmlSerializer applies when reading and writing its elements, so that string
    ''' must keep matching the replies. This class carries a search submission outcome: Success,
    ''' ErrorStr and ReferenceId.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dataworksplus.com/FPS/FPSService")>  _
    Public Class SearchRet

        ''' <summary>
        ''' A Boolean, so it reads False until set, and callers cannot tell an unset value from a
        ''' reply that reported failure.
        ''' </summary>
        Private successField As Boolean

        ''' <summary>
        ''' Stays Nothing unless set; when the reply has no matching element, XmlSerializer leaves
        ''' it untouched, so callers should test for Nothing as well as for an empty string.
        ''' </summary>
        Private errorStrField As String

        ''' <summary>
        ''' Taken from the reply as given; no format check happens here, and an empty string or
        ''' Nothing passes through unchanged.
        ''' </summary>
        Private referenceIdField As String

        ''' <summary>
        ''' Every property in the data classes reads and writes its backing field directly, with no
        ''' validation, so any value, including Nothing, is stored exactly as assigned.
        ''' </summary>
        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property

        Public Property ErrorStr() As String
            Get
                Return Me.errorStrField
            End Get
            Set
                Me.errorStrField = value
            End Set
        End Property

        Public Property ReferenceId() As String
            Get
                Return Me.referenceIdField
            End Get
            Set
                Me.referenceIdField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Logon reply that holds a separate Warning flag and WarningMsg besides Success and ErrorStr;
    ''' nothing links the two Booleans, so both can be True at once.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dataworksplus.com/FPS/FPSService")>  _
    Public Class UserLogonRet

        Private successField As Boolean

        Private errorStrField As String

        ''' <summary>
        ''' False by default, so a reply without a warning element reads as no warning.
        ''' </summary>
        Private warningField As Boolean

        ''' <summary>
        ''' Stored apart from Warning and may be Nothing even when Warning is True.
        ''' </summary>
        Private warningMsgField As String

        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property

        Public Property ErrorStr() As String
            Get
                Return Me.errorStrField
            End Get
            Set
                Me.errorStrField = value
            End Set
        End Property

        Public Property Warning() As Boolean
            Get
                Return Me.warningField
            End Get
            Set
                Me.warningField = value
            End Set
        End Property

        Public Property WarningMsg() As String
            Get
                Return Me.warningMsgField
            End Get
            Set
                Me.warningMsgField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Device registration reply; RegistrationPending is a second Boolean beside Success, and any
    ''' combination of the two can be stored.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dataworksplus.com/FPS/FPSService")>  _
    Public Class DeviceRegistrationRet

        Private successField As Boolean

        Private errorStrField As String

        ''' <summary>
        ''' Defaults to False when the reply omits it.
        ''' </summary>
        Private registrationPendingField As Boolean

        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property

        Public Property ErrorStr() As String
            Get
                Return Me.errorStrField
            End Get
            Set
                Me.errorStrField = value
            End Set
        End Property

        Public Property RegistrationPending() As Boolean
            Get
                Return Me.registrationPendingField
            End Get
            Set
                Me.registrationPendingField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Minimal reply with only Success and ErrorStr. The other reply classes repeat these two
    ''' members instead of inheriting them, so no shared type exists and each class must be read on
    ''' its own.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dataworksplus.com/FPS/FPSService")>  _
    Public Class Ret

        Private successField As Boolean

        Private errorStrField As String

        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property

        Public Property ErrorStr() As String
            Get
                Return Me.errorStrField
            End Get
            Set
                Me.errorStrField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Search history reply holding six arrays (ReferenceIds, SearchPending, NumberOfHits,
    ''' SearchFailure, SearchFailureMsg and SearchDT) plus ReferenceIdsCount. The class never checks
    ''' that the array lengths agree or that ReferenceIdsCount equals ReferenceIds.Length. Code that
    ''' indexes several of these arrays at one position should bound its loop by each array it uses.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dataworksplus.com/FPS/FPSService")>  _
    Public Class SearchHistoryAllRet

        Private successField As Boolean

        Private errorStrField As String

        ''' <summary>
        ''' Array fields are Nothing until set, not empty arrays, so a loop over them needs a
        ''' Nothing check first.
        ''' </summary>
        Private referenceIdsField() As String

        ''' <summary>
        ''' Set independently of ReferenceIds, and a mismatch is kept as given; for example, a count
        ''' of 3 with a two-element array makes an access at index 2 throw IndexOutOfRangeException.
        ''' </summary>
        Private referenceIdsCountField As Integer

        Private searchPendingField() As Boolean

        Private numberOfHitsField() As Integer

        Private searchFailureField() As Boolean

        ''' <summary>
        ''' Strings may be Nothing inside the array even when the array itself is present.
        ''' </summary>
        Private searchFailureMsgField() As String

        ''' <summary>
        ''' Held as strings, so no parsing or format check happens here; any conversion is up to the
        ''' reader.
        ''' </summary>
        Private searchDTField() As String

        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property

        Public Property ErrorStr() As String
            Get
                Return Me.errorStrField
            End Get
            Set
                Me.errorStrField = value
            End Set
        End Property

        ''' <summary>
        ''' The getter returns the stored array reference itself, not a copy, so a caller that
        ''' changes an element also changes this object; the same holds for every array property in
        ''' this file.
        ''' </summary>
        Public Property ReferenceIds() As String()
            Get
                Return Me.referenceIdsField
            End Get
            Set
                Me.referenceIdsField = value
            End Set
        End Property

        ''' <summary>
        ''' Plain Integer defaulting to 0 when the reply omits it.
        ''' </summary>
        Public Property ReferenceIdsCount() As Integer
            Get
                Return Me.referenceIdsCountField
            End Get
            Set
                Me.referenceIdsCountField = value
            End Set
        End Property

        ''' <summary>
        ''' A missing element in the XML reads as False once stored in this array, the same as an
        ''' explicit False.
        ''' </summary>
        Public Property SearchPending() As Boolean()
            Get
                Return Me.searchPendingField
            End Get
            Set
                Me.searchPendingField = value
            End Set
        End Property

        Public Property NumberOfHits() As Integer()
            Get
                Return Me.numberOfHitsField
            End Get
            Set
                Me.numberOfHitsField = value
            End Set
        End Property

        Public Property SearchFailure() As Boolean()
            Get
                Return Me.searchFailureField
            End Get
            Set
                Me.searchFailureField = value
            End Set
        End Property

        Public Property SearchFailureMsg() As String()
            Get
                Return Me.searchFailureMsgField
            End Get
            Set
                Me.searchFailureMsgField = value
            End Set
        End Property

        Public Property SearchDT() As String()
            Get
                Return Me.searchDTField
            End Get
            Set
                Me.searchDTField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Shorter history reply with only ReferenceIds and ReferenceIdsCount and none of the status
    ''' arrays of SearchHistoryAllRet; the count and the array length are still not checked against
    ''' each other.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dataworksplus.com/FPS/FPSService")>  _
    Public Class SearchHistoryRet

        Private successField As Boolean

        Private errorStrField As String

        Private referenceIdsField() As String

        Private referenceIdsCountField As Integer

        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property

        Public Property ErrorStr() As String
            Get
                Return Me.errorStrField
            End Get
            Set
                Me.errorStrField = value
            End Set
        End Property

        Public Property ReferenceIds() As String()
            Get
                Return Me.referenceIdsField
            End Get
            Set
                Me.referenceIdsField = value
            End Set
        End Property

        Public Property ReferenceIdsCount() As Integer
            Get
                Return Me.referenceIdsCountField
            End Get
            Set
                Me.referenceIdsCountField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Same members as SearchResultReturnRet, except that Image is a String rather than a Byte
    ''' array, so turning the image text into bytes happens outside this class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dataworksplus.com/FPS/FPSService")>  _
    Public Class SearchResultReturnTRet

        Private successField As Boolean

        Private errorStrField As String

        ''' <summary>
        ''' Plain text from the reply; no encoding or length check is applied here.
        ''' </summary>
        Private imageField As String

        ''' <summary>
        ''' DataPrompts and DataVals are separate arrays stored next to NumDataItems; nothing here
        ''' ties their lengths to each other or to the count.
        ''' </summary>
        Private dataPromptsField() As String

        Private dataValsField() As String

        ''' <summary>
        ''' Defaults to 0 when absent, even if the arrays hold items.
        ''' </summary>
        Private numDataItemsField As Integer

        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property

        Public Property ErrorStr() As String
            Get
                Return Me.errorStrField
            End Get
            Set
                Me.errorStrField = value
            End Set
        End Property

        Public Property Image() As String
            Get
                Return Me.imageField
            End Get
            Set
                Me.imageField = value
            End Set
        End Property

        Public Property DataPrompts() As String()
            Get
                Return Me.dataPromptsField
            End Get
            Set
                Me.dataPromptsField = value
            End Set
        End Property

        Public Property DataVals() As String()
            Get
                Return Me.dataValsField
            End Get
            Set
                Me.dataValsField = value
            End Set
        End Property

        Public Property NumDataItems() As Integer
            Get
                Return Me.numDataItemsField
            End Get
            Set
                Me.numDataItemsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Result-return reply whose Image is binary; its other members match SearchResultReturnTRet.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dataworksplus.com/FPS/FPSService")>  _
    Public Class SearchResultReturnRet

        Private successField As Boolean

        Private errorStrField As String

        ''' <summary>
        ''' Nothing until set, and may stay Nothing when the reply has no image element.
        ''' </summary>
        Private imageField() As Byte

        Private dataPromptsField() As String

        Private dataValsField() As String

        Private numDataItemsField As Integer

        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property

        Public Property ErrorStr() As String
            Get
                Return Me.errorStrField
            End Get
            Set
                Me.errorStrField = value
            End Set
        End Property

        ''' <summary>
        ''' The base64Binary data type makes XmlSerializer read and write the byte array as Base64
        ''' text, so the bytes arrive already decoded; for example, the element text AQID becomes
        ''' the three bytes 1, 2, 3.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")>  _
        Public Property Image() As Byte()
            Get
                Return Me.imageField
            End Get
            Set
                Me.imageField = value
            End Set
        End Property

        Public Property DataPrompts() As String()
            Get
                Return Me.dataPromptsField
            End Get
            Set
                Me.dataPromptsField = value
            End Set
        End Property

        Public Property DataVals() As String()
            Get
                Return Me.dataValsField
            End Get
            Set
                Me.dataValsField = value
            End Set
        End Property

        Public Property NumDataItems() As Integer
            Get
                Return Me.numDataItemsField
            End Get
            Set
                Me.numDataItemsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Status reply for one search; SearchPending and NumberOfHits are single values here, whereas
    ''' SearchHistoryAllRet holds them as arrays.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.8009"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://dataworksplus.com/FPS/FPSService")>  _
    Public Class SearchResultsRet

        Private successField As Boolean

        Private errorStrField As String

        ''' <summary>
        ''' False by default, so a missing element reads as not pending.
        ''' </summary>
        Private searchPendingField As Boolean

        ''' <summary>
        ''' Defaults to 0, so a pending search and a finished search with no hits can both read 0;
        ''' check SearchPending before relying on this count.
        ''' </summary>
        Private numberOfHitsField As Integer

        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property

        Public Property ErrorStr() As String
            Get
                Return Me.errorStrField
            End Get
            Set
                Me.errorStrField = value
            End Set
        End Property

        Public Property SearchPending() As Boolean
            Get
                Return Me.searchPendingField
            End Get
            Set
                Me.searchPendingField = value
            End Set
        End Property

        Public Property NumberOfHits() As Integer
            Get
                Return Me.numberOfHitsField
            End Get
            Set
                Me.numberOfHitsField = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Event data for the result-types call. The base AsyncCompletedEventArgs stores the error, the
    ''' cancel flag and the user state, and this subclass adds typed access to a results array laid
    ''' out as: position 0 an Integer, 1 a String array, 2 the Success Boolean and 3 the ErrorStr
    ''' String.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchResultTypesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Raw values of the completed call, kept by reference; each property reads one fixed
        ''' position, so the array must be built in exactly that order.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' Friend, so only code in this assembly can create the event data. The results array is
        ''' stored without any length or type check, and a short or Nothing array fails only later,
        ''' when a property is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property ResultTypeNum() As Integer
            Get
                ' Throws before any value is read if the call ended with an error or was
                ' cancelled. An error raises a TargetInvocationException wrapping Error, and a
                ' cancel raises an InvalidOperationException, so handlers should test Error and
                ' Cancelled first.
                Me.RaiseExceptionIfNecessary
                ' CType unboxes position 0; Nothing there yields 0 rather than an exception, while
                ' a value that cannot convert throws InvalidCastException.
                Return CType(Me.results(0),Integer)
            End Get
        End Property

        Public ReadOnly Property ResultType() As String()
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the stored array itself, not a copy.
                Return CType(Me.results(1),String())
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Success sits at position 2 here, after the two result values, so its index
                ' differs from most other event classes in this file.
                Return CType(Me.results(2),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Nothing at position 3 returns Nothing, not an empty string.
                Return CType(Me.results(3),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Event data for the multi-result call, laid out in eight positions: 0 an Integer, 1 a String
    ''' array, 2 the SearchPending Boolean array, 3 the NumberOfHits Integer array, 4 per-entry
    ''' success flags, 5 per-entry error strings, 6 the overall Success and 7 the overall ErrorStr.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchResultsMultiCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' As with every event class here, the array is stored as passed; its eight positions must
        ''' all be filled for the later getters to work.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property ResultTypeNum() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property

        Public ReadOnly Property ResultType() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String())
            End Get
        End Property

        Public ReadOnly Property SearchPending() As Boolean()
            Get
                Me.RaiseExceptionIfNecessary
                ' Returned as a Boolean array; its length is not checked against the arrays at
                ' positions 1, 3, 4 or 5.
                Return CType(Me.results(2),Boolean())
            End Get
        End Property

        Public ReadOnly Property NumberOfHits() As Integer()
            Get
                Me.RaiseExceptionIfNecessary
                ' Integer array of hit counts; a Nothing element at position 3 returns Nothing
                ' rather than an empty array.
                Return CType(Me.results(3),Integer())
            End Get
        End Property

        Public ReadOnly Property ResultTypeSuccess() As Boolean()
            Get
                Me.RaiseExceptionIfNecessary
                ' These per-entry flags come from position 4 and are separate from the overall
                ' Success at position 6, so they can disagree.
                Return CType(Me.results(4),Boolean())
            End Get
        End Property

        Public ReadOnly Property ResultTypeErrorStr() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(5),String())
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' For example, if item 6 is True and item 4 is {True, False}, Success returns True
                ' while ResultTypeSuccess(1) is False.
                Return CType(Me.results(6),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Overall error text from the last position, 7.
                Return CType(Me.results(7),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Event data with two positions: 0 Success and 1 ErrorStr.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ReviewCommentSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' If results(0) holds Nothing, CType yields False, the same as a reported failure.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The comment text comes first at position 0, followed by Success at 1 and ErrorStr at 2, so
    ''' the status follows the value here.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ReviewCommentRetrieveCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Comment() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' CType of Nothing to String returns Nothing, so a missing comment reads as
                ' Nothing, not an empty string.
                Return CType(Me.results(0),String)
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Queue-submission event data with positions 0 ReferenceId, 1 Success and 2 ErrorStr. The same
    ''' three-position layout is repeated in SearchQueueWSQ, SearchTwoFingerSlap, Search and
    ''' SearchWSQ event args.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchQueueCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property ReferenceId() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Reached only after RaiseExceptionIfNecessary passes, so on an error or cancel
                ' the id is never returned, even if the array holds one.
                Return CType(Me.results(0),String)
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same layout as SearchQueueCompletedEventArgs: 0 ReferenceId, 1 Success and 2 ErrorStr. The
    ''' two classes are separate, so a change in one layout must be matched in that class's own
    ''' getters.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchQueueWSQCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property ReferenceId() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing at position 1 reads as False.
                Return CType(Me.results(1),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Activation event data with Success at position 0 and ErrorStr at 1, and no reference id.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchActivateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Unlike the search classes, the status comes first here because there is no id
                ' before it.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Three positions: 0 ReferenceId, 1 Success and 2 ErrorStr.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchTwoFingerSlapCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property ReferenceId() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing id at position 0 returns Nothing without throwing.
                Return CType(Me.results(0),String)
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Same three-position layout: 0 ReferenceId, 1 Success and 2 ErrorStr.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property ReferenceId() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Wraps the whole SearchRet reply at position 0 instead of spreading its fields over
    ''' positions, so Success, ErrorStr and ReferenceId are read from the returned object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchRCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As SearchRet
            Get
                Me.RaiseExceptionIfNecessary
                ' Casts position 0 to SearchRet; Nothing there gives Nothing, so check the result
                ' before reading its properties, and an object of another type throws
                ' InvalidCastException.
                Return CType(Me.results(0),SearchRet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Also returns a SearchRet at position 0, in the same shape as SearchRCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchRTCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As SearchRet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SearchRet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Three positions: 0 ReferenceId, 1 Success and 2 ErrorStr, matching
    ''' SearchQueueWSQCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchWSQCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property ReferenceId() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Search-status event data with four positions: 0 SearchPending, 1 NumberOfHits, 2 Success and
    ''' 3 ErrorStr. These are the same fields as SearchResultsRet, spread over the array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchResultsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property SearchPending() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property

        Public ReadOnly Property NumberOfHits() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing at position 1 yields 0, which is indistinguishable from no hits.
                Return CType(Me.results(1),Integer)
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(3),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Returns the status as one SearchResultsRet object at position 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchResultsRCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As SearchResultsRet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SearchResultsRet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Six positions: 0 Image bytes, 1 DataPrompts, 2 DataVals, 3 NumDataItems, 4 Success and 5
    ''' ErrorStr; this is the same data that SearchResultReturnRet holds as an object.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchResultReturnCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Image() As Byte()
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing at position 0 returns Nothing, so code that displays the image should
                ' check it first.
                Return CType(Me.results(0),Byte())
            End Get
        End Property

        Public ReadOnly Property DataPrompts() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String())
            End Get
        End Property

        Public ReadOnly Property DataVals() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String())
            End Get
        End Property

        Public ReadOnly Property NumDataItems() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' NumDataItems is read from position 3 and is not compared with the lengths of the
                ' two arrays before it.
                Return CType(Me.results(3),Integer)
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(4),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(5),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Wraps SearchResultReturnRet at position 0, the variant whose Image is a Byte array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchResultReturnRCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As SearchResultReturnRet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SearchResultReturnRet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Wraps SearchResultReturnTRet at position 0, the variant whose Image is a String, so callers
    ''' get text rather than bytes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchResultReturnRTCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As SearchResultReturnTRet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),SearchResultReturnTRet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Data-only counterpart of SearchResultReturnCompletedEventArgs without Image, so every index
    ''' is one lower: 0 DataPrompts, 1 DataVals, 2 NumDataItems, 3 Success and 4 ErrorStr.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchResultDataReturnCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property DataPrompts() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String())
            End Get
        End Property

        Public ReadOnly Property DataVals() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String())
            End Get
        End Property

        Public ReadOnly Property NumDataItems() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' For example, a results array of {prompts, vals, 2, True, Nothing} gives
                ' NumDataItems 2, Success True and ErrorStr Nothing.
                Return CType(Me.results(2),Integer)
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(3),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(4),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Three positions: 0 Image bytes, 1 Success and 2 ErrorStr.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.7905"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SearchResultThumbnailReturnCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Image() As Byte()
            Get
                Me.RaiseExceptionIfNecessary
                ' Returns the stored byte array itself, not a copy, so changes made by a handler
                ' are seen by anyone else holding it.
                Return CType(Me.results(0),Byte())
            End Get
        End Property

        Public ReadOnly Property Success() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),Boolean)
            End Get
        End Property

        Public ReadOnly Property ErrorStr() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
    End Class
End Namespace
