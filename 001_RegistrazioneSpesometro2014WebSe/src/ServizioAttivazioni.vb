Option Strict Off
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols

''' <summary>
''' Client of the activation web service. The address comes from the application setting
''' ServizioAttivazioniUrl of the program that uses this library.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="ServizioAttivazioniSoap", [Namespace]:="http://tempuri.org/")>  _
Public Class ServizioAttivazioni
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

    Public Event CodiceAttivazioneCompleted As CodiceAttivazioneCompletedEventHandler
    Public Event AttivaLicenzaCompleted As AttivaLicenzaCompletedEventHandler
    Public Event VerificaLicenzaCompleted As VerificaLicenzaCompletedEventHandler
    Public Event PubblicaGUIDClienteCompleted As PubblicaGUIDClienteCompletedEventHandler
    Public Event DisattivazioneLicenzaCompleted As DisattivazioneLicenzaCompletedEventHandler
    Public Event RestituisciDatasetCompleted As RestituisciDatasetCompletedEventHandler

    Public Sub New()
        MyBase.New
        Dim Indirizzo As String = System.Configuration.ConfigurationManager.AppSettings("ServizioAttivazioniUrl")
        If Indirizzo IsNot Nothing Then Me.Url = Indirizzo
    End Sub

    <SoapDocumentMethodAttribute("http://tempuri.org/CodiceAttivazione", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function CodiceAttivazione(ByVal CodiceMacchina As String) As String
        Return CType(Me.Invoke("CodiceAttivazione", New Object() {CodiceMacchina})(0), String)
    End Function

    Public Sub CodiceAttivazioneAsync(ByVal CodiceMacchina As String, Optional ByVal userState As Object = Nothing)
        Me.InvokeAsync("CodiceAttivazione", New Object() {CodiceMacchina}, Sub(arg As Object)
                                                                             Dim e As InvokeCompletedEventArgs = CType(arg, InvokeCompletedEventArgs)
                                                                             RaiseEvent CodiceAttivazioneCompleted(Me, New CodiceAttivazioneCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
                                                                         End Sub, userState)
    End Sub

    <SoapDocumentMethodAttribute("http://tempuri.org/AttivaLicenza", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function AttivaLicenza(ByVal CodiceMacchina As String, ByVal CodiceAttivazione As String) As String
        Return CType(Me.Invoke("AttivaLicenza", New Object() {CodiceMacchina, CodiceAttivazione})(0), String)
    End Function

    Public Sub AttivaLicenzaAsync(ByVal CodiceMacchina As String, ByVal CodiceAttivazione As String, Optional ByVal userState As Object = Nothing)
        Me.InvokeAsync("AttivaLicenza", New Object() {CodiceMacchina, CodiceAttivazione}, Sub(arg As Object)
                                                                                            Dim e As InvokeCompletedEventArgs = CType(arg, InvokeCompletedEventArgs)
                                                                                            RaiseEvent AttivaLicenzaCompleted(Me, New AttivaLicenzaCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
                                                                                        End Sub, userState)
    End Sub

    <SoapDocumentMethodAttribute("http://tempuri.org/VerificaLicenza", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function VerificaLicenza(ByVal CodiceMacchina As String, ByVal NLicenza As String) As Boolean
        Return CType(Me.Invoke("VerificaLicenza", New Object() {CodiceMacchina, NLicenza})(0), Boolean)
    End Function

    Public Sub VerificaLicenzaAsync(ByVal CodiceMacchina As String, ByVal NLicenza As String, Optional ByVal userState As Object = Nothing)
        Me.InvokeAsync("VerificaLicenza", New Object() {CodiceMacchina, NLicenza}, Sub(arg As Object)
                                                                                     Dim e As InvokeCompletedEventArgs = CType(arg, InvokeCompletedEventArgs)
                                                                                     RaiseEvent VerificaLicenzaCompleted(Me, New VerificaLicenzaCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
                                                                                 End Sub, userState)
    End Sub

    <SoapDocumentMethodAttribute("http://tempuri.org/PubblicaGUIDCliente", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function PubblicaGUIDCliente(ByVal GUID As String) As Boolean
        Return CType(Me.Invoke("PubblicaGUIDCliente", New Object() {GUID})(0), Boolean)
    End Function

    Public Sub PubblicaGUIDClienteAsync(ByVal GUID As String, Optional ByVal userState As Object = Nothing)
        Me.InvokeAsync("PubblicaGUIDCliente", New Object() {GUID}, Sub(arg As Object)
                                                                     Dim e As InvokeCompletedEventArgs = CType(arg, InvokeCompletedEventArgs)
                                                                     RaiseEvent PubblicaGUIDClienteCompleted(Me, New PubblicaGUIDClienteCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
                                                                 End Sub, userState)
    End Sub

    <SoapDocumentMethodAttribute("http://tempuri.org/DisattivazioneLicenza", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function DisattivazioneLicenza(ByVal CodiceMacchina As String, ByVal NLicenza As String) As Boolean
        Return CType(Me.Invoke("DisattivazioneLicenza", New Object() {CodiceMacchina, NLicenza})(0), Boolean)
    End Function

    Public Sub DisattivazioneLicenzaAsync(ByVal CodiceMacchina As String, ByVal NLicenza As String, Optional ByVal userState As Object = Nothing)
        Me.InvokeAsync("DisattivazioneLicenza", New Object() {CodiceMacchina, NLicenza}, Sub(arg As Object)
                                                                                           Dim e As InvokeCompletedEventArgs = CType(arg, InvokeCompletedEventArgs)
                                                                                           RaiseEvent DisattivazioneLicenzaCompleted(Me, New DisattivazioneLicenzaCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
                                                                                       End Sub, userState)
    End Sub

    <SoapDocumentMethodAttribute("http://tempuri.org/RestituisciDataset", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>  _
    Public Function RestituisciDataset(ByVal GUID As String) As System.Data.DataSet
        Return CType(Me.Invoke("RestituisciDataset", New Object() {GUID})(0), System.Data.DataSet)
    End Function

    Public Sub RestituisciDatasetAsync(ByVal GUID As String, Optional ByVal userState As Object = Nothing)
        Me.InvokeAsync("RestituisciDataset", New Object() {GUID}, Sub(arg As Object)
                                                                    Dim e As InvokeCompletedEventArgs = CType(arg, InvokeCompletedEventArgs)
                                                                    RaiseEvent RestituisciDatasetCompleted(Me, New RestituisciDatasetCompletedEventArgs(e.Results, e.Error, e.Cancelled, e.UserState))
                                                                End Sub, userState)
    End Sub
End Class
