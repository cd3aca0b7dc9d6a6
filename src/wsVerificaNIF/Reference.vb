' Calls one SOAP operation, VNifV2, which sends an array of records carrying Nif and Nombre and
' gets back an array of records that also carry a Resultado string. VNifV2Service builds on
' SoapHttpClientProtocol. The VNifV2 method blocks on Invoke. VNifV2Async starts InvokeAsync and
' later raises VNifV2Completed through OnVNifV2OperationCompleted, passing a
' VNifV2CompletedEventArgs that wraps the raw results. The endpoint is read from application
' settings in the constructor. The shadowed Url and UseDefaultCredentials properties share the
' useDefaultCredentialsSetExplicitly flag, so default credentials switched on automatically for a
' localhost endpoint are dropped when the URL moves elsewhere, unless the caller set them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wsVerificaNIF
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="VNifV2SoapBinding", [Namespace]:="http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/es/aeat/burt/jdit/ws/VNifV2.wsdl")>  _
    Public Class VNifV2Service
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first async call and reused after that; it points at
        ''' OnVNifV2OperationCompleted.
        ''' </summary>
        Private VNifV2OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while the constructor, not the caller, has turned default credentials on for
        ''' a localhost endpoint.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Assigns through the shadowed Url setter below; its credential check acts only when
            ' the previous URL was local.
            Me.Url = My.MySettings.Default.AEATCom_wsVerificaNIF_VNifV2Service
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which sets the flag to true, so the next
                ' line must reset it to false to mark the choice as automatic.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the explicit flag stays unchanged.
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
                ' Any assignment, even of false, counts as explicit, so later Url changes no
                ' longer alter credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event VNifV2Completed As VNifV2CompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Bare)>  _
        Public Function VNifV2(<System.Xml.Serialization.XmlArrayAttribute([Namespace]:="http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplic"& _ 
            "aciones/es/aeat/burt/jdit/ws/VNifV2Ent.xsd"),  _
             System.Xml.Serialization.XmlArrayItemAttribute("Contribuyente", IsNullable:=false)> ByVal VNifV2Ent() As VNifV2EntContribuyente) As <System.Xml.Serialization.XmlArrayAttribute("VNifV2Sal", [Namespace]:="http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/a"& _ 
            "plicaciones/es/aeat/burt/jdit/ws/VNifV2Sal.xsd"),  _
         System.Xml.Serialization.XmlArrayItemAttribute("Contribuyente", IsNullable:=false)> VNifV2SalContribuyente()
            ' The array is serialized as the bare, literal request body. Element 0 of the returned
            ' array is the deserialized response. Faults and transport errors surface as
            ' exceptions from Invoke.
            Dim results() As Object = Me.Invoke("VNifV2", New Object() {VNifV2Ent})
            Return CType(results(0),VNifV2SalContribuyente())
        End Function
        
        '''<remarks/>
        Public Overloads Sub VNifV2Async(ByVal VNifV2Ent() As VNifV2EntContribuyente)
            ' Passes Nothing as userState, so this call's completion cannot be told apart from
            ' others by its state.
            Me.VNifV2Async(VNifV2Ent, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub VNifV2Async(ByVal VNifV2Ent() As VNifV2EntContribuyente, ByVal userState As Object)
            If (Me.VNifV2OperationCompleted Is Nothing) Then
                Me.VNifV2OperationCompleted = AddressOf Me.OnVNifV2OperationCompleted
            End If
            ' Returns at once; the callback runs when the call finishes, errors included.
            Me.InvokeAsync("VNifV2", New Object() {VNifV2Ent}, Me.VNifV2OperationCompleted, userState)
        End Sub
        
        Private Sub OnVNifV2OperationCompleted(ByVal arg As Object)
            ' Tests the event's hidden backing field, so with no handlers attached the result is
            ' silently discarded.
            If (Not (Me.VNifV2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Copies results, error, cancellation flag and state so the handler can read them
                ' through VNifV2CompletedEventArgs.
                RaiseEvent VNifV2Completed(Me, New VNifV2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Only forwards to the base, which cancels the pending call registered with the same
            ' userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns false for Nothing or empty; the Uri constructor throws on a relative or
        ''' malformed string.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' The host comparison ignores case, so LOCALHOST also matches.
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
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/"& _ 
        "es/aeat/burt/jdit/ws/VNifV2Ent.xsd")>  _
    Public Class VNifV2EntContribuyente
        
        ''' <summary>
        ''' Backs Nif; with no element attributes, XmlSerializer writes it under the property name.
        ''' </summary>
        Private nifField As String
        
        Private nombreField As String
        
        '''<remarks/>
        Public Property Nif() As String
            Get
                Return Me.nifField
            End Get
            Set
                Me.nifField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Nombre() As String
            Get
                Return Me.nombreField
            End Get
            Set
                Me.nombreField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.7.3056.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www2.agenciatributaria.gob.es/static_files/common/internet/dep/aplicaciones/"& _ 
        "es/aeat/burt/jdit/ws/VNifV2Sal.xsd")>  _
    Public Class VNifV2SalContribuyente
        
        Private nifField As String
        
        Private nombreField As String
        
        ''' <summary>
        ''' Present only in the response type; it carries the service's per-record result text.
        ''' </summary>
        Private resultadoField As String
        
        '''<remarks/>
        Public Property Nif() As String
            Get
                Return Me.nifField
            End Get
            Set
                Me.nifField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Nombre() As String
            Get
                Return Me.nombreField
            End Get
            Set
                Me.nombreField = value
            End Set
        End Property
        
        '''<remarks/>
        Public Property Resultado() As String
            Get
                Return Me.resultadoField
            End Get
            Set
                Me.resultadoField = value
            End Set
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VNifV2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw array taken from the completion arguments; element 0 holds the response array.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class keeps the error, the cancellation flag and the state that
            ' RaiseExceptionIfNecessary checks.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As VNifV2SalContribuyente()
            Get
                ' Throws a TargetInvocationException wrapping the error if the call failed, or an
                ' InvalidOperationException if it was cancelled, before any cast is tried.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),VNifV2SalContribuyente())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0")>  _
    Public Delegate Sub VNifV2CompletedEventHandler(ByVal sender As Object, ByVal e As VNifV2CompletedEventArgs)
    
End Namespace
