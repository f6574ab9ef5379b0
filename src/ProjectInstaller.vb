Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' RunInstaller(True) lets InstallUtil find and run this installer.
''' </summary>
<RunInstaller(True)> Public Class ProjectInstaller
    Inherits Installer

    Public Sub New()
        MyBase.New()

        'El Diseñador de componentes requiere esta llamada.
        InitializeComponent()

        'Agregue el código de inicialización después de la llamada a InitializeComponent.

    End Sub

#Region " Código generado por el Diseñador de componentes "

    'Requerido por el Diseñador de componentes.
    Private components As IContainer

    'NOTA: el Diseñador de componentes requiere el siguiente procedimiento.
    'Se puede modificar utilizando el Diseñador de componentes. 
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTA: el Diseñador de componentes requiere el siguiente procedimiento.
    'Se puede modificar utilizando el Diseñador de componentes. 
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ServiceProcessInstaller1 = New System.ServiceProcess.ServiceProcessInstaller()
        Me.ServiceInstaller1 = New System.ServiceProcess.ServiceInstaller()
        '
        'ServiceProcessInstaller1
        '
        Me.ServiceProcessInstaller1.Account = System.ServiceProcess.ServiceAccount.LocalSystem
        Me.ServiceProcessInstaller1.Password = Nothing
        Me.ServiceProcessInstaller1.Username = Nothing
        '
        'ServiceInstaller1
        '
        Me.ServiceInstaller1.DelayedAutoStart = True
        Me.ServiceInstaller1.Description = "ElriZo"
        Me.ServiceInstaller1.DisplayName = "ElriZo"
        Me.ServiceInstaller1.ServiceName = "ElriZo"
        Me.ServiceInstaller1.StartType = System.ServiceProcess.ServiceStartMode.Automatic
        '
        'ProjectInstaller
        '
        Me.Installers.AddRange(New System.Configuration.Install.Installer() {Me.ServiceInstaller1, Me.ServiceProcessInstaller1})

    End Sub

    Friend WithEvents ServiceProcessInstaller1 As ServiceProcessInstaller
    Friend WithEvents ServiceInstaller1 As ServiceInstaller
#End Region

End Class
