Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' Each handler receives the sender and the outcome of the matching asynchronous call once it
''' completes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392")>  _
Public Delegate Sub CodiceAttivazioneCompletedEventHandler(ByVal sender As Object, ByVal e As CodiceAttivazioneCompletedEventArgs)

''' <summary>
''' Pairs with AttivaLicenzaCompletedEventArgs, whose Result is a String.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392")>  _
Public Delegate Sub AttivaLicenzaCompletedEventHandler(ByVal sender As Object, ByVal e As AttivaLicenzaCompletedEventArgs)

''' <summary>
''' Pairs with VerificaLicenzaCompletedEventArgs, whose Result is a Boolean, so a missing value
''' reads as False rather than Nothing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392")>  _
Public Delegate Sub VerificaLicenzaCompletedEventHandler(ByVal sender As Object, ByVal e As VerificaLicenzaCompletedEventArgs)

''' <summary>
''' Pairs with PubblicaGUIDClienteCompletedEventArgs, which also yields a Boolean.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392")>  _
Public Delegate Sub PubblicaGUIDClienteCompletedEventHandler(ByVal sender As Object, ByVal e As PubblicaGUIDClienteCompletedEventArgs)

''' <summary>
''' Pairs with DisattivazioneLicenzaCompletedEventArgs, which also yields a Boolean.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392")>  _
Public Delegate Sub DisattivazioneLicenzaCompletedEventHandler(ByVal sender As Object, ByVal e As DisattivazioneLicenzaCompletedEventArgs)

''' <summary>
''' Pairs with RestituisciDatasetCompletedEventArgs, the only class here whose result is a DataSet.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392")>  _
Public Delegate Sub RestituisciDatasetCompletedEventHandler(ByVal sender As Object, ByVal e As RestituisciDatasetCompletedEventArgs)

''' <summary>
''' Wraps the outcome of one asynchronous call, and its Error, Cancelled and UserState come from the
''' base class. DebuggerStepThrough makes the debugger step over its members, and the
''' DesignerCategory value opens it in code view rather than a designer.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392"),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class RestituisciDatasetCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Holds the return values of the completed call in order, and only slot 0 is ever read.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Friend, so only code in this assembly creates instances; the results array is kept by
    ''' reference.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        ' The base stores the error, the cancelled flag and the caller's state, which
        ' RaiseExceptionIfNecessary checks later.
        MyBase.New(exception, cancelled, userState)
        ' No copy or length check is made, so a Nothing or empty array fails only when Result is
        ' read.
        Me.results = results
    End Sub
    
    ''' <summary>
    ''' If slot 0 holds some other type, the cast throws InvalidCastException, and a Nothing slot
    ''' yields Nothing.
    ''' </summary>
    Public ReadOnly Property Result() As System.Data.DataSet
        Get
            ' Reading Result after a failed call rethrows the error wrapped in a
            ' TargetInvocationException, and after a cancelled call throws
            ' InvalidOperationException, so handlers should check Error and Cancelled first.
            Me.RaiseExceptionIfNecessary
            ' The data set is the first element of the results array.
            Return CType(Me.results(0),System.Data.DataSet)
        End Get
    End Property
End Class

''' <summary>
''' Same shape as the data set class, but the single result is a String.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392"),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class CodiceAttivazioneCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    ''' <summary>
    ''' Friend as well, so handlers in other assemblies can only read these arguments.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    ''' <summary>
    ''' With Option Strict Off, CType converts at run time, so a non-string slot such as a number
    ''' becomes its text and a Nothing slot stays Nothing.
    ''' </summary>
    Public ReadOnly Property Result() As String
        Get
            ' The check runs before indexing, so a failed or cancelled call raises its own error
            ' instead of indexing the array.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

''' <summary>
''' Same shape again, with a String result.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392"),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class AttivaLicenzaCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    ''' <summary>
    ''' Same run-time conversion as the activation code result, so a Nothing slot stays Nothing.
    ''' </summary>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

''' <summary>
''' Boolean variant of the same shape.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392"),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class VerificaLicenzaCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Boolean
        Get
            Me.RaiseExceptionIfNecessary
            ' CType to Boolean turns a Nothing slot into False, so False here can mean either a
            ' false value or no value at all.
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class

''' <summary>
''' Boolean variant that behaves the same as the license check class.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392"),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class PubblicaGUIDClienteCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Boolean
        Get
            Me.RaiseExceptionIfNecessary
            ' Same Nothing-to-False conversion, and under Option Strict Off a string such as
            ' "True" would also convert.
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class

''' <summary>
''' Boolean variant of the same shape.
''' </summary>
<System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.36392"),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class DisattivazioneLicenzaCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    ''' <summary>
    ''' The base constructor runs first, then the array is stored by reference as in the other
    ''' classes.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Boolean
        Get
            Me.RaiseExceptionIfNecessary
            ' Same conversion, but an array with no elements makes this line throw
            ' IndexOutOfRangeException after the error check has passed.
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class
