' Wraps a remote SOAP service for license checks, registration, trial activation and lookup data,
' and turns each remote operation into plain string-returning calls. Every operation has a
' blocking form that calls Invoke and returns the first result, and an Async form that calls
' InvokeAsync and later raises a matching Completed event. Each event carries an event-args object
' whose Result rethrows any call failure. The client also manages default Windows credentials for
' the endpoint: a localhost endpoint on a port of 1024 or above gets them on automatically, until
' the caller sets them or moves the Url to a non-local address.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols

Namespace LiveCA
    
    ''' <summary>
    ''' Client proxy for the service binding named ControlActivationSoap. The base
    ''' SoapHttpClientProtocol does the serialization, the HTTP transport and the async dispatch;
    ''' this class only maps method names and argument arrays onto it. The attributes declare the
    ''' binding and keep the debugger from stepping into these members.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ControlActivationSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class ControlActivation
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One cached completion callback per async operation. Each is created the first time that
        ''' operation's Async method runs and is reused by later calls, so it is not rebuilt on
        ''' every request.
        ''' </summary>
        Private CheckRegistrationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetRegDefinitionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoadTrialNotesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetTrialRegDefinitionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckUserNameOperationCompleted As System.Threading.SendOrPostCallback
        
        Private TrialRegActivateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegisterExistingOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegActivateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetComboDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetTrialComboDataOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has chosen UseDefaultCredentials, or once the constructor found the
        ''' endpoint was not local. While it is False, the Url setter may switch default credentials
        ''' off by itself.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The order here matters. The Url assignment goes through the shadowing setter while the
        ''' base Url is still empty, so the setter changes nothing else. The credentials check runs
        ''' after that.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' The endpoint address comes from application settings, so it can be changed without
            ' changing this code.
            Me.Url = My.MySettings.Default.ControlActivation_LiveCA_ControlActivation
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowing property, whose setter marks the flag True. The
                ' next line must run after it to put the flag back to False, so the automatic
                ' choice stays open to being undone by a later Url change.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local endpoint counts as already decided, so the Url setter will never
                ' toggle credentials for this instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so a change of address can also update the automatic credential
        ''' choice. The base class's own use of Url is not affected.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are dropped only when all three hold: the old address was
                ' local, nobody has set credentials explicitly, and the new address is not local.
                ' For example, moving from localhost port 8080 to a remote host on port 80 clears
                ' them. Moving from localhost 8080 to localhost 9090 leaves them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This writes to the base property directly, so the flag stays False and a
                    ' later move back to a local address does not turn credentials on again by
                    ' itself.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any assignment, True or False, counts as an explicit
        ''' choice and stops the Url setter from overriding it.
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
        
        ''' <summary>
        ''' Raised once per finished CheckRegistrationAsync call, on the context that InvokeAsync
        ''' captured. Handlers read the outcome from the event args, not from a return value.
        ''' </summary>
        Public Event CheckRegistrationCompleted As CheckRegistrationCompletedEventHandler
        
        Public Event GetRegDefinitionCompleted As GetRegDefinitionCompletedEventHandler
        
        Public Event LoadTrialNotesCompleted As LoadTrialNotesCompletedEventHandler
        
        Public Event GetTrialRegDefinitionCompleted As GetTrialRegDefinitionCompletedEventHandler
        
        Public Event CheckUserNameCompleted As CheckUserNameCompletedEventHandler
        
        Public Event TrialRegActivateCompleted As TrialRegActivateCompletedEventHandler
        
        Public Event RegisterExistingCompleted As RegisterExistingCompletedEventHandler
        
        Public Event RegActivateCompleted As RegActivateCompletedEventHandler
        
        Public Event GetComboDataCompleted As GetComboDataCompletedEventHandler
        
        Public Event GetTrialComboDataCompleted As GetTrialComboDataCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal, wrapped style: the request is one element named after the operation,
        ''' holding the arguments as child elements. The SOAP action string must match what the
        ''' service expects or the call is rejected.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CheckRegistration", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckRegistration(ByVal LicenseCode As String) As String
            ' Invoke serializes the arguments by position, so the array order must follow the
            ' method's parameter order. Invoke blocks until the response arrives, and a SOAP fault
            ' comes back as an exception.
            Dim results() As Object = Me.Invoke("CheckRegistration", New Object() {LicenseCode})
            ' The single return value sits in slot zero. If the response carries no value, the
            ' cast yields Nothing rather than throwing.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Convenience overload that passes Nothing as the user state. Concurrent calls started
        ''' this way cannot be told apart in the Completed handler, and CancelAsync cannot target
        ''' them.
        ''' </summary>
        Public Overloads Sub CheckRegistrationAsync(ByVal LicenseCode As String)
            Me.CheckRegistrationAsync(LicenseCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' Starts the request and returns at once. userState is handed back unchanged in the
        ''' Completed event args and is the key CancelAsync uses to pick this call.
        ''' </summary>
        Public Overloads Sub CheckRegistrationAsync(ByVal LicenseCode As String, ByVal userState As Object)
            ' The callback is created lazily and only once. Later calls reuse the same delegate
            ' instance.
            If (Me.CheckRegistrationOperationCompleted Is Nothing) Then
                Me.CheckRegistrationOperationCompleted = AddressOf Me.OnCheckRegistrationOperationCompleted
            End If
            ' InvokeAsync runs the request in the background and posts the completion callback
            ' through the captured synchronization context. In a UI application, this means the
            ' callback runs on the thread that started the call.
            Me.InvokeAsync("CheckRegistration", New Object() {LicenseCode}, Me.CheckRegistrationOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's completion data and rewraps it as the typed args for this
        ''' operation's event.
        ''' </summary>
        Private Sub OnCheckRegistrationOperationCompleted(ByVal arg As Object)
            ' This reads the event's hidden backing field. With no subscriber, no args object is
            ' built and the result is discarded.
            If (Not (Me.CheckRegistrationCompletedEvent) Is Nothing) Then
                ' The base class passes an InvokeCompletedEventArgs, which carries the raw results
                ' array, any error, the cancellation state and the caller's user state.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The results array is passed on as is. A failed or cancelled call still raises
                ' the event, and the failure only surfaces when the handler reads Result.
                RaiseEvent CheckRegistrationCompleted(Me, New CheckRegistrationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same document/literal pattern as CheckRegistration. Here the license code and the
        ''' language are sent in that order, and the response is one string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetRegDefinition", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRegDefinition(ByVal LicenseCode As String, ByVal Language As String) As String
            ' Two arguments, so the array holds exactly two items in parameter order. Swapping
            ' them would send the language under the license-code element.
            Dim results() As Object = Me.Invoke("GetRegDefinition", New Object() {LicenseCode, Language})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetRegDefinitionAsync(ByVal LicenseCode As String, ByVal Language As String)
            Me.GetRegDefinitionAsync(LicenseCode, Language, Nothing)
        End Sub
        
        Public Overloads Sub GetRegDefinitionAsync(ByVal LicenseCode As String, ByVal Language As String, ByVal userState As Object)
            If (Me.GetRegDefinitionOperationCompleted Is Nothing) Then
                Me.GetRegDefinitionOperationCompleted = AddressOf Me.OnGetRegDefinitionOperationCompleted
            End If
            Me.InvokeAsync("GetRegDefinition", New Object() {LicenseCode, Language}, Me.GetRegDefinitionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetRegDefinitionOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetRegDefinitionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetRegDefinitionCompleted(Me, New GetRegDefinitionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes customer, product and language identifiers as strings and returns the service's
        ''' text unchanged. The client does no parsing or validation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/LoadTrialNotes", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function LoadTrialNotes(ByVal CustomerID As String, ByVal ProductID As String, ByVal Language As String) As String
            Dim results() As Object = Me.Invoke("LoadTrialNotes", New Object() {CustomerID, ProductID, Language})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub LoadTrialNotesAsync(ByVal CustomerID As String, ByVal ProductID As String, ByVal Language As String)
            Me.LoadTrialNotesAsync(CustomerID, ProductID, Language, Nothing)
        End Sub
        
        Public Overloads Sub LoadTrialNotesAsync(ByVal CustomerID As String, ByVal ProductID As String, ByVal Language As String, ByVal userState As Object)
            If (Me.LoadTrialNotesOperationCompleted Is Nothing) Then
                Me.LoadTrialNotesOperationCompleted = AddressOf Me.OnLoadTrialNotesOperationCompleted
            End If
            Me.InvokeAsync("LoadTrialNotes", New Object() {CustomerID, ProductID, Language}, Me.LoadTrialNotesOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoadTrialNotesOperationCompleted(ByVal arg As Object)
            If (Not (Me.LoadTrialNotesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoadTrialNotesCompleted(Me, New LoadTrialNotesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same three-argument shape as LoadTrialNotes but a different remote operation, so the
        ''' action string and the operation name passed to Invoke must stay paired.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetTrialRegDefinition", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTrialRegDefinition(ByVal CustomerID As String, ByVal ProductID As String, ByVal Language As String) As String
            Dim results() As Object = Me.Invoke("GetTrialRegDefinition", New Object() {CustomerID, ProductID, Language})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetTrialRegDefinitionAsync(ByVal CustomerID As String, ByVal ProductID As String, ByVal Language As String)
            Me.GetTrialRegDefinitionAsync(CustomerID, ProductID, Language, Nothing)
        End Sub
        
        Public Overloads Sub GetTrialRegDefinitionAsync(ByVal CustomerID As String, ByVal ProductID As String, ByVal Language As String, ByVal userState As Object)
            If (Me.GetTrialRegDefinitionOperationCompleted Is Nothing) Then
                Me.GetTrialRegDefinitionOperationCompleted = AddressOf Me.OnGetTrialRegDefinitionOperationCompleted
            End If
            Me.InvokeAsync("GetTrialRegDefinition", New Object() {CustomerID, ProductID, Language}, Me.GetTrialRegDefinitionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetTrialRegDefinitionOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTrialRegDefinitionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTrialRegDefinitionCompleted(Me, New GetTrialRegDefinitionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one user name and returns whatever string the service replies with. Any meaning of
        ''' that reply is left to the caller.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CheckUserName", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckUserName(ByVal Username As String) As String
            Dim results() As Object = Me.Invoke("CheckUserName", New Object() {Username})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub CheckUserNameAsync(ByVal Username As String)
            Me.CheckUserNameAsync(Username, Nothing)
        End Sub
        
        Public Overloads Sub CheckUserNameAsync(ByVal Username As String, ByVal userState As Object)
            If (Me.CheckUserNameOperationCompleted Is Nothing) Then
                Me.CheckUserNameOperationCompleted = AddressOf Me.OnCheckUserNameOperationCompleted
            End If
            Me.InvokeAsync("CheckUserName", New Object() {Username}, Me.CheckUserNameOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckUserNameOperationCompleted(ByVal arg As Object)
            If (Not (Me.CheckUserNameCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckUserNameCompleted(Me, New CheckUserNameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The widest operation, with five string arguments. The object array below must list them
        ''' in exactly the declared order, because the wrapped element is built by position.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/TrialRegActivate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TrialRegActivate(ByVal RegData As String, ByVal CustomerID As String, ByVal ProductID As String, ByVal ComputerID As String, ByVal Language As String) As String
            ' Five items, in parameter order, from RegData through Language.
            Dim results() As Object = Me.Invoke("TrialRegActivate", New Object() {RegData, CustomerID, ProductID, ComputerID, Language})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub TrialRegActivateAsync(ByVal RegData As String, ByVal CustomerID As String, ByVal ProductID As String, ByVal ComputerID As String, ByVal Language As String)
            Me.TrialRegActivateAsync(RegData, CustomerID, ProductID, ComputerID, Language, Nothing)
        End Sub
        
        Public Overloads Sub TrialRegActivateAsync(ByVal RegData As String, ByVal CustomerID As String, ByVal ProductID As String, ByVal ComputerID As String, ByVal Language As String, ByVal userState As Object)
            If (Me.TrialRegActivateOperationCompleted Is Nothing) Then
                Me.TrialRegActivateOperationCompleted = AddressOf Me.OnTrialRegActivateOperationCompleted
            End If
            Me.InvokeAsync("TrialRegActivate", New Object() {RegData, CustomerID, ProductID, ComputerID, Language}, Me.TrialRegActivateOperationCompleted, userState)
        End Sub
        
        Private Sub OnTrialRegActivateOperationCompleted(ByVal arg As Object)
            If (Not (Me.TrialRegActivateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent TrialRegActivateCompleted(Me, New TrialRegActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The password travels as an ordinary string argument inside the SOAP body. Whether it is
        ''' protected in transit depends on the scheme of the configured Url.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RegisterExisting", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RegisterExisting(ByVal Username As String, ByVal Password As String, ByVal LicenseCode As String) As String
            Dim results() As Object = Me.Invoke("RegisterExisting", New Object() {Username, Password, LicenseCode})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub RegisterExistingAsync(ByVal Username As String, ByVal Password As String, ByVal LicenseCode As String)
            Me.RegisterExistingAsync(Username, Password, LicenseCode, Nothing)
        End Sub
        
        Public Overloads Sub RegisterExistingAsync(ByVal Username As String, ByVal Password As String, ByVal LicenseCode As String, ByVal userState As Object)
            If (Me.RegisterExistingOperationCompleted Is Nothing) Then
                Me.RegisterExistingOperationCompleted = AddressOf Me.OnRegisterExistingOperationCompleted
            End If
            Me.InvokeAsync("RegisterExisting", New Object() {Username, Password, LicenseCode}, Me.RegisterExistingOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegisterExistingOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegisterExistingCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RegisterExistingCompleted(Me, New RegisterExistingCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends two opaque data strings and returns one string. No transformation happens on the
        ''' client side.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/RegActivate", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RegActivate(ByVal RegData As String, ByVal ActData As String) As String
            Dim results() As Object = Me.Invoke("RegActivate", New Object() {RegData, ActData})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub RegActivateAsync(ByVal RegData As String, ByVal ActData As String)
            Me.RegActivateAsync(RegData, ActData, Nothing)
        End Sub
        
        Public Overloads Sub RegActivateAsync(ByVal RegData As String, ByVal ActData As String, ByVal userState As Object)
            If (Me.RegActivateOperationCompleted Is Nothing) Then
                Me.RegActivateOperationCompleted = AddressOf Me.OnRegActivateOperationCompleted
            End If
            Me.InvokeAsync("RegActivate", New Object() {RegData, ActData}, Me.RegActivateOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegActivateOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegActivateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent RegActivateCompleted(Me, New RegActivateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends only a file name. The service decides what data to return for it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetComboData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetComboData(ByVal XMLFilename As String) As String
            Dim results() As Object = Me.Invoke("GetComboData", New Object() {XMLFilename})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetComboDataAsync(ByVal XMLFilename As String)
            Me.GetComboDataAsync(XMLFilename, Nothing)
        End Sub
        
        Public Overloads Sub GetComboDataAsync(ByVal XMLFilename As String, ByVal userState As Object)
            If (Me.GetComboDataOperationCompleted Is Nothing) Then
                Me.GetComboDataOperationCompleted = AddressOf Me.OnGetComboDataOperationCompleted
            End If
            Me.InvokeAsync("GetComboData", New Object() {XMLFilename}, Me.GetComboDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetComboDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetComboDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetComboDataCompleted(Me, New GetComboDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Like GetComboData but with a customer identifier as a second argument. The order must be
        ''' kept as shown in the argument array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetTrialComboData", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetTrialComboData(ByVal XMLFilename As String, ByVal CustomerID As String) As String
            Dim results() As Object = Me.Invoke("GetTrialComboData", New Object() {XMLFilename, CustomerID})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetTrialComboDataAsync(ByVal XMLFilename As String, ByVal CustomerID As String)
            Me.GetTrialComboDataAsync(XMLFilename, CustomerID, Nothing)
        End Sub
        
        Public Overloads Sub GetTrialComboDataAsync(ByVal XMLFilename As String, ByVal CustomerID As String, ByVal userState As Object)
            If (Me.GetTrialComboDataOperationCompleted Is Nothing) Then
                Me.GetTrialComboDataOperationCompleted = AddressOf Me.OnGetTrialComboDataOperationCompleted
            End If
            Me.InvokeAsync("GetTrialComboData", New Object() {XMLFilename, CustomerID}, Me.GetTrialComboDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetTrialComboDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTrialComboDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTrialComboDataCompleted(Me, New GetTrialComboDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base method only to expose it. Pending operations whose userState matches
        ''' are cancelled, and their Completed events then report Cancelled, so reading Result
        ''' throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an address counts as a local development endpoint. The constructor and
        ''' the Url setter both use it to drive the default-credentials rule.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing or empty address is treated as not local, so it never turns default
            ' credentials on. This comparison checks object identity, so only the shared
            ' empty-string instance matches it.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A string that is not an absolute URI makes the Uri constructor throw, and that
            ' exception passes out of the constructor or the Url setter unchanged.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class

    ''' <summary>
    ''' Typed result for a finished CheckRegistrationAsync call. It adds a Result property on top of
    ''' the error, cancellation and user state that the base class already carries.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CheckRegistrationCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw response values. Slot zero is the operation's return value when the call
        ''' succeeded.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly creates these args. The array reference is kept as
        ''' given, not copied.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Gives the operation's string return value to the Completed handler.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                ' The base-class check throws before any result is read: a
                ' TargetInvocationException wrapping the error if the call failed, or an
                ' InvalidOperationException if it was cancelled. The results array is therefore
                ' only touched after a successful call.
                Me.RaiseExceptionIfNecessary
                ' Same slot-zero convention as the blocking method. A missing value comes back as
                ' Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Handler signature for CheckRegistrationCompleted. The sender is the client instance that
    ''' raised the event.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub CheckRegistrationCompletedEventHandler(ByVal sender As Object, ByVal e As CheckRegistrationCompletedEventArgs)

    ''' <summary>
    ''' Handler signature for GetRegDefinitionCompleted, following the same sender and typed-args
    ''' pattern.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub GetRegDefinitionCompletedEventHandler(ByVal sender As Object, ByVal e As GetRegDefinitionCompletedEventArgs)

    ''' <summary>
    ''' Handler signature for LoadTrialNotesCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub LoadTrialNotesCompletedEventHandler(ByVal sender As Object, ByVal e As LoadTrialNotesCompletedEventArgs)

    ''' <summary>
    ''' Handler signature for GetTrialRegDefinitionCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub GetTrialRegDefinitionCompletedEventHandler(ByVal sender As Object, ByVal e As GetTrialRegDefinitionCompletedEventArgs)

    ''' <summary>
    ''' Handler signature for CheckUserNameCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub CheckUserNameCompletedEventHandler(ByVal sender As Object, ByVal e As CheckUserNameCompletedEventArgs)

    ''' <summary>
    ''' Handler signature for TrialRegActivateCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub TrialRegActivateCompletedEventHandler(ByVal sender As Object, ByVal e As TrialRegActivateCompletedEventArgs)

    ''' <summary>
    ''' Handler signature for RegisterExistingCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub RegisterExistingCompletedEventHandler(ByVal sender As Object, ByVal e As RegisterExistingCompletedEventArgs)

    ''' <summary>
    ''' Handler signature for RegActivateCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub RegActivateCompletedEventHandler(ByVal sender As Object, ByVal e As RegActivateCompletedEventArgs)

    ''' <summary>
    ''' Handler signature for GetComboDataCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub GetComboDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetComboDataCompletedEventArgs)

    ''' <summary>
    ''' Handler signature for GetTrialComboDataCompleted. Like the other handlers, it should read
    ''' e.Error or e.Cancelled before Result to avoid the rethrown exception.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub GetTrialComboDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetTrialComboDataCompletedEventArgs)

End Namespace
