Imports SolidEdgeFramework_VALRETIA

Namespace Global.VALRETIA_SolidEdgeAddin

    ''' <summary>
    ''' The base of a Solid Edge add-in: implements the host's add-in interface and hands each call
    ''' on to the Overridable AddinOnConnection, AddinOnConnectToEnvironment and AddinOnDisconnection.
    ''' </summary>
    Public MustInherit Class SolidEdgeAddin
        Implements ISolidEdgeAddIn

        ''' <summary>
        ''' CType throws InvalidCastException when the host passes something other than an
        ''' Application, before AddinOnConnection runs.
        ''' </summary>
        Public Sub OnConnection(ByVal Application As Object, ByVal ConnectMode As SeConnectMode, ByVal AddInInstance As AddIn) Implements ISolidEdgeAddIn.OnConnection
            AddinOnConnection(CType(Application, Application), ConnectMode, AddInInstance)
        End Sub

        Public Sub OnConnectToEnvironment(ByVal EnvCatID As String, ByVal pEnvironmentDispatch As Object, ByVal bFirstTime As Boolean) Implements ISolidEdgeAddIn.OnConnectToEnvironment
            ' EnvCatID is not passed on, so an override gets only the environment object and the
            ' first-time flag.
            AddinOnConnectToEnvironment(CType(pEnvironmentDispatch, Environment), bFirstTime)
        End Sub

        ''' <summary>
        ''' Passes the disconnect mode through unchanged; the base class does no cleanup of its own.
        ''' </summary>
        Public Sub OnDisconnection(ByVal DisconnectMode As SeDisconnectMode) Implements ISolidEdgeAddIn.OnDisconnection
            AddinOnDisconnection(DisconnectMode)
        End Sub

        ''' <summary>
        ''' The empty defaults let a subclass override only the events it handles.
        ''' </summary>
        Public Overridable Sub AddinOnConnection(ByVal application As Application, ByVal ConnectMode As SeConnectMode, ByVal AddInInstance As AddIn)
        End Sub

        Public Overridable Sub AddinOnConnectToEnvironment(ByVal environment As Environment, ByVal firstTime As Boolean)
        End Sub

        Public Overridable Sub AddinOnDisconnection(ByVal DisconnectMode As SeDisconnectMode)
        End Sub
    End Class

End Namespace
