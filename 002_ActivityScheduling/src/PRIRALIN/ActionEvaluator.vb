' Wraps a session with the Act framework. The constructors and Logon start the framework, log on,
' and record the database, user name and logged-on state in public fields; Logoff unloads the
' framework and clears those fields. Execute copies a search-and-action request into private
' fields and runs it on a new background thread, with a different thread body depending on whether
' a field name is given. Each public routine catches its own exceptions and shows them in a
' message box unless errors are hidden.
Namespace PRIRALIN
Partial Public Class ActionEvaluator

#Region "Components"

    ''' <summary>
    ''' Declared WithEvents so this class can handle events raised by the evaluator instance it
    ''' owns.
    ''' </summary>
    Dim WithEvents MyEval As Evaluator = New Evaluator
    Private _runningNumber As Integer
    Private _runningNumberSeeded As Boolean = False
    Private _storedNumber As Integer = 0
    Private _storedNumberLoaded As Boolean = False
    Private _counterFilePath As String
    Public CurrentObject As Object
    Private BUForm As System.Windows.Forms.Form

    ''' <summary>
    ''' Set True only as the last step of a constructor or Logon, so any exception before that
    ''' leaves it False; Logoff resets it.
    ''' </summary>
    Public Initialized As Boolean = False
    Public TotalEntities As Integer
    Public CurrentEntity As Integer
    Public CurrentEntityText As String
    Public IsWorking As Boolean = False

    Public IsDone As Boolean = False
    Public ExitThread As Boolean = False

    Public DB As String = ""
    Public Username As String = ""
    Public Password As String = ""
    Public IsLoggedOn As Boolean = False

#End Region

#Region "Delegates"

    Private _entityType As EntityType
    Private _fieldName As String
    Private _searchValue As String
    Private _comparisonOperator As Act.Framework.Lookups.OperatorEnum
    Private _expression As String
    Private _action As Action
    Private _hasLookup As Boolean
    ''' <summary>
    ''' Together with _hasLookup, this is cleared at the start of each Execute so a lookup from an
    ''' earlier request is not reused.
    ''' </summary>
    Private _lookupValue As Object = Nothing
    Private Worker As System.Threading.Thread
    Private _resolvedNeedle As String
    Private _resolvedExpression As String
    ''' <summary>
    ''' Set by the second constructor and overwritten by every Execute, so later Logon and Logoff
    ''' calls follow the setting from the most recent Execute.
    ''' </summary>
    Private _hideErrors As Boolean = False

    Public Event DoneExecuting As DoneExecutingEventHandler

    Public Property ProgressMax As Integer = 1
    Public Property ProgressVal As Integer = 0

#End Region

#Region "Constructor"

    Public Sub New(ByRef ActFramework As Act.Framework.ActFramework, ByRef Window As System.Windows.Forms.Form)

        Try

            ' Reuses a framework instance the caller already holds and reads the database and user
            ' from it rather than logging on, so Password stays empty.
            BootstrapManager(ActFramework)
            DB = GetDB(GetActFramework())
            Username = GetUsername(GetCurrentUser(GetActFramework()))
            IsLoggedOn = AreWeLoggedOn(GetActFramework())
            _ownerForm = Window
            Initialized = True

        Catch ex As Exception
            If Not _hideErrors Then
                MsgBox(Language(45586) & GetErrorMessage(ex), MsgBoxStyle.OkOnly)
            End If
        End Try

    End Sub

    Public Sub New(PadFile As String, Username As String, Password As String, ByRef Window As System.Windows.Forms.Form, Optional HideErrors As Boolean = False)

        Try
            _hideErrors = HideErrors
            BootstrapManager(New Act.Framework.ActFramework())
            ' If LogOn throws, DB, Username and Password are not assigned and Initialized stays
            ' False.
            GetActFramework().LogOn(PadFile, Username, Password)
            DB = PadFile
            Me.Username = Username
            Me.Password = Password
            IsLoggedOn = AreWeLoggedOn(GetActFramework())
            _ownerForm = Window
            Initialized = True

        Catch ex As Exception
            If Not _hideErrors Then
                MsgBox(Language(45668) & GetErrorMessage(ex), MsgBoxStyle.OkOnly)
            End If
        End Try

    End Sub

