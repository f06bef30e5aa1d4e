''' <summary>
''' DbProvider describes a database provider for .NET Frameworks
''' </summary>
<System.Diagnostics.DebuggerDisplay("ProviderName: {ProviderName}")> _
Public Class DbProvider
    ''' <summary>
    ''' All five fields are assigned only in the Friend constructor and exposed read-only, so a
    ''' provider's identity, class, type and server never change after construction.
    ''' </summary>
    Private _ProviderName As String
    Private _ProviderID As String
    Private _ProviderClassType As DbProviderClassType
    Private _ProviderType As DbProviderType
    Private _Server As DbServer
    Private _ShowInPublishWizard As Boolean = True
    Private _IsQueryTableSupported As Boolean = True

    ''' <summary>
    ''' Reads _Server.ServerType, so it relies on the server that the Friend constructor resolved.
    ''' </summary>
    Public Function DebugName() As String
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, "DbProvider({0}, {1}, {2}, {3}, {4})", _ProviderName, _ProviderID, _ProviderClassType, _ProviderType, _Server.ServerType)
    End Function
    ''' <summary>
    ''' Shadows the shared Object.Equals. Only ProviderName and ProviderID are compared, ignoring
    ''' case, so class type, provider type and server play no part. Two Nothing values are equal,
    ''' and one Nothing value is unequal.
    ''' </summary>
    Public Shared Shadows Function Equals(ByVal objA As DbProvider, ByVal objB As DbProvider) As Boolean
        If objA Is Nothing AndAlso objB Is Nothing Then
            Return True
        ElseIf objA Is Nothing OrElse objB Is Nothing Then
            Return False
        Else
            Return String.Equals(objA.ProviderName, objB.ProviderName, StringComparison.OrdinalIgnoreCase) AndAlso _
                   String.Equals(objA.ProviderID, objB.ProviderID, StringComparison.OrdinalIgnoreCase)
        End If
    End Function

    ''' <summary>
    ''' Keeps callers from creating an instance without a server; instances come only from the
    ''' Friend constructor.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates a Provider
    ''' </summary>
    ''' <param name="providerName"></param>
    ''' <param name="providerID"></param>
    ''' <param name="providerClassType">Ados, Net or Dsn</param>
    ''' <param name="providerType"></param>
    ''' <param name="serverType"></param>
    Friend Sub New( _
                  ByVal providerName As String, _
                  ByVal providerID As String, _
                  ByVal providerClassType As DbProviderClassType, _
                  ByVal providerType As DbProviderType, _
                  ByVal serverType As DbServerType)
        _ProviderName = providerName
        _ProviderID = providerID
        _ProviderClassType = providerClassType
        _ProviderType = providerType
        ' The server is resolved once here, and the Server property returns this same object
        ' afterwards.
        _Server = DbServerFactory.GetServer(serverType)
        ' Starts equal to the ID, but the property stays settable, so the two can diverge later.
        Me.ProviderGenericID = providerID

        ' This is only a default, because ShowInConnectionWizard has a public setter.
        If providerClassType = DbProviderClassType.Net AndAlso _Server.ServerType = DbServerType.SqlServer Then
            ShowInConnectionWizard = False ' disable Net SqlClient provider
        End If
        ' ShowInPublishWizard has no setter, so these three provider types can never be shown in
        ' the publish wizard.
        If providerType = DbProviderType.GaltarioWeb OrElse _
           providerType = DbProviderType.GaltarioText OrElse _
           providerType = DbProviderType.DB2OleDbMS Then
            _ShowInPublishWizard = False ' remove DB2 from list -> bug
        End If

        ' Every Net-class provider reports no query-table support, as do these three types, and
        ' the flag cannot be changed afterwards.
        If _ProviderClassType = DbProviderClassType.Net OrElse _
           _ProviderType = DbProviderType.SqlServerCeOleDb OrElse _
           _ProviderType = DbProviderType.GaltarioWeb OrElse _
           _ProviderType = DbProviderType.GaltarioText Then
            _IsQueryTableSupported = False
        End If

        ' DebugName is formatted only while tracing is on, so untraced construction pays no
        ' formatting cost.
        If DbServerFactory.TraceProvider.Enabled Then
            Trace.WriteLine(String.Format(System.Globalization.CultureInfo.InvariantCulture, "DbProvider created: {0}", DebugName))
        End If
    End Sub

    ''' <summary>
    ''' Gets the name of the containing DbProvider.
    ''' </summary>
    ''' <value>The name of the containing DbProvider.</value>
    Public ReadOnly Property ProviderName() As String
        Get
            Return _ProviderName
        End Get
    End Property

    ''' <summary>
    ''' Gets the provider ID. E.g.: SQLNCLI10 or GaltarioNative.GXNdb2
    ''' </summary>
    ''' <value>The provider ID.</value>
   Public ReadOnly Property ProviderID() As String
        Get
            Return _ProviderID
        End Get
    End Property

    ''' <summary>
    ''' Gets the provider generic ID. E.g.: SQLNCLI10 or GaltarioNative. 
    ''' Issue: 2.19
    ''' </summary>
    Public Property ProviderGenericID As String

    ''' <summary>
    ''' Gets the provider class type: OleDb, ODBC or Net
    ''' </summary>
    ''' <value>The type.</value>
    Public ReadOnly Property ProviderClassType() As DbProviderClassType
        Get
            Return _ProviderClassType
        End Get
    End Property

    ''' <summary>
    ''' Gets the type: SQLOLEDB, SQLNCLI10, SQLNCLI11, Ados, MSDB etc
    ''' </summary>
    ''' <value>The type.</value>
    Public ReadOnly Property ProviderType() As DbProviderType
        Get
            Return _ProviderType
        End Get
    End Property

    ''' <summary>
    ''' Gets the Server object
    ''' </summary>
    Public ReadOnly Property Server() As DbServer
        Get
            Return _Server
        End Get
    End Property

    ''' <summary>
    ''' Returns the format object for a given ObjectType (EXECUTE, ....)
    ''' </summary>
    ''' <param name="objectType"></param>
    ''' <returns></returns>
    Public Function ExecuteFormat(ByVal objectType As String) As String
        ' Net-class providers use a separate key, so "EXECUTE" is looked up as "EXECUTE_NET".
        ' OleDb and Dsn providers use the key unchanged.
        Select Case ProviderClassType
            Case DbProviderClassType.Net
                Return Server.ExecuteFormat(objectType & "_NET")
            Case Else
                Return Server.ExecuteFormat(objectType)
        End Select
    End Function

    ''' <summary>
    ''' Console special: do you want to show this provider in the Connection Wizard
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ShowInConnectionWizard() As Boolean = True

    ''' <summary>
    ''' Console special: do you want to show this provider in the Publish Wizard
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ShowInPublishWizard() As Boolean
        Get
            Return _ShowInPublishWizard
        End Get
    End Property

    ''' <summary>
    ''' Description of this provider. Loaded from configuration file or loaded from dsn.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property Description() As String

    ''' <summary>
    ''' Is this provider installed
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Installed As Boolean = False

    ''' <summary>
    ''' Is QueryTable supported.
    ''' </summary>
    Public ReadOnly Property IsQueryTableSupported() As Boolean
        Get
            Return _IsQueryTableSupported
        End Get
    End Property

#Region "Dsn"
    ''' <summary>
    ''' Checks if this is a DSN
    ''' </summary>
    Public ReadOnly Property IsDsn() As Boolean
        Get
            Return ProviderClassType = DbProviderClassType.Dsn
        End Get
    End Property

    ''' <summary>
    ''' Gets the server name for a Dsn provider
    ''' </summary>
    Public ReadOnly Property DsnServer() As String
        Get
            ' Each Dsn property passes _ProviderID to OdbcTools as the DSN name on every access,
            ' and nothing is cached here.
            Return OdbcTools.DsnServer(_ProviderID)
        End Get
    End Property

    ''' <summary>
    ''' Gets the database name for a Dsn provider
    ''' </summary>
    Public ReadOnly Property DsnDatabase() As String
        Get
            Return OdbcTools.DsnDatabase(_ProviderID)
        End Get
    End Property

    ''' <summary>
    ''' Gets if this Dsn must use integrated or SqlAuthentification
    ''' </summary>
    Public ReadOnly Property DsnIntegratedSecurity() As Boolean
        Get
            Return OdbcTools.DsnIntegratedSecurity(_ProviderID)
        End Get
    End Property

    ''' <summary>
    ''' Gets the user name for a Dsn provider
    ''' </summary>
    Public ReadOnly Property DsnUserName() As String
        Get
            Return OdbcTools.DsnUserName(_ProviderID)
        End Get
    End Property

    ''' <summary>
    ''' Gets the password for a Dsn provider
    ''' </summary>
    Public ReadOnly Property DsnPassword() As String
        Get
            Return OdbcTools.DsnPassword(_ProviderID)
        End Get
    End Property
#End Region
End Class

''' <summary>
''' Compares DbProviders by ProviderType, ProviderClassType and ProviderID
''' </summary>
Public Class DbProviderComparer
    Implements IComparer(Of DbProvider)

    ''' <summary>
    ''' Sort order is the ProviderType enum value, then the ProviderClassType enum value, then
    ''' ProviderID compared ordinally. Because the ID is case-sensitive here, two providers that
    ''' Equals treats as the same can still compare as non-zero.
    ''' </summary>
    Public Function Compare(ByVal x As DbProvider, ByVal y As DbProvider) As Integer Implements IComparer(Of DbProvider).Compare
        ' Nothing arguments throw instead of being sorted first.
        If x Is Nothing Then Throw New ArgumentNullException("x")
        If y Is Nothing Then Throw New ArgumentNullException("y")
        If x.ProviderType < y.ProviderType Then
            Return -1
        ElseIf x.ProviderType > y.ProviderType Then
            Return 1
        ElseIf x.ProviderClassType < y.ProviderClassType Then
            Return -1
        ElseIf x.ProviderClassType > y.ProviderClassType Then
            Return 1
        Else
            Return String.Compare(x.ProviderID, y.ProviderID, StringComparison.Ordinal)
        End If
    End Function
End Class
