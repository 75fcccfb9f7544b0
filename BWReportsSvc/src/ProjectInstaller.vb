Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

<RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.NetworkService
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'Detect W2K
        '
        Dim ver As Version = Environment.OSVersion.Version
        If ver.Major = 5 AndAlso ver.Minor = 0 Then
            Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        End If
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.DisplayName = "Bandwidth Splitter Reporting Service"
        Me.ServiceInstaller1.ServiceName = "BWReportsSvc"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

#End Region

    ''' <summary>
    ''' Starts the service right after setup, so it runs without a reboot.
    ''' </summary>
    Private Sub ProjectInstaller_Committed(ByVal sender As Object, ByVal e As System.Configuration.Install.InstallEventArgs) Handles MyBase.Committed
        Try
            Dim svcCtrl As New System.ServiceProcess.ServiceController
            ' This must match ServiceInstaller1.ServiceName.
            svcCtrl.ServiceName = "BWReportsSvc"
            svcCtrl.Start()
        Catch exc As Exception
            ' Win32 error 0x420 means the service is already running, so it is not reported. Any
            ' other start failure is shown to the user.
            If Not (TypeOf (exc.InnerException) Is System.ComponentModel.Win32Exception AndAlso _
                    CType(exc.InnerException, System.ComponentModel.Win32Exception).NativeErrorCode = &H420) Then
                MsgBox(exc.Message, MsgBoxStyle.Critical)
            End If
        End Try
    End Sub
End Class
