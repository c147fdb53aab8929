Imports System.ServiceModel

''' <summary>
''' Both the settings app and the service compile against these contracts and addresses, so any
''' change must be made on both sides or the pipe will not connect.
''' </summary>
Module IPCShared

    REM 1 Define the interface contract
    ''' <summary>
    ''' Defines the IPC action contract (methods) for the host and client
    ''' </summary>
    ''' <remarks></remarks>
    <ServiceContract([Namespace]:="http://ipc.vendor.example")>
    Public Interface IServiceContract
        ''' <summary>
        ''' Operations declared without a return type return Object.
        ''' </summary>
        <OperationContract()>
        Function LoadSettings()

        <OperationContract()>
        Function WorkNow()

        <OperationContract()>
        Function SettingsAppStarted()
    End Interface

    '''<summary>
    ''' Defines the IPC action contract (methods) for the host and client
    ''' </summary>
    ''' <remarks></remarks>
    <ServiceContract([Namespace]:="http://ipc.vendor.example")>
    Public Interface ISettingsContract
        ''' <summary>
        ''' Called by the service to pass a log line into this app; Alarm is passed on
        ''' unchanged.
        ''' </summary>
        <OperationContract()>
        Function Log(What As String, Alarm As Boolean)
    End Interface

    REM define address 
    Public IPCSettingsEndpointAddress As New EndpointAddress("net.pipe://localhost/galderotech/banner_settings")
    Public IPCServiceEndpointAddress As New EndpointAddress("net.pipe://localhost/galderotech/banner_service")
    REM Binding used by both host and client
    Public IPCBinding As New NetNamedPipeBinding(NetNamedPipeSecurityMode.None)

End Module
