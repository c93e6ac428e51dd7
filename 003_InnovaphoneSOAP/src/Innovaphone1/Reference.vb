' Defines the data types and completion callbacks for calling a SOAP service from Visual Basic.
' Plain classes are mapped by XmlSerializer to and from SOAP-encoded elements, and there is one
' AsyncCompletedEventArgs subclass for each asynchronous operation that returns data, plus the
' delegates that handle those completions. Reply data lands in AnyInfo, which gathers arrays of
' UserInfo, CallInfo, RegInfo and Info, while UserInfo nests Group entries and CallInfo nests No
' entries. Each completion args class keeps the decoded reply as an untyped object array, and its
' typed properties read fixed positions in it only after checking for an error or cancellation.
' The types share no state beyond each instance's own fields, and they need no particular call
' order.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Innovaphone1
    
    ''' <summary>
    ''' Container that groups four independent arrays. Any of them stays Nothing when the reply
    ''' omits that element, because nothing assigns the backing field then. Callers must therefore
    ''' test for Nothing before looping, and must treat a missing array differently from an empty
    ''' one. The SoapType namespace must match the one the service uses for its encoded types, or
    ''' XmlSerializer will not bind incoming elements to this class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://innovaphone.com/pbx")>  _
    Public Class AnyInfo
        
        ''' <summary>
        ''' Backing arrays are exposed directly by the properties below, so a caller who changes an
        ''' element of a returned array changes the array this instance holds.
        ''' </summary>
        Private userField() As UserInfo
        
        Private callField() As CallInfo
        
        Private regField() As RegInfo
        
        Private infoField() As Info
        
        Public Property user() As UserInfo()
            Get
                Return Me.userField
            End Get
            Set
                Me.userField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The brackets are needed because Call is a Visual Basic keyword. Without them the
        ''' declaration does not compile, yet the member name the serializer sees is still call.
        ''' </summary>
        Public Property [call]() As CallInfo()
            Get
                Return Me.callField
            End Get
            Set
                Me.callField = value
            End Set
        End Property
        
        Public Property reg() As RegInfo()
            Get
                Return Me.regField
            End Get
            Set
                Me.regField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Info entries here sit at the top level, separate from the Info arrays nested inside each
        ''' UserInfo, CallInfo and RegInfo, so reading one level does not show the others.
        ''' </summary>
        Public Property info() As Info()
            Get
                Return Me.infoField
            End Get
            Set
                Me.infoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Per-user record. Its scalar fields are value types, so when the reply leaves one out it
    ''' keeps its default: False for active and 0 for state, channel and alert. A genuine 0 from the
    ''' service therefore cannot be told apart from a missing element.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://innovaphone.com/pbx")>  _
    Public Class UserInfo
        
        ''' <summary>
        ''' Stored as a plain String with no format check, so any text the service sends, or
        ''' Nothing, passes through unchanged.
        ''' </summary>
        Private guidField As String
        
        Private activeField As Boolean
        
        ''' <summary>
        ''' No range is enforced on state, channel or alert; any Integer value the serializer reads
        ''' is accepted.
        ''' </summary>
        Private stateField As Integer
        
        Private channelField As Integer
        
        Private alertField As Integer
        
        Private cnField As String
        
        Private dnField As String
        
        Private typeField As String
        
        Private e164Field As String
        
        Private h323Field As String
        
        ''' <summary>
        ''' Each Group carries its own active flag, which is separate from this user's active flag;
        ''' both must be read to know the state of a given membership.
        ''' </summary>
        Private groupsField() As Group
        
        Private infoField() As Info
        
        ''' <summary>
        ''' Each property is a bare get and set over its field, with no validation or change
        ''' notification, so assigning Nothing or any value always succeeds.
        ''' </summary>
        Public Property guid() As String
            Get
                Return Me.guidField
            End Get
            Set
                Me.guidField = value
            End Set
        End Property
        
        Public Property active() As Boolean
            Get
                Return Me.activeField
            End Get
            Set
                Me.activeField = value
            End Set
        End Property
        
        Public Property state() As Integer
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
            End Set
        End Property
        
        Public Property channel() As Integer
            Get
                Return Me.channelField
            End Get
            Set
                Me.channelField = value
            End Set
        End Property
        
        Public Property alert() As Integer
            Get
                Return Me.alertField
            End Get
            Set
                Me.alertField = value
            End Set
        End Property
        
        Public Property cn() As String
            Get
                Return Me.cnField
            End Get
            Set
                Me.cnField = value
            End Set
        End Property
        
        Public Property dn() As String
            Get
                Return Me.dnField
            End Get
            Set
                Me.dnField = value
            End Set
        End Property
        
        Public Property type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        Public Property e164() As String
            Get
                Return Me.e164Field
            End Get
            Set
                Me.e164Field = value
            End Set
        End Property
        
        Public Property h323() As String
            Get
                Return Me.h323Field
            End Get
            Set
                Me.h323Field = value
            End Set
        End Property
        
        ''' <summary>
        ''' Nothing when the user record carries no group elements; callers that count groups should
        ''' treat Nothing as zero entries.
        ''' </summary>
        Public Property groups() As Group()
            Get
                Return Me.groupsField
            End Get
            Set
                Me.groupsField = value
            End Set
        End Property
        
        Public Property info() As Info()
            Get
                Return Me.infoField
            End Get
            Set
                Me.infoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Pairs one string with a Boolean. Like the other SOAP-typed classes, it relies on the
    ''' implicit parameterless constructor and public read-write properties, which XmlSerializer
    ''' needs to create and fill instances.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://innovaphone.com/pbx")>  _
    Public Class Group
        
        Private groupField As String
        
        Private activeField As Boolean
        
        ''' <summary>
        ''' The property shares its spelling with the class; Visual Basic name lookup inside this
        ''' class resolves group to the property.
        ''' </summary>
        Public Property group() As String
            Get
                Return Me.groupField
            End Get
            Set
                Me.groupField = value
            End Set
        End Property
        
        Public Property active() As Boolean
            Get
                Return Me.activeField
            End Get
            Set
                Me.activeField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Registration record. Here user and reg are single Integers, while the members with the same
    ''' names in AnyInfo are arrays of records, so code moving between the two must not confuse
    ''' them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://innovaphone.com/pbx")>  _
    Public Class RegInfo
        
        Private activeField As Boolean
        
        ''' <summary>
        ''' Defaults to 0 when absent, the same as a real value of 0.
        ''' </summary>
        Private userField As Integer
        
        Private regField As Integer
        
        Private hwField As String
        
        ''' <summary>
        ''' Plain string with no parsing; whatever text arrives is kept as is, including Nothing
        ''' when the element is missing.
        ''' </summary>
        Private soapField As String
        
        Private infoField() As Info
        
        Public Property active() As Boolean
            Get
                Return Me.activeField
            End Get
            Set
                Me.activeField = value
            End Set
        End Property
        
        Public Property user() As Integer
            Get
                Return Me.userField
            End Get
            Set
                Me.userField = value
            End Set
        End Property
        
        Public Property reg() As Integer
            Get
                Return Me.regField
            End Get
            Set
                Me.regField = value
            End Set
        End Property
        
        Public Property hw() As String
            Get
                Return Me.hwField
            End Get
            Set
                Me.hwField = value
            End Set
        End Property
        
        Public Property soap() As String
            Get
                Return Me.soapField
            End Get
            Set
                Me.soapField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Nested Info list for this registration only; it is Nothing, not empty, when the reply
        ''' has no such elements.
        ''' </summary>
        Public Property info() As Info()
            Get
                Return Me.infoField
            End Get
            Set
                Me.infoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Generic entry made of a type string plus one integer and one string value. Both value fields
    ''' always exist on the object, so a reader must decide from type which one to use. An unused
    ''' vali reads as 0 and an unused vals reads as Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://innovaphone.com/pbx")>  _
    Public Class Info
        
        Private typeField As String
        
        ''' <summary>
        ''' Integer default 0 applies when the element is missing, so 0 here is ambiguous unless
        ''' type tells the reader that vali is meaningful.
        ''' </summary>
        Private valiField As Integer
        
        Private valsField As String
        
        Public Property type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        Public Property vali() As Integer
            Get
                Return Me.valiField
            End Get
            Set
                Me.valiField = value
            End Set
        End Property
        
        Public Property vals() As String
            Get
                Return Me.valsField
            End Get
            Set
                Me.valsField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Holds five optional strings. The last four share names with string fields in UserInfo, but
    ''' the class has no groups or info arrays. Every field is Nothing until the serializer or a
    ''' caller sets it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://innovaphone.com/pbx")>  _
    Public Class No
        
        Private typeField As String
        
        Private cnField As String
        
        Private dnField As String
        
        Private e164Field As String
        
        Private h323Field As String
        
        Public Property type() As String
            Get
                Return Me.typeField
            End Get
            Set
                Me.typeField = value
            End Set
        End Property
        
        Public Property cn() As String
            Get
                Return Me.cnField
            End Get
            Set
                Me.cnField = value
            End Set
        End Property
        
        Public Property dn() As String
            Get
                Return Me.dnField
            End Get
            Set
                Me.dnField = value
            End Set
        End Property
        
        Public Property e164() As String
            Get
                Return Me.e164Field
            End Get
            Set
                Me.e164Field = value
            End Set
        End Property
        
        Public Property h323() As String
            Get
                Return Me.h323Field
            End Get
            Set
                Me.h323Field = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Per-call record that mixes Integer identifiers and state with a No array, a message string
    ''' and nested Info entries. Value-typed members default to 0 or False when omitted, and
    ''' reference-typed ones default to Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.4016"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.SoapTypeAttribute([Namespace]:="http://innovaphone.com/pbx")>  _
    Public Class CallInfo
        
        ''' <summary>
        ''' An Integer here, unlike the UserInfo array that AnyInfo exposes under the same name.
        ''' </summary>
        Private userField As Integer
        
        Private callField As Integer
        
        Private regField As Integer
        
        Private activeField As Boolean
        
        Private stateField As Integer
        
        Private noField() As No
        
        Private msgField As String
        
        Private infoField() As Info
        
        Public Property user() As Integer
            Get
                Return Me.userField
            End Get
            Set
                Me.userField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Bracketed for the same keyword reason as in AnyInfo; the property returns a single
        ''' Integer rather than an array of CallInfo.
        ''' </summary>
        Public Property [call]() As Integer
            Get
                Return Me.callField
            End Get
            Set
                Me.callField = value
            End Set
        End Property
        
        Public Property reg() As Integer
            Get
                Return Me.regField
            End Get
            Set
                Me.regField = value
            End Set
        End Property
        
        Public Property active() As Boolean
            Get
                Return Me.activeField
            End Get
            Set
                Me.activeField = value
            End Set
        End Property
        
        Public Property state() As Integer
            Get
                Return Me.stateField
            End Get
            Set
                Me.stateField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The property has the same name as its element type. Visual Basic is case-insensitive, so
        ''' inside this class a bare No in an expression means the property.
        ''' </summary>
        Public Property No() As No()
            Get
                Return Me.noField
            End Get
            Set
                Me.noField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Free text that stays Nothing if the reply carries no msg element.
        ''' </summary>
        Public Property msg() As String
            Get
                Return Me.msgField
            End Get
            Set
                Me.msgField = value
            End Set
        End Property
        
        Public Property info() As Info()
            Get
                Return Me.infoField
            End Get
            Set
                Me.infoField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Completion data for an operation that yields five values. The results array is read by
    ''' position: 0 is Result, 1 is GatekeeperID, 2 is Location, 3 is FirmwareVersion and 4 is
    ''' SerialNumber. A five-element array such as {0, "a", "b", "c", "d"} gives Result 0 and
    ''' SerialNumber "d", while an array shorter than five throws IndexOutOfRangeException on the
    ''' missing positions.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VersionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the reply values in the order the operation returns them; the typed properties
        ''' below are fixed views onto this array.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits creation to code in the same assembly. The exception, cancelled flag and
        ''' user state go to the base class, which exposes them as Error, Cancelled and UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Keeps a reference to the caller's array, not a copy, because arrays are reference
            ' types; later changes to that array show through the properties.
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                ' Throws when the operation failed or was cancelled. A set Error is wrapped in
                ' TargetInvocationException, and cancellation raises InvalidOperationException.
                ' Reading a result after a failure therefore throws instead of returning a
                ' default.
                Me.RaiseExceptionIfNecessary
                ' Converts from Object using Visual Basic rules. A Nothing element becomes 0, and
                ' a value that cannot convert raises InvalidCastException.
                Return CType(Me.results(0),Integer)
            End Get
        End Property
        
        Public ReadOnly Property GatekeeperID() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing element stays Nothing after the String conversion, so callers must
                ' allow for a missing value here.
                Return CType(Me.results(1),String)
            End Get
        End Property
        
        Public ReadOnly Property Location() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(2),String)
            End Get
        End Property
        
        Public ReadOnly Property FirmwareVersion() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(3),String)
            End Get
        End Property
        
        Public ReadOnly Property SerialNumber() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' Highest index this class reads. The array must hold at least five elements for
                ' every property to succeed.
                Return CType(Me.results(4),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Wraps a single Integer result at index 0. The check-then-convert step is the same as in
    ''' VersionCompletedEventArgs, so an error or cancellation throws before the array is touched.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class EchoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Single String result at index 0; a Nothing element yields Nothing rather than an empty
    ''' string.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AdminCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Two Integer outputs are read by position: Result from index 0 and key from index 1. With a
    ''' results array of {3, 7}, Result returns 3 and key returns 7.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class InitializeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
        
        Public ReadOnly Property key() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' Needs the array to have at least two elements; a Nothing at index 1 converts to
                ' 0.
                Return CType(Me.results(1),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Carries one AnyInfo at index 0, so every nested user, call, registration and info array
    ''' reaches the handler through this one property.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class PollCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As AnyInfo
            Get
                Me.RaiseExceptionIfNecessary
                ' Reference conversion: Nothing stays Nothing, and an object of another type
                ' raises InvalidCastException instead of being converted.
                Return CType(Me.results(0),AnyInfo)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Single String result at index 0, read only after the base class has confirmed no error or
    ''' cancellation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LicenseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Result is an array of CallInfo taken from index 0. A Nothing element gives a Nothing array,
    ''' which is distinct from an empty one.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CallsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As CallInfo()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),CallInfo())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Integer result at index 0; Nothing converts to 0, so a missing value looks the same as a
    ''' real 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UserInitializeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same Integer-at-index-0 layout as UserInitializeCompletedEventArgs, with the same error
    ''' check before the read.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UserCallCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Integer result at index 0, checked for error or cancellation first like the other args
    ''' classes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UserPickupCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Boolean result at index 0. A Nothing element converts to False, so False cannot separate a
    ''' negative answer from a missing value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UserRedirectCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same Boolean layout and Nothing-to-False rule as UserRedirectCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UserRerouteCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Result is an array of UserInfo from index 0. As with the Calls args, the value may be
    ''' Nothing as well as empty, and callers should check for both.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class FindUserCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As UserInfo()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),UserInfo())
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' String result at index 0 that may be Nothing; callers that build on it should check before
    ''' use.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LocationUrlCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Takes the base AsyncCompletedEventArgs, so a handler of this shape gets only Error,
    ''' Cancelled and UserState and no result value.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub EndCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    ''' <summary>
    ''' Typed handler; inside it, read Error or Cancelled before touching Result or key, or the
    ''' property getters will throw.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub InitializeCompletedEventHandler(ByVal sender As Object, ByVal e As InitializeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub EchoCompletedEventHandler(ByVal sender As Object, ByVal e As EchoCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub AdminCompletedEventHandler(ByVal sender As Object, ByVal e As AdminCompletedEventArgs)
    
    ''' <summary>
    ''' A handler of this type receives the whole AnyInfo tree through e.Result once the getter's
    ''' error check passes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub PollCompletedEventHandler(ByVal sender As Object, ByVal e As PollCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub LicenseCompletedEventHandler(ByVal sender As Object, ByVal e As LicenseCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub CallsCompletedEventHandler(ByVal sender As Object, ByVal e As CallsCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserInitializeCompletedEventHandler(ByVal sender As Object, ByVal e As UserInitializeCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserCallCompletedEventHandler(ByVal sender As Object, ByVal e As UserCallCompletedEventArgs)
    
    ''' <summary>
    ''' Another handler shape that uses the base args type, so completion reports success or failure
    ''' only, with no data.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserConnectCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserPickupCompletedEventHandler(ByVal sender As Object, ByVal e As UserPickupCompletedEventArgs)
    
    ''' <summary>
    ''' Base args type again: only Error, Cancelled and UserState are available to the handler.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserHoldCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    ''' <summary>
    ''' No typed result is carried here; a handler learns only whether the operation failed or was
    ''' cancelled.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserRetrieveCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    ''' <summary>
    ''' Its args expose a Boolean Result, where a missing value reads as False.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserRedirectCompletedEventHandler(ByVal sender As Object, ByVal e As UserRedirectCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserRerouteCompletedEventHandler(ByVal sender As Object, ByVal e As UserRerouteCompletedEventArgs)
    
    ''' <summary>
    ''' Uses the base args type, like the other no-result handlers in this file.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserTransferCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    ''' <summary>
    ''' No result value; check e.Error and e.Cancelled to learn the outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserCtCompleteCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    ''' <summary>
    ''' Base args type; success is shown by Error being Nothing and Cancelled being False.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserEndCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    ''' <summary>
    ''' Base args type with no data payload, matching the other handlers that report only the
    ''' outcome.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub UserClearCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    ''' <summary>
    ''' Its args expose an array of UserInfo that may be Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub FindUserCompletedEventHandler(ByVal sender As Object, ByVal e As FindUserCompletedEventArgs)
    
    ''' <summary>
    ''' Its args expose a String Result read from index 0.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub LocationUrlCompletedEventHandler(ByVal sender As Object, ByVal e As LocationUrlCompletedEventArgs)
    
    ''' <summary>
    ''' Paired with VersionCompletedEventArgs; its five typed properties each read their own index
    ''' of the results array.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.4016")>  _
    Public Delegate Sub VersionCompletedEventHandler(ByVal sender As Object, ByVal e As VersionCompletedEventArgs)
    
End Namespace
