' Wraps one SOAP operation, PublishTransaction, in a client proxy class together with the
' XML-serializable contract classes that carry its request and response. A caller builds a
' PublishTransactionRequest holding a TransactionContract, which in turn holds locations, details,
' employee, guest type and rate. The caller passes it to PublishTransaction or
' PublishTransactionAsync and gets back a PublishTransactionResponse, which extends BaseResponse.
' The proxy's constructor, Url setter and UseDefaultCredentials setter share one flag. Through it,
' default credentials are switched on only for a localhost endpoint and dropped when the endpoint
' moves elsewhere, unless a caller set them directly. Each value-type member paired with an
' XxxSpecified flag is written to XML only when that flag is True.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace TransactionPublishingService
    
    ''' <summary>
    ''' The binding name and namespace here must match the service description. The XmlInclude of
    ''' BaseResponse lets the serializer handle the response hierarchy, which BaseResponse itself
    ''' extends to PublishTransactionResponse.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_ITransactionPublishingService", [Namespace]:="http://tempuri.org/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(BaseResponse))>  _
    Public Class TransactionPublishingService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback for PublishTransactionAsync. It is created on first use and reused
        ''' for every later async call made through this instance.
        ''' </summary>
        Private PublishTransactionOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the credential choice counts as the caller's own. While False, moving Url from
        ''' a localhost endpoint to a non-local one switches default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The endpoint comes from application settings and is assigned through the shadowed
            ' Url setter below, so the credential rule applies from the start.
            Me.Url = My.MySettings.Default.ALRIRIX_TransactionPublishingService_TransactionPublishingService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigning through the shadowed property marks the choice as explicit, so the
                ' next line must reset the flag. Without that reset, a later move to a remote Url
                ' would keep sending default credentials.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag is set True, so later Url changes never alter
                ' credentials on their own.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that credentials switched on for a local endpoint can be
        ''' switched off when the endpoint changes.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: the current Url is localhost on port 8080, the flag is False and the
                ' new value names a remote host, so UseDefaultCredentials becomes False before the
                ' URL is stored. If the new value is also localhost on a high port, credentials
                ' stay on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, so this automatic change is not recorded
                    ' as an explicit choice.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so any caller assignment, including False, is recorded as
        ''' explicit and is then left alone by the Url setter.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event PublishTransactionCompleted As PublishTransactionCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/ITransactionPublishingService/PublishTransaction", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PublishTransaction(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal request As PublishTransactionRequest) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> PublishTransactionResponse
            ' Invoke serializes the request as a wrapped document/literal body, posts it to Url
            ' and blocks until the reply arrives. Element 0 of the result array is the
            ' deserialized response, and a SOAP fault surfaces as an exception rather than as a
            ' return value. A Nothing request is written as a nil element because of IsNullable.
            Dim results() As Object = Me.Invoke("PublishTransaction", New Object() {request})
            Return CType(results(0),PublishTransactionResponse)
        End Function
        
        '''<remarks/>
        Public Overloads Sub PublishTransactionAsync(ByVal request As PublishTransactionRequest)
            ' Passes Nothing as the user state, so completions started through this overload
            ' cannot be told apart by their state object.
            Me.PublishTransactionAsync(request, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub PublishTransactionAsync(ByVal request As PublishTransactionRequest, ByVal userState As Object)
            If (Me.PublishTransactionOperationCompleted Is Nothing) Then
                ' The delegate is built once and then reused for all later calls.
                Me.PublishTransactionOperationCompleted = AddressOf Me.OnPublishTransactionOperationCompleted
            End If
            ' InvokeAsync returns at once. The reply goes to the callback, which the base class
            ' posts to the synchronization context captured when the call began, so
            ' PublishTransactionCompleted handlers run there.
            Me.InvokeAsync("PublishTransaction", New Object() {request}, Me.PublishTransactionOperationCompleted, userState)
        End Sub
        
        Private Sub OnPublishTransactionOperationCompleted(ByVal arg As Object)
            ' PublishTransactionCompletedEvent is the backing delegate VB creates for the event.
            ' When no handler is attached, the outcome, including any error, is dropped.
            If (Not (Me.PublishTransactionCompletedEvent) Is Nothing) Then
                ' Results, Error, Cancelled and UserState are carried into the event arguments, so
                ' a failed call reports its exception through Error instead of throwing.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PublishTransactionCompleted(Me, New PublishTransactionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class, which cancels the pending async call that was started
            ' with the same userState object.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an endpoint as local only when its host equals "localhost" ignoring case and its
        ''' port is 1024 or above.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' A Nothing URL counts as not local and never reaches the Uri constructor.
                Return false
            End If
            ' A relative or malformed URL makes this constructor throw, and the exception surfaces
            ' from the proxy constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services.Co"& _
        "ntracts.TransactionPublishing")>  _
    Public Class PublishTransactionRequest
        
        ''' <summary>
        ''' PropertyId is written only when PropertyIdSpecified is True. Setting PropertyId while
        ''' leaving the flag False omits the element entirely.
        ''' </summary>
        Private propertyIdField As Integer
        
        ''' <summary>
        ''' XmlIgnore keeps the flag itself out of the XML. The serializer reads it when writing and
        ''' sets it when reading a document that contains the element.
        ''' </summary>
        Private propertyIdFieldSpecified As Boolean
        
        ''' <summary>
        ''' A Nothing transaction is written as a nil element rather than omitted, because the
        ''' property is marked IsNullable.
        ''' </summary>
        Private transactionField As TransactionContract
        
        '''<remarks/>
        Public Property PropertyId() As Integer
            Get
                Return Me.propertyIdField
            End Get
            Set
                Me.propertyIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PropertyIdSpecified() As Boolean
            Get
                Return Me.propertyIdFieldSpecified
            End Get
            Set
                Me.propertyIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Transaction() As TransactionContract
            Get
                Return Me.transactionField
            End Get
            Set
                Me.transactionField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services.Co"& _
        "ntracts.TransactionPublishing")>  _
    Public Class TransactionContract
        
        ''' <summary>
        ''' A Date cannot be Nothing, so ArrivalDateTimeSpecified alone decides whether the arrival
        ''' time is sent.
        ''' </summary>
        Private arrivalDateTimeField As Date
        
        Private arrivalDateTimeFieldSpecified As Boolean
        
        Private arrivalLocationField As LocationContract
        
        ''' <summary>
        ''' Details is serialized as a wrapped array. Nothing gives a nil wrapper element, and an
        ''' empty array gives an empty wrapper element.
        ''' </summary>
        Private detailsField() As TransactionDetailContract
        
        Private employeeField As EmployeeContract
        
        Private externalTransactionIdField As Long
        
        Private externalTransactionIdFieldSpecified As Boolean
        
        ''' <summary>
        ''' Zero and absent are told apart only by the flag. FreeDays 0 with FreeDaysSpecified True
        ''' sends 0, while the flag False sends no element at all; PaidDays follows the same rule.
        ''' </summary>
        Private freeDaysField As Integer
        
        Private freeDaysFieldSpecified As Boolean
        
        Private guestTypeField As GuestTypeContract
        
        ''' <summary>
        ''' String members have no Specified flag. Nothing is written as a nil element because of
        ''' IsNullable.
        ''' </summary>
        Private licenseField As String
        
        ''' <summary>
        ''' Nullable with a flag gives three states. With the flag False the element is omitted,
        ''' with the flag True and Nothing it is written as nil, and with the flag True and a value
        ''' the date is written.
        ''' </summary>
        Private paidDateTimeField As System.Nullable(Of Date)
        
        Private paidDateTimeFieldSpecified As Boolean
        
        Private paidDaysField As Integer
        
        Private paidDaysFieldSpecified As Boolean
        
        Private parkingTransIdField As Long
        
        Private parkingTransIdFieldSpecified As Boolean
        
        Private paymentMethodIdField As Integer
        
        Private paymentMethodIdFieldSpecified As Boolean
        
        Private playerCardField As String
        
        Private postedDateTimeField As System.Nullable(Of Date)
        
        Private postedDateTimeFieldSpecified As Boolean
        
        Private rateField As RateContract
        
        Private referenceNumberField As String
        
        Private requestDateTimeField As System.Nullable(Of Date)
        
        Private requestDateTimeFieldSpecified As Boolean
        
        Private requestLocationField As LocationContract
        
        Private ticketNumberField As String
        
        ''' <summary>
        ''' Nullable here, while PublishTransactionResponse.TransactionId is a plain Long. Moving a
        ''' value from this member into a Long needs a HasValue check first.
        ''' </summary>
        Private transactionIdField As System.Nullable(Of Long)
        
        Private transactionIdFieldSpecified As Boolean
        
        '''<remarks/>
        Public Property ArrivalDateTime() As Date
            Get
                Return Me.arrivalDateTimeField
            End Get
            Set
                Me.arrivalDateTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ArrivalDateTimeSpecified() As Boolean
            Get
                Return Me.arrivalDateTimeFieldSpecified
            End Get
            Set
                Me.arrivalDateTimeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ArrivalLocation() As LocationContract
            Get
                Return Me.arrivalLocationField
            End Get
            Set
                Me.arrivalLocationField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)>  _
        Public Property Details() As TransactionDetailContract()
            Get
                Return Me.detailsField
            End Get
            Set
                Me.detailsField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Employee() As EmployeeContract
            Get
                Return Me.employeeField
            End Get
            Set
                Me.employeeField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ExternalTransactionId() As Long
            Get
                Return Me.externalTransactionIdField
            End Get
            Set
                Me.externalTransactionIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ExternalTransactionIdSpecified() As Boolean
            Get
                Return Me.externalTransactionIdFieldSpecified
            End Get
            Set
                Me.externalTransactionIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property FreeDays() As Integer
            Get
                Return Me.freeDaysField
            End Get
            Set
                Me.freeDaysField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property FreeDaysSpecified() As Boolean
            Get
                Return Me.freeDaysFieldSpecified
            End Get
            Set
                Me.freeDaysFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property GuestType() As GuestTypeContract
            Get
                Return Me.guestTypeField
            End Get
            Set
                Me.guestTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property License() As String
            Get
                Return Me.licenseField
            End Get
            Set
                Me.licenseField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property PaidDateTime() As System.Nullable(Of Date)
            Get
                Return Me.paidDateTimeField
            End Get
            Set
                Me.paidDateTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PaidDateTimeSpecified() As Boolean
            Get
                Return Me.paidDateTimeFieldSpecified
            End Get
            Set
                Me.paidDateTimeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PaidDays() As Integer
            Get
                Return Me.paidDaysField
            End Get
            Set
                Me.paidDaysField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PaidDaysSpecified() As Boolean
            Get
                Return Me.paidDaysFieldSpecified
            End Get
            Set
                Me.paidDaysFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ParkingTransId() As Long
            Get
                Return Me.parkingTransIdField
            End Get
            Set
                Me.parkingTransIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ParkingTransIdSpecified() As Boolean
            Get
                Return Me.parkingTransIdFieldSpecified
            End Get
            Set
                Me.parkingTransIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property PaymentMethodId() As Integer
            Get
                Return Me.paymentMethodIdField
            End Get
            Set
                Me.paymentMethodIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PaymentMethodIdSpecified() As Boolean
            Get
                Return Me.paymentMethodIdFieldSpecified
            End Get
            Set
                Me.paymentMethodIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property PlayerCard() As String
            Get
                Return Me.playerCardField
            End Get
            Set
                Me.playerCardField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property PostedDateTime() As System.Nullable(Of Date)
            Get
                Return Me.postedDateTimeField
            End Get
            Set
                Me.postedDateTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property PostedDateTimeSpecified() As Boolean
            Get
                Return Me.postedDateTimeFieldSpecified
            End Get
            Set
                Me.postedDateTimeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Rate() As RateContract
            Get
                Return Me.rateField
            End Get
            Set
                Me.rateField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ReferenceNumber() As String
            Get
                Return Me.referenceNumberField
            End Get
            Set
                Me.referenceNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property RequestDateTime() As System.Nullable(Of Date)
            Get
                Return Me.requestDateTimeField
            End Get
            Set
                Me.requestDateTimeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property RequestDateTimeSpecified() As Boolean
            Get
                Return Me.requestDateTimeFieldSpecified
            End Get
            Set
                Me.requestDateTimeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property RequestLocation() As LocationContract
            Get
                Return Me.requestLocationField
            End Get
            Set
                Me.requestLocationField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property TicketNumber() As String
            Get
                Return Me.ticketNumberField
            End Get
            Set
                Me.ticketNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property TransactionId() As System.Nullable(Of Long)
            Get
                Return Me.transactionIdField
            End Get
            Set
                Me.transactionIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TransactionIdSpecified() As Boolean
            Get
                Return Me.transactionIdFieldSpecified
            End Get
            Set
                Me.transactionIdFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services.Co"& _
        "ntracts.TransactionPublishing")>  _
    Public Class LocationContract
        
        ''' <summary>
        ''' Same pattern as the other contracts: ExternalLocationId is sent only with its flag set,
        ''' and a Nothing Name is written as nil.
        ''' </summary>
        Private externalLocationIdField As Integer
        
        Private externalLocationIdFieldSpecified As Boolean
        
        Private nameField As String
        
        '''<remarks/>
        Public Property ExternalLocationId() As Integer
            Get
                Return Me.externalLocationIdField
            End Get
            Set
                Me.externalLocationIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ExternalLocationIdSpecified() As Boolean
            Get
                Return Me.externalLocationIdFieldSpecified
            End Get
            Set
                Me.externalLocationIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(PublishTransactionResponse)),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services.Co"& _
        "ntracts")>  _
    Public Class BaseResponse
        
        ''' <summary>
        ''' A nil or missing ErrorMessage in the reply deserializes to Nothing.
        ''' </summary>
        Private errorMessageField As String
        
        ''' <summary>
        ''' IsSuccess reads False both when the service sent false and when the element was absent.
        ''' IsSuccessSpecified, which the serializer sets when it finds the element, tells the two
        ''' apart.
        ''' </summary>
        Private isSuccessField As Boolean
        
        Private isSuccessFieldSpecified As Boolean
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property ErrorMessage() As String
            Get
                Return Me.errorMessageField
            End Get
            Set
                Me.errorMessageField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IsSuccess() As Boolean
            Get
                Return Me.isSuccessField
            End Get
            Set
                Me.isSuccessField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property IsSuccessSpecified() As Boolean
            Get
                Return Me.isSuccessFieldSpecified
            End Get
            Set
                Me.isSuccessFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services.Co"& _
        "ntracts.TransactionPublishing")>  _
    Public Class PublishTransactionResponse
        Inherits BaseResponse
        
        ''' <summary>
        ''' A plain Long, so an absent element leaves 0. Check TransactionIdSpecified before
        ''' trusting the value.
        ''' </summary>
        Private transactionIdField As Long
        
        Private transactionIdFieldSpecified As Boolean
        
        '''<remarks/>
        Public Property TransactionId() As Long
            Get
                Return Me.transactionIdField
            End Get
            Set
                Me.transactionIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TransactionIdSpecified() As Boolean
            Get
                Return Me.transactionIdFieldSpecified
            End Get
            Set
                Me.transactionIdFieldSpecified = value
            End Set
        End Property
    End Class
    
End Namespace
