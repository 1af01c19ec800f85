' Client proxy for the lyywservice SOAP web service, with two operations. GetFileNew sends a file
' name with its bytes and returns a Boolean, and checkpower sends a string and returns a DataSet.
' Each operation has a blocking form that calls Invoke and an asynchronous form that calls
' InvokeAsync. The async completion callback wraps the raw results in a typed event-args class and
' raises the matching Completed event. The endpoint comes from application settings, and the Url
' and UseDefaultCredentials overrides keep default credentials in step with whether the endpoint
' is a localhost service.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml
Imports System.Xml.Serialization

Namespace Global.testxml.examser
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="lyywserviceSoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class lyywservice
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        Private GetFileNewOperationCompleted As System.Threading.SendOrPostCallback
        
        Private checkpowerOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Records whether a caller has chosen UseDefaultCredentials. While it is False, moving Url
        ''' away from a localhost endpoint turns default credentials back off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The assignment goes through the shadowed Url setter, so the credential rule there
            ' applies from construction onward.
            Me.Url = Global.My.MySettings.Default.testxml_examser_lyywservice
            ' A localhost endpoint on port 1024 or above gets default credentials automatically.
            ' It is marked as not chosen by the caller, so a later Url change can undo it. Any
            ' other endpoint is treated as explicitly configured.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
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
                ' Example: Url is on localhost port 8080 and credentials were set only by the
                ' constructor. Assigning a remote address then clears UseDefaultCredentials. If a
                ' caller had set the property, it is kept.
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
                ' Any assignment, even of the current value, stops the Url setter from changing
                ' credentials later.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event GetFileNewCompleted As GetFileNewCompletedEventHandler
        
        Public Event checkpowerCompleted As checkpowerCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/GetFileNew", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetFileNew(ByVal _filename As String, <System.Xml.Serialization.XmlElementAttribute(DataType:="base64Binary")> ByVal bs() As Byte) As Boolean
            ' Invoke blocks until the response arrives and returns the response values in order.
            ' The first value is the service's Boolean result.
            Dim results() As Object = Me.Invoke("GetFileNew", New Object() {_filename, bs})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub GetFileNewAsync(ByVal _filename As String, ByVal bs() As Byte)
            Me.GetFileNewAsync(_filename, bs, Nothing)
        End Sub
        
        Public Overloads Sub GetFileNewAsync(ByVal _filename As String, ByVal bs() As Byte, ByVal userState As Object)
            ' The callback delegate is created on first use and reused for every later
            ' asynchronous call.
            If (Me.GetFileNewOperationCompleted Is Nothing) Then
                Me.GetFileNewOperationCompleted = AddressOf Me.OnGetFileNewOperationCompleted
            End If
            Me.InvokeAsync("GetFileNew", New Object() {_filename, bs}, Me.GetFileNewOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetFileNewOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the outcome is dropped, including any error.
            If (Not (Me.GetFileNewCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetFileNewCompleted(Me, New GetFileNewCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/checkpower", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function checkpower(ByVal _info As String) As System.Data.DataSet
            Dim results() As Object = Me.Invoke("checkpower", New Object() {_info})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub checkpowerAsync(ByVal _info As String)
            Me.checkpowerAsync(_info, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState identifies this call in the Completed event and in CancelAsync. Passing
        ''' Nothing, as the shorter overload does, gives an untagged call.
        ''' </summary>
        Public Overloads Sub checkpowerAsync(ByVal _info As String, ByVal userState As Object)
            If (Me.checkpowerOperationCompleted Is Nothing) Then
                Me.checkpowerOperationCompleted = AddressOf Me.OncheckpowerOperationCompleted
            End If
            Me.InvokeAsync("checkpower", New Object() {_info}, Me.checkpowerOperationCompleted, userState)
        End Sub
        
        Private Sub OncheckpowerOperationCompleted(ByVal arg As Object)
            If (Not (Me.checkpowerCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent checkpowerCompleted(Me, New checkpowerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending asynchronous call that was started with the same userState.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Null or empty means not local. A non-empty value that is not an absolute URI makes
            ' the Uri constructor throw.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Only localhost with an explicit or default port of 1024 or higher counts. So
            ' localhost:8080 is local, while plain localhost on default port 80 is not.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetFileNewCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw response values; index 0 is the operation's return value.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws instead of returning when the call failed or was cancelled. Check Error
                ' and Cancelled first to avoid the exception.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.7.3056.0"),  _
     System.Diagnostics.DebuggerStepThrough(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class checkpowerCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Same rule as GetFileNewCompletedEventArgs.Result: reading it after a failed or
                ' cancelled call throws.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
End Namespace
