' Defines the XML-serialized message shapes for a transaction publishing SOAP service and the
' completion plumbing for its asynchronous publish call. Rate, guest type, employee and
' discount-group contracts are flat records. A transaction detail nests a discount, which nests a
' discount group, so one detail serializes as up to three levels of elements. Every value-type
' property is paired with an XmlIgnore'd Specified flag: XmlSerializer writes the element only
' when that flag is True and sets the flag when the element is read, so callers must set both the
' value and its flag. String and object properties carry IsNullable, so Nothing is sent as an
' explicit nil element rather than dropped. When an asynchronous publish finishes, its results
' array is wrapped in PublishTransactionCompletedEventArgs and handed to handlers of the delegate
' type declared at the end.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace TransactionPublishingService
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services"& _ 
        ".Contracts.TransactionPublishing"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class RateContract
        
        ''' <summary>
        ''' Holds the rate id. Its default of 0 cannot be told apart from a real id of 0, which is
        ''' why ExternalRateIdSpecified exists alongside it.
        ''' </summary>
        Private externalRateIdField As Integer
        
        ''' <summary>
        ''' Governs whether ExternalRateId is emitted. With ExternalRateId = 7 and this left False,
        ''' the serialized RateContract has no ExternalRateId element at all. On reading,
        ''' XmlSerializer sets it True only when the element was present.
        ''' </summary>
        Private externalRateIdFieldSpecified As Boolean
        
        ''' <summary>
        ''' Being marked IsNullable, a Nothing name still produces a Name element, flagged nil, so
        ''' the element is present in every serialized RateContract.
        ''' </summary>
        Private nameField As String
        
        '''<remarks/>
        Public Property ExternalRateId() As Integer
            Get
                Return Me.externalRateIdField
            End Get
            Set
                ' Setting the value does not touch the Specified flag, so a caller that also
                ' forgets ExternalRateIdSpecified sends a message without the id.
                Me.externalRateIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ExternalRateIdSpecified() As Boolean
            Get
                ' XmlSerializer reads this before writing ExternalRateId to decide whether to emit
                ' that element.
                Return Me.externalRateIdFieldSpecified
            End Get
            Set
                Me.externalRateIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElement(IsNullable:=true)>  _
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
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services"& _ 
        ".Contracts.TransactionPublishing"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GuestTypeContract
        
        ''' <summary>
        ''' Uses the same value and flag pairing as RateContract, but this contract carries two ids,
        ''' each with its own flag.
        ''' </summary>
        Private externalGuestTypeIdField As Integer
        
        Private externalGuestTypeIdFieldSpecified As Boolean
        
        Private nameField As String
        
        ''' <summary>
        ''' Serialized independently of the external id. Setting SystemGuestTypeId = 3 with only
        ''' SystemGuestTypeIdSpecified True yields a message that holds the system id and no
        ''' external id.
        ''' </summary>
        Private systemGuestTypeIdField As Integer
        
        Private systemGuestTypeIdFieldSpecified As Boolean
        
        '''<remarks/>
        Public Property ExternalGuestTypeId() As Integer
            Get
                Return Me.externalGuestTypeIdField
            End Get
            Set
                Me.externalGuestTypeIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ExternalGuestTypeIdSpecified() As Boolean
            Get
                Return Me.externalGuestTypeIdFieldSpecified
            End Get
            Set
                Me.externalGuestTypeIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElement(IsNullable:=true)>  _
        Public Property Name() As String
            Get
                Return Me.nameField
            End Get
            Set
                Me.nameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property SystemGuestTypeId() As Integer
            Get
                Return Me.systemGuestTypeIdField
            End Get
            Set
                ' Updating this id leaves ExternalGuestTypeId and both Specified flags unchanged.
                Me.systemGuestTypeIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property SystemGuestTypeIdSpecified() As Boolean
            Get
                Return Me.systemGuestTypeIdFieldSpecified
            End Get
            Set
                Me.systemGuestTypeIdFieldSpecified = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services"& _ 
        ".Contracts.TransactionPublishing"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class EmployeeContract
        
        ''' <summary>
        ''' A string identifier kept apart from the integer ExternalEmployeeId; as a reference type
        ''' it needs no Specified flag, and Nothing is sent as nil.
        ''' </summary>
        Private employeeNumberField As String
        
        Private externalEmployeeIdField As Integer
        
        Private externalEmployeeIdFieldSpecified As Boolean
        
        Private firstNameField As String
        
        ''' <summary>
        ''' Needs its own flag because False is both the default and a meaningful value. With
        ''' IsDeletedSpecified False the element is omitted, so no deletion state is sent at all
        ''' rather than an explicit False.
        ''' </summary>
        Private isDeletedField As Boolean
        
        Private isDeletedFieldSpecified As Boolean
        
        Private lastNameField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElement(IsNullable:=true)>  _
        Public Property EmployeeNumber() As String
            Get
                Return Me.employeeNumberField
            End Get
            Set
                Me.employeeNumberField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ExternalEmployeeId() As Integer
            Get
                Return Me.externalEmployeeIdField
            End Get
            Set
                ' As with the other ids, pair this with ExternalEmployeeIdSpecified = True to have
                ' it serialized.
                Me.externalEmployeeIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ExternalEmployeeIdSpecified() As Boolean
            Get
                Return Me.externalEmployeeIdFieldSpecified
            End Get
            Set
                Me.externalEmployeeIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElement(IsNullable:=true)>  _
        Public Property FirstName() As String
            Get
                Return Me.firstNameField
            End Get
            Set
                Me.firstNameField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property IsDeleted() As Boolean
            Get
                Return Me.isDeletedField
            End Get
            Set
                ' Assigning IsDeleted = True alone does not put the deletion on the wire;
                ' IsDeletedSpecified must also be set True.
                Me.isDeletedField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property IsDeletedSpecified() As Boolean
            Get
                Return Me.isDeletedFieldSpecified
            End Get
            Set
                Me.isDeletedFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElement(IsNullable:=true)>  _
        Public Property LastName() As String
            Get
                Return Me.lastNameField
            End Get
            Set
                Me.lastNameField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services"& _ 
        ".Contracts.TransactionPublishing"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DiscountGroupContract
        
        ''' <summary>
        ''' Uses the same pairing as the other contracts. DiscountContract.DiscountGroup nests this
        ''' type.
        ''' </summary>
        Private externalDiscountGroupIdField As Integer
        
        Private externalDiscountGroupIdFieldSpecified As Boolean
        
        Private nameField As String
        
        '''<remarks/>
        Public Property ExternalDiscountGroupId() As Integer
            Get
                Return Me.externalDiscountGroupIdField
            End Get
            Set
                Me.externalDiscountGroupIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ExternalDiscountGroupIdSpecified() As Boolean
            Get
                Return Me.externalDiscountGroupIdFieldSpecified
            End Get
            Set
                Me.externalDiscountGroupIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElement(IsNullable:=true)>  _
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
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services"& _ 
        ".Contracts.TransactionPublishing"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class DiscountContract
        
        ''' <summary>
        ''' Nested reference to the discount's group. Being IsNullable, a Nothing group is written
        ''' as a nil DiscountGroup element, while a non-Nothing group is serialized in full as a
        ''' child element.
        ''' </summary>
        Private discountGroupField As DiscountGroupContract
        
        Private externalDiscountIdField As Integer
        
        Private externalDiscountIdFieldSpecified As Boolean
        
        Private nameField As String
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElement(IsNullable:=true)>  _
        Public Property DiscountGroup() As DiscountGroupContract
            Get
                Return Me.discountGroupField
            End Get
            Set
                ' Assignment stores the reference, so later edits to the same
                ' DiscountGroupContract object are seen through this discount too.
                Me.discountGroupField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property ExternalDiscountId() As Integer
            Get
                Return Me.externalDiscountIdField
            End Get
            Set
                ' Like every integer id here, it is serialized only when
                ' ExternalDiscountIdSpecified is True.
                Me.externalDiscountIdField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property ExternalDiscountIdSpecified() As Boolean
            Get
                Return Me.externalDiscountIdFieldSpecified
            End Get
            Set
                Me.externalDiscountIdFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElement(IsNullable:=true)>  _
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
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services"& _ 
        ".Contracts.TransactionPublishing"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class TransactionDetailContract
        
        ''' <summary>
        ''' The amount is written as xs:decimal only when AmountSpecified is True. An Amount of 0
        ''' with the flag set is sent as an explicit zero, while leaving the flag False omits the
        ''' element.
        ''' </summary>
        Private amountField As Decimal
        
        Private amountFieldSpecified As Boolean
        
        ''' <summary>
        ''' The enum value is written as its member name, so Tax1Amount becomes the element text
        ''' Tax1Amount. The field defaults to ParkingFee, the first member, so an unassigned
        ''' DetailType with DetailTypeSpecified True sends ParkingFee.
        ''' </summary>
        Private detailTypeField As DetailTypeEnum
        
        Private detailTypeFieldSpecified As Boolean
        
        ''' <summary>
        ''' Top of the detail, discount and group chain. Nothing is sent as a nil Discount element.
        ''' </summary>
        Private discountField As DiscountContract
        
        '''<remarks/>
        Public Property Amount() As Decimal
            Get
                Return Me.amountField
            End Get
            Set
                Me.amountField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property AmountSpecified() As Boolean
            Get
                Return Me.amountFieldSpecified
            End Get
            Set
                Me.amountFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property DetailType() As DetailTypeEnum
            Get
                Return Me.detailTypeField
            End Get
            Set
                Me.detailTypeField = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property DetailTypeSpecified() As Boolean
            Get
                Return Me.detailTypeFieldSpecified
            End Get
            Set
                ' XmlSerializer sets this True when a DetailType element is read. A deserialized
                ' detail with this False had no type in the message, and DetailType then reads as
                ' ParkingFee.
                Me.detailTypeFieldSpecified = value
            End Set
        End Property
        
        '''<remarks/>
        <System.Xml.Serialization.XmlElement(IsNullable:=true)>  _
        Public Property Discount() As DiscountContract
            Get
                Return Me.discountField
            End Get
            Set
                Me.discountField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/RENVIREL.EnterpriseReports.Web.Services"& _ 
        ".Contracts.TransactionPublishing"),  _
     System.SerializableAttribute()>  _
    Public Enum DetailTypeEnum
        
        '''<remarks/>
        ParkingFee
        
        '''<remarks/>
        TotalBilled
        
        '''<remarks/>
        TotalDiscounts
        
        '''<remarks/>
        TotalServices
        
        '''<remarks/>
        Tax1Amount
        
        '''<remarks/>
        Tax2Amount
        
        '''<remarks/>
        Tax3Amount
        
        '''<remarks/>
        Tax4Amount
        
        '''<remarks/>
        PrepaidParking
        
        '''<remarks/>
        PrepaidServices
        
        '''<remarks/>
        Surcharge
        
        '''<remarks/>
        TipAmount
        
        '''<remarks/>
        TotalFee
    End Enum
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class PublishTransactionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw results of the asynchronous call. Result reads only element 0, as the publish
        ''' response.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend, so only code in this assembly builds these arguments. The error and the
        ''' cancel state go to the base class, which exposes them as Error and Cancelled.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The results are kept even when an exception was passed; Result guards access to
            ' them.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As PublishTransactionResponse
            Get
                ' Throws before the cast when the call failed or was cancelled. The base class
                ' raises a TargetInvocationException wrapping Error, or InvalidOperationException
                ' on cancel, so handlers should check Error and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' The cast is still checked at run time, so an element 0 of another type fails
                ' here with an invalid cast, while a Nothing element yields Nothing.
                Return CType(Me.results(0),PublishTransactionResponse)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub PublishTransactionCompletedEventHandler(ByVal sender As Object, ByVal e As PublishTransactionCompletedEventArgs)
    
End Namespace