#End Region

#Region "Public Subs"

    Public Sub Execute(ByVal MyEntityType As EntityType, _
        ByVal MyField As String, _
        ByVal MyOperator As Act.Framework.Lookups.OperatorEnum, _
        ByVal MyNeedle As String, _
        ByVal MyAction As Action, _
        ByVal MyExpression As String, _
        Optional CurrentLookup As Object = Nothing, _
        Optional HideErrors As Boolean = False)

        Try
            _lookupValue = Nothing
            _hasLookup = False
            _hideErrors = HideErrors
            ' Len returns 0 for both Nothing and an empty string, so either one sends the request
            ' down the branch that evaluates the strings here.
            If Len(MyField) > 0 Then

                IsWorking = True

                _entityType = MyEntityType
                _fieldName = MyField
                _comparisonOperator = MyOperator
                _searchValue = MyNeedle
                _action = MyAction

                If CurrentLookup IsNot Nothing Then
                    _hasLookup = True
                    _lookupValue = CurrentLookup
                End If

                _expression = MyExpression

                'Set up the worker thread
                Worker = New System.Threading.Thread(AddressOf DoAction)
                ' The thread body reads the private fields set above, so they must all be assigned
                ' before the thread starts. Execute returns as soon as the thread starts, and a
                ' later call overwrites those fields.
                SafeStartThread(Worker)
            Else

                Try
                    IsWorking = True
                    ' Both strings are evaluated on the calling thread; if either throws, the
                    ' message is shown, no worker thread starts and the job is no longer busy.
                    _resolvedNeedle = Evaluate(MyNeedle)
                    _resolvedExpression = Evaluate(MyExpression)
                    Worker = New System.Threading.Thread(AddressOf DoWork)
                    SafeStartThread(Worker)
                Catch ex As Exception
                    ' Clearing the busy flag here lets the caller see that no thread was started
                    ' for this request.
                    IsWorking = False
                    If Not _hideErrors Then
                        MsgBox(Language(45756) & GetErrorMessage(ex), MsgBoxStyle.OkOnly)
                    End If
                End Try
            End If


        Catch ex As Exception
            ' An exception caught here after the busy flag was set leaves IsWorking True, because
            ' only the inner handler clears it.
            If Not _hideErrors Then
                MsgBox(Language(45756) & GetErrorMessage(ex), MsgBoxStyle.OkOnly)
            End If
        End Try

    End Sub

    Public Sub Logoff()
        Try
            ' When no framework is loaded, nothing is unloaded and the session fields keep their
            ' values.
            If GetActFramework() IsNot Nothing Then
                UnloadActFramework(GetActFramework())
                IsLoggedOn = False
                Initialized = False
                DB = ""
                Username = ""
                Password = ""
            End If
        Catch ex As Exception
            If Not _hideErrors Then
                MsgBox(Language(45808) & GetErrorMessage(ex), MsgBoxStyle.OkOnly)
            End If
        End Try

    End Sub

    Public Sub Logon(PadFile As String, Username As String, Password As String)

        Try

            ' Repeats the second constructor's logon steps but leaves the owner window and the
            ' error-hiding setting unchanged.
            BootstrapManager(New Act.Framework.ActFramework())
            GetActFramework().LogOn(PadFile, Username, Password)

            DB = PadFile
            Me.Username = Username
            Me.Password = Password
            IsLoggedOn = AreWeLoggedOn(GetActFramework())
            Initialized = True

        Catch ex As Exception
            If Not _hideErrors Then
                MsgBox(Language(45852) & GetErrorMessage(ex), MsgBoxStyle.OkOnly)
            End If
        End Try
    End Sub
#End Region


End Class
End Namespace
