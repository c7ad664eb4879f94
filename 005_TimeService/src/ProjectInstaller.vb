Imports System.ComponentModel
Imports System.Configuration.Install

Namespace TimeService
  ''' <summary>
  ''' RunInstaller(True) lets the installer tool find this class. ServiceName must match the one set
  ''' in TimeService. LocalSystem gives the rights needed to create the event source and set the
  ''' clock.
  ''' </summary>
  <RunInstaller(True)> Public Class ProjectInstaller
    Inherits System.Configuration.Install.Installer

#Region " Component Designer generated code "

    Public Sub New()
      MyBase.New()

      'This call is required by the Component Designer.
      InitializeComponent()

    End Sub

    'Installer overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
        If Not (components Is Nothing) Then
          components.Dispose()
        End If
      End If
      MyBase.Dispose(disposing)
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents ServiceInstaller1 As System.ServiceProcess.ServiceInstaller
    Friend WithEvents ServiceProcessInstaller1 As System.ServiceProcess.ServiceProcessInstaller

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller
      Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller
      '
      'ServiceProcessInstaller1
      '
      Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
      Me.ServiceProcessInstaller1.Password = Nothing
      Me.ServiceProcessInstaller1.Username = Nothing
      '
      'ServiceInstaller1
      '
      Me.ServiceInstaller1.DisplayName = "Time Service"
      Me.ServiceInstaller1.ServiceName = "TimeService"
      Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
      '
      'ProjectInstaller
      '
      Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceProcessInstaller1, Me.ServiceInstaller1})

    End Sub

#End Region

  End Class
End Namespace
