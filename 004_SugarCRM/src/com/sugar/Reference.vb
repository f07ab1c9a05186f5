' Carries the outcome of asynchronous web-service calls back to the caller, with one
' event-argument class per operation, each deriving from AsyncCompletedEventArgs. A caller in the
' same assembly builds each instance from four values: the raw object array returned by the call,
' any exception, the cancellation flag and the caller's user-state token. Reading Result first
' lets the base class rethrow a recorded error or report cancellation. Only after that does it
' cast the first array element to the operation's declared return type. The classes never change
' their own state after construction, so the stored array is the only data, and each read of
' Result sees whatever that array holds at that moment.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace com.sugar
    
    ''' <summary>
    ''' DebuggerStepThrough makes the debugger step over these members instead of into them, and
    ''' DesignerCategory with the value code makes design tools open the class as plain code; every
    ''' class below carries the same three attributes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class set_entriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the reference to the array handed to the constructor, not a copy of it; only index
        ''' 0 is ever read, so any further elements are ignored.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend limits construction to the same assembly, where the completion path of the call
        ''' supplies all four values; exception and cancelled become base-class state that Result
        ''' checks later.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base constructor must receive the error and the cancellation flag, because
            ' RaiseExceptionIfNecessary reads them from the base class rather than from this
            ' class.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Read this only after checking Error and Cancelled if an exception is unwanted: when
        ''' Error is set the getter throws TargetInvocationException wrapping it, and when Cancelled
        ''' is true it throws InvalidOperationException.
        ''' </summary>
        Public ReadOnly Property Result() As new_set_entries_result
            Get
                ' Error is tested before cancellation, so a call that both failed and was
                ' cancelled reports the failure.
                Me.RaiseExceptionIfNecessary
                ' A Nothing array gives NullReferenceException here and an empty one gives
                ' IndexOutOfRangeException; an element of another class type gives
                ' InvalidCastException, while a Nothing element simply returns Nothing.
                Return CType(Me.results(0),new_set_entries_result)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_server_infoCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' When the call failed, results may be Nothing without harm, because the Result getter
            ' throws before it ever indexes the array.
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' The same get_server_info_result object at index 0 is returned on every read, so changes
        ''' one handler makes to it are seen by every later reader.
        ''' </summary>
        Public ReadOnly Property Result() As get_server_info_result
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),get_server_info_result)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_user_idCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The array is kept exactly as received; nothing here checks its length or contents
            ' until Result is read.
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' With Option Strict Off, CType from Object to String goes through the runtime conversion
        ''' helpers, so a non-String element such as a number comes back as its text instead of
        ''' throwing; a Nothing element stays Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_module_fieldsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Like the other getters, this returns the stored new_module_fields object itself, so it
        ''' must not be read before the completion has been raised with a filled array.
        ''' </summary>
        Public ReadOnly Property Result() As new_module_fields
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),new_module_fields)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class seamless_loginCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Converting from Object to Integer turns a Nothing element into 0, so a missing value and
        ''' a returned zero read the same; a String element is parsed, for example the text 42
        ''' becomes 42, and text that cannot be parsed throws InvalidCastException.
        ''' </summary>
        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class set_note_attachmentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Shares its return type with set_document_revisionCompletedEventArgs, so one handler
        ''' routine taking new_set_entry_result can serve both operations.
        ''' </summary>
        Public ReadOnly Property Result() As new_set_entry_result
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),new_set_entry_result)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_note_attachmentCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' An element of any type other than new_return_note_attachment at index 0 throws
        ''' InvalidCastException rather than returning Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As new_return_note_attachment
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),new_return_note_attachment)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class set_document_revisionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Same result type and same checks as set_note_attachmentCompletedEventArgs.Result; only
        ''' the operation that raised the completion differs.
        ''' </summary>
        Public ReadOnly Property Result() As new_set_entry_result
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),new_set_entry_result)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_document_revisionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' The userState passed to the base constructor is exposed unchanged as UserState,
            ' which lets a handler match this completion to the call that started it when several
            ' calls are outstanding.
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As new_return_document_revision
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),new_return_document_revision)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class search_by_moduleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Returns the stored return_search_result as is; any emptiness in a search is carried
        ''' inside that object, not signalled by this getter.
        ''' </summary>
        Public ReadOnly Property Result() As return_search_result
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),return_search_result)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_available_modulesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' The error and cancellation checks run on every read, not once, so a handler that reads
        ''' Result twice on a failed call gets the exception both times.
        ''' </summary>
        Public ReadOnly Property Result() As module_list
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),module_list)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_user_team_idCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Same String conversion rules as get_user_idCompletedEventArgs.Result: numbers become
        ''' text and Nothing stays Nothing.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_entries_countCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' The count arrives wrapped in a get_entries_count_result object rather than as a bare
        ''' number, so none of the Integer conversion rules above apply here.
        ''' </summary>
        Public ReadOnly Property Result() As get_entries_count_result
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),get_entries_count_result)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_report_entriesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' A failed call throws before the cast, so a non-Nothing return value always means the
        ''' call finished without an error or cancellation.
        ''' </summary>
        Public ReadOnly Property Result() As get_entry_result_for_reports
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),get_entry_result_for_reports)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_module_fields_md5CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' The cast hands back the same String array stored at index 0, so changing its elements
        ''' changes what every later read sees; an Object array at index 0 throws
        ''' InvalidCastException even when all of its items are strings.
        ''' </summary>
        Public ReadOnly Property Result() As String()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_last_viewedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' A Nothing element yields Nothing, not an empty array, so code that loops over the result
        ''' needs a Nothing check first.
        ''' </summary>
        Public ReadOnly Property Result() As last_viewed_entry()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),last_viewed_entry())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_upcoming_activitiesCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Same array rules as get_last_viewedCompletedEventArgs.Result: the shared array reference
        ''' is returned and Nothing passes through unchanged.
        ''' </summary>
        Public ReadOnly Property Result() As upcoming_activity_entry()
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),upcoming_activity_entry())
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class get_modified_relationshipsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' This is the last operation in the group, and its getter follows the same order: the
        ''' base-class check runs first, then index 0 is cast to modified_relationship_result.
        ''' </summary>
        Public ReadOnly Property Result() As modified_relationship_result
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),modified_relationship_result)
            End Get
        End Property
    End Class
    
End Namespace
