''' <summary>
''' Client of the activation web service. The address comes from the application setting
''' ServizioAttivazioniUrl of the program that uses this library.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="ServizioAttivazioniSoap", [Namespace]:="http://tempuri.org/")>  _
Public Class ServizioAttivazioni
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    ''' <summary>
    ''' The Async methods raise these events when their calls finish, one event per call. The
    ''' arguments carry the results, the error, the cancelled flag and the userState given to the
    ''' call.
    ''' </summary>
    Public Event CodiceAttivazioneCompleted As CodiceAttivazioneCompletedEventHandler
    Public Event AttivaLicenzaCompleted As AttivaLicenzaCompletedEventHandler
    Public Event VerificaLicenzaCompleted As VerificaLicenzaCompletedEventHandler
    Public Event PubblicaGUIDClienteCompleted As PubblicaGUIDClienteCompletedEventHandler
    Public Event DisattivazioneLicenzaCompleted As DisattivazioneLicenzaCompletedEventHandler
    Public Event RestituisciDatasetCompleted As RestituisciDatasetCompletedEventHandler

    ''' <summary>
    ''' The base constructor runs first, so the setting read next replaces whatever Url the base
    ''' class holds.
    ''' </summary>
    Public Sub New()
        MyBase.New
        Dim Indirizzo As String = System.Configuration.ConfigurationManager.AppSettings("ServizioAttivazioniUrl")
        ' A missing key returns Nothing and leaves Url unchanged. Any value that is present, even
        ' an empty one, is assigned.
        If Indirizzo IsNot Nothing Then Me.Url = Indirizzo
    End Sub

    ''' <summary>
    ''' Invoke finds this attribute by the method name passed to it. The string "CodiceAttivazione"
    ''' in the call must therefore stay equal to this function's name, and the SOAP action and
    ''' namespaces must match the service's binding.
    ''' </summary>
    <SoapDocumentMethodAttribute("http://tempuri.org/CodiceAttivazione", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function CodiceAttivazione(ByVal CodiceMacchina As String) As String
        ' The call blocks until the reply arrives. Invoke returns the response's output values as
        ' an array, and element 0 is the operation's return value. A SOAP fault or a transport
        ' failure surfaces here as an exception.
        Return CType(Me.Invoke("CodiceAttivazione", New Object() {CodiceMacchina})(0), String)
    End Function

    ''' <summary>
    ''' This returns at once. The result comes only through CodiceAttivazioneCompleted, and
    ''' userState comes back in its arguments so concurrent calls can be told apart.
    ''' </summary>
    Public Sub CodiceAttivazioneAsync(ByVal CodiceMacchina As String, Optional ByVal userState As Object = Nothing)
        Chiama("CodiceAttivazione", New Object() {CodiceMacchina}, Sub(e) RaiseEvent CodiceAttivazioneCompleted(Me, New CodiceAttivazioneCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)), userState)
    End Sub

    <SoapDocumentMethodAttribute("http://tempuri.org/AttivaLicenza", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function AttivaLicenza(ByVal CodiceMacchina As String, ByVal CodiceAttivazione As String) As String
        ' The parameters go into the array in the order the service expects: the machine code
        ' first, then the activation code.
        Return CType(Me.Invoke("AttivaLicenza", New Object() {CodiceMacchina, CodiceAttivazione})(0), String)
    End Function

    Public Sub AttivaLicenzaAsync(ByVal CodiceMacchina As String, ByVal CodiceAttivazione As String, Optional ByVal userState As Object = Nothing)
        Chiama("AttivaLicenza", New Object() {CodiceMacchina, CodiceAttivazione}, Sub(e) RaiseEvent AttivaLicenzaCompleted(Me, New AttivaLicenzaCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)), userState)
    End Sub

    <SoapDocumentMethodAttribute("http://tempuri.org/VerificaLicenza", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function VerificaLicenza(ByVal CodiceMacchina As String, ByVal NLicenza As String) As Boolean
        ' The reply's first element is converted to Boolean, so the caller sees only the service's
        ' true or false.
        Return CType(Me.Invoke("VerificaLicenza", New Object() {CodiceMacchina, NLicenza})(0), Boolean)
    End Function

    Public Sub VerificaLicenzaAsync(ByVal CodiceMacchina As String, ByVal NLicenza As String, Optional ByVal userState As Object = Nothing)
        ' The lambda wraps the generic completion data in VerificaLicenzaCompletedEventArgs before
        ' raising the event, so handlers read typed arguments.
        Chiama("VerificaLicenza", New Object() {CodiceMacchina, NLicenza}, Sub(e) RaiseEvent VerificaLicenzaCompleted(Me, New VerificaLicenzaCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)), userState)
    End Sub

    <SoapDocumentMethodAttribute("http://tempuri.org/PubblicaGUIDCliente", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function PubblicaGUIDCliente(ByVal GUID As String) As Boolean
        Return CType(Me.Invoke("PubblicaGUIDCliente", New Object() {GUID})(0), Boolean)
    End Function

    Public Sub PubblicaGUIDClienteAsync(ByVal GUID As String, Optional ByVal userState As Object = Nothing)
        ' Same pattern as the other Async methods: only the operation name, the parameter array
        ' and the event change.
        Chiama("PubblicaGUIDCliente", New Object() {GUID}, Sub(e) RaiseEvent PubblicaGUIDClienteCompleted(Me, New PubblicaGUIDClienteCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)), userState)
    End Sub

    <SoapDocumentMethodAttribute("http://tempuri.org/DisattivazioneLicenza", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function DisattivazioneLicenza(ByVal CodiceMacchina As String, ByVal NLicenza As String) As Boolean
        ' The machine code and the licence number are sent in this order, matching the sync and
        ' async forms of VerificaLicenza.
        Return CType(Me.Invoke("DisattivazioneLicenza", New Object() {CodiceMacchina, NLicenza})(0), Boolean)
    End Function

    Public Sub DisattivazioneLicenzaAsync(ByVal CodiceMacchina As String, ByVal NLicenza As String, Optional ByVal userState As Object = Nothing)
        Chiama("DisattivazioneLicenza", New Object() {CodiceMacchina, NLicenza}, Sub(e) RaiseEvent DisattivazioneLicenzaCompleted(Me, New DisattivazioneLicenzaCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)), userState)
    End Sub

    <SoapDocumentMethodAttribute("http://tempuri.org/RestituisciDataset", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function RestituisciDataset(ByVal GUID As String) As System.Data.DataSet
        ' The DataSet is rebuilt from the SOAP reply, so its tables exist only as the service
        ' serialized them.
        Return CType(Me.Invoke("RestituisciDataset", New Object() {GUID})(0), System.Data.DataSet)
    End Function

    Public Sub RestituisciDatasetAsync(ByVal GUID As String, Optional ByVal userState As Object = Nothing)
        ' Completion raises RestituisciDatasetCompleted. A handler should check the error before
        ' reading the DataSet.
        Chiama("RestituisciDataset", New Object() {GUID}, Sub(e) RaiseEvent RestituisciDatasetCompleted(Me, New RestituisciDatasetCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState)), userState)
    End Sub

    ' Starts the call; when it completes, Completata raises the operation's event.
    Private Sub Chiama(ByVal Operazione As String, ByVal Parametri As Object(), ByVal Completata As Action(Of InvokeCompletedEventArgs), ByVal userState As Object)
        ' InvokeAsync hands its callback a plain Object. The inner lambda casts it to
        ' InvokeCompletedEventArgs and passes it to Completata, which raises the operation's typed
        ' event.
        Me.InvokeAsync(Operazione, Parametri, Sub(arg) Completata(CType(arg, InvokeCompletedEventArgs)), userState)
    End Sub
End Class
