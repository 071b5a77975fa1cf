' Supplies the My.Application, My.Computer, My.User, My.Log and My.Windows shortcuts, and is
' compiled only when the _MyType symbol is not "Empty". Computer, User, Log and Windows each
' return whatever their ThreadSafeObjectProvider field's GetInstance yields, while Application
' casts the running WPF application. MyWindows keeps one cached window per type: each getter
' passes its field to Create__Instance__, which constructs a window only when the field is
' Nothing, and each setter accepts only Nothing and clears the field. A thread-static table of
' window types under construction lets Create__Instance__ catch a window reaching its own property
' from inside its constructor.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' The four providers are built with the module's field initializers; being Private, they
        ''' can only be reassigned inside this module, and nothing here does so, so each property
        ''' keeps using the same provider.
        ''' </summary>
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)
        ''' <summary>
        ''' s_Windows backs My.Windows; the MyWindows object it supplies owns the m_ window fields,
        ''' so the cached windows are tied to that object rather than to the module.
        ''' </summary>
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)
        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As WpfApp
            Get
                ' WpfApp is the project's own application class (Startup.vb). The cast gives
                ' Nothing when Application.Current is Nothing.
                Return CType(Global.System.Windows.Application.Current, WpfApp)
            End Get
        End Property


        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' Computer, User and Log share this shape: the property does no caching or null
                ' check of its own, so any lifetime rule for the returned object comes from the
                ' provider's GetInstance.
                Return s_Computer.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the application log object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                Return s_Log.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Returns the collection of Windows declared in this project
        ''' </summary>
        Friend ReadOnly Property Windows() As MyWindows
            <Global.System.Diagnostics.DebuggerHidden()> _
            Get
                ' Every My.Windows.<Name> access goes through the MyWindows object returned here,
                ' so the per-type caching below lives in that object, not in the module.
                Return s_Windows.GetInstance()
            End Get
        End Property
        ''' <summary>
        ''' Every window property below has one shape: the getter goes through Create__Instance__
        ''' and the setter through Dispose__Instance__.
        ''' </summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' The backing field is Public, so code can test m_About for Nothing to learn whether
            ''' the window exists without the About getter constructing one as a side effect.
            ''' </summary>
            Public m_About As About

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property About() As About
                Get
                    ' Passing the field in and storing the result back is what caches the window:
                    ' the first read gets a new About and later reads get that same object.
                    ' Because this assignment runs only after Create__Instance__ returns, m_About
                    ' is still Nothing while the About constructor runs.
                    m_About = Create__Instance__(Of About)(m_About)
                    Return m_About
                End Get
                Set(ByVal value As About)
                    ' Matches both re-assigning the cached instance and assigning Nothing when
                    ' nothing is cached, so both are no-ops.
                    If value Is m_About Then
                        Return
                    End If
                    ' Any other non-Nothing value is refused; for example, assigning a separately
                    ' built New About throws ArgumentException whether or not m_About already
                    ' holds a window.
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Only the reference is cleared, through the ByRef argument; the About window
                    ' itself is neither closed nor otherwise touched here.
                    Me.Dispose__Instance__(Of About)(m_About)
                End Set
            End Property

            Public m_AddFolder As AddFolder

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property AddFolder() As AddFolder
                Get
                    m_AddFolder = Create__Instance__(Of AddFolder)(m_AddFolder)
                    Return m_AddFolder
                End Get
                Set(ByVal value As AddFolder)
                    If value Is m_AddFolder Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of AddFolder)(m_AddFolder)
                End Set
            End Property

            Public m_AutoNumber As AutoNumber

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property AutoNumber() As AutoNumber
                Get
                    ' Each window type has its own key in the creation table, so constructing
                    ' AutoNumber is not blocked while a different window, such as About, is
                    ' mid-construction on the same thread.
                    m_AutoNumber = Create__Instance__(Of AutoNumber)(m_AutoNumber)
                    Return m_AutoNumber
                End Get
                Set(ByVal value As AutoNumber)
                    If value Is m_AutoNumber Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of AutoNumber)(m_AutoNumber)
                End Set
            End Property

            Public m_EffectsSettings As EffectsSettings

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property EffectsSettings() As EffectsSettings
                Get
                    m_EffectsSettings = Create__Instance__(Of EffectsSettings)(m_EffectsSettings)
                    Return m_EffectsSettings
                End Get
                Set(ByVal value As EffectsSettings)
                    If value Is m_EffectsSettings Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of EffectsSettings)(m_EffectsSettings)
                End Set
            End Property

            Public m_ErrorWindow As ErrorWindow

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property ErrorWindow() As ErrorWindow
                Get
                    ' If the ErrorWindow constructor throws, the exception passes straight out of
                    ' this getter before the assignment, so m_ErrorWindow stays Nothing.
                    m_ErrorWindow = Create__Instance__(Of ErrorWindow)(m_ErrorWindow)
                    Return m_ErrorWindow
                End Get
                Set(ByVal value As ErrorWindow)
                    If value Is m_ErrorWindow Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of ErrorWindow)(m_ErrorWindow)
                End Set
            End Property

            Public m_FullScreen As FullScreen

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property FullScreen() As FullScreen
                Get
                    m_FullScreen = Create__Instance__(Of FullScreen)(m_FullScreen)
                    Return m_FullScreen
                End Get
                Set(ByVal value As FullScreen)
                    If value Is m_FullScreen Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of FullScreen)(m_FullScreen)
                End Set
            End Property

            Public m_ImportSettings As ImportSettings

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property ImportSettings() As ImportSettings
                Get
                    m_ImportSettings = Create__Instance__(Of ImportSettings)(m_ImportSettings)
                    Return m_ImportSettings
                End Get
                Set(ByVal value As ImportSettings)
                    If value Is m_ImportSettings Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of ImportSettings)(m_ImportSettings)
                End Set
            End Property

            Public m_Key As Key

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property Key() As Key
                Get
                    m_Key = Create__Instance__(Of Key)(m_Key)
                    Return m_Key
                End Get
                Set(ByVal value As Key)
                    If value Is m_Key Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Key)(m_Key)
                End Set
            End Property

            Public m_LoadSettings As LoadSettings

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property LoadSettings() As LoadSettings
                Get
                    m_LoadSettings = Create__Instance__(Of LoadSettings)(m_LoadSettings)
                    Return m_LoadSettings
                End Get
                Set(ByVal value As LoadSettings)
                    If value Is m_LoadSettings Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of LoadSettings)(m_LoadSettings)
                End Set
            End Property

            Public m_MainWindow As MainWindow

            ''' <summary>
            ''' The getters and Create__Instance__ all carry DebuggerHidden, so the debugger neither
            ''' stops in nor steps into them.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property MainWindow() As MainWindow
                Get
                    m_MainWindow = Create__Instance__(Of MainWindow)(m_MainWindow)
                    Return m_MainWindow
                End Get
                Set(ByVal value As MainWindow)
                    If value Is m_MainWindow Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    ' Setting My.Windows.MainWindow to Nothing drops only this field's reference;
                    ' any other variable still holding the window keeps it alive.
                    Me.Dispose__Instance__(Of MainWindow)(m_MainWindow)
                End Set
            End Property

            Public m_NewVersion As NewVersion

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property NewVersion() As NewVersion
                Get
                    m_NewVersion = Create__Instance__(Of NewVersion)(m_NewVersion)
                    Return m_NewVersion
                End Get
                Set(ByVal value As NewVersion)
                    If value Is m_NewVersion Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of NewVersion)(m_NewVersion)
                End Set
            End Property

            Public m_OutputOptionsWindow As OutputOptionsWindow

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property OutputOptionsWindow() As OutputOptionsWindow
                Get
                    m_OutputOptionsWindow = Create__Instance__(Of OutputOptionsWindow)(m_OutputOptionsWindow)
                    Return m_OutputOptionsWindow
                End Get
                Set(ByVal value As OutputOptionsWindow)
                    If value Is m_OutputOptionsWindow Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of OutputOptionsWindow)(m_OutputOptionsWindow)
                End Set
            End Property

            Public m_ProFeature As ProFeature

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property ProFeature() As ProFeature
                Get
                    m_ProFeature = Create__Instance__(Of ProFeature)(m_ProFeature)
                    Return m_ProFeature
                End Get
                Set(ByVal value As ProFeature)
                    If value Is m_ProFeature Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of ProFeature)(m_ProFeature)
                End Set
            End Property

            Public m_SetLanguage As SetLanguage

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property SetLanguage() As SetLanguage
                Get
                    m_SetLanguage = Create__Instance__(Of SetLanguage)(m_SetLanguage)
                    Return m_SetLanguage
                End Get
                Set(ByVal value As SetLanguage)
                    If value Is m_SetLanguage Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of SetLanguage)(m_SetLanguage)
                End Set
            End Property

            Public m_Splash As Splash

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property Splash() As Splash
                Get
                    m_Splash = Create__Instance__(Of Splash)(m_Splash)
                    Return m_Splash
                End Get
                Set(ByVal value As Splash)
                    If value Is m_Splash Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Splash)(m_Splash)
                End Set
            End Property

            Public m_Tips As Tips

            <Global.System.Diagnostics.DebuggerHidden()> _
            Public Property Tips() As Tips
                Get
                    m_Tips = Create__Instance__(Of Tips)(m_Tips)
                    Return m_Tips
                End Get
                Set(ByVal value As Tips)
                    If value Is m_Tips Then
                        Return
                    End If
                    If value IsNot Nothing Then
                        Throw New System.ArgumentException("Property can only be set to Nothing")
                    End If
                    Me.Dispose__Instance__(Of Tips)(m_Tips)
                End Set
            End Property
            ''' <summary>
            ''' Returns the cached instance unchanged when there is one; otherwise records T in the
            ''' per-thread creation table and constructs it. The New constraint allows New T to call
            ''' a parameterless constructor, and the Window constraint limits T to window types.
            ''' Example: if About's constructor reads My.Windows.About, m_About is still Nothing and
            ''' the About key is already in the table, so this throws InvalidOperationException
            ''' instead of recursing into another New About.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                ' A non-Nothing instance skips every table check, so reads after the first cost
                ' only this comparison.
                If instance Is Nothing Then
                    ' When this thread has no table yet, nothing has been recorded on it, so the
                    ' containment test is only needed once the table exists.
                    If s_WindowBeingCreated IsNot Nothing Then
                        If s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                            Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                        End If
                    Else
                        ' The table is created lazily, once per thread, on the first construction
                        ' that thread performs.
                        s_WindowBeingCreated = New Hashtable()
                    End If
                    ' The key goes in before the constructor runs, which is what lets the
                    ' containment check above see a reentrant access; the stored value is Nothing
                    ' because only the key is consulted.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    ' Construction runs on the calling thread, and storing the new window is left
                    ' to the calling getter.
                    Return New T
                Else
                    Return instance
                End If
            End Function

            ''' <summary>
            ''' The ByRef parameter makes the assignment clear the caller's m_ field itself rather
            ''' than a local copy.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            ''' <summary>
            ''' The parameterless constructor only calls the base; EditorBrowsable Never hides it
            ''' from IntelliSense.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub
            ''' <summary>
            ''' ThreadStatic gives each thread its own table, so construction on one thread never
            ''' trips the check on another; being Shared, it is common to every MyWindows object on
            ''' that thread. An initializer on a ThreadStatic field would run only for the first
            ''' thread, so the table starts as Nothing and is created in Create__Instance__.
            ''' </summary>
            <ThreadStatic()> _
            Private Shared s_WindowBeingCreated As Hashtable
            ''' <summary>
            ''' Equals, GetHashCode and ToString only defer to Object; the EditorBrowsable Never
            ''' attribute keeps them out of IntelliSense on My.Windows.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Overloads hides Object.GetType by name for callers holding a MyWindows reference
            ''' inside this assembly; the result matches what Object.GetType gives, since MyWindows
            ''' is NotInheritable.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function
        End Class

    End Module


End Namespace

#End If
