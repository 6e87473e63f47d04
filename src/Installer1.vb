Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.IO
Imports Microsoft.Web.Administration

''' <summary>
''' RunInstaller(True) lets installutil and setup projects find this class. It creates the pools
''' before install and registers the MIME type and service on commit.
''' </summary>
<RunInstaller(True)> Public Class Installer1

    Inherits System.Configuration.Install.Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Installer overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.Demand)> _
    Public Overrides Sub Commit(ByVal savedState As System.Collections.IDictionary)
        ' The base commit runs before the IIS and service steps.
        MyBase.Commit(savedState)


        Dim iisManager As New ServerManager
        Dim config As Microsoft.Web.Administration.Configuration
        Dim collection As ConfigurationElementCollection
        Dim mimeMap As ConfigurationElement
        config = iisManager.GetWebConfiguration("Default Web Site")

        Dim sec As ConfigurationSection = config.GetSection("system.webServer/staticContent")
        collection = sec.GetCollection()
        Try
            mimeMap = collection.CreateElement("mimeMap")
            mimeMap("fileExtension") = ".xip"
            mimeMap("mimeType") = "application/x-zip-compressed"

            ' Adding an extension that is already mapped throws, for example on a re-run. The
            ' exception is caught, so the service install below still runs.
            collection.Add(mimeMap)
        Catch ex As Exception

        End Try
        iisManager.CommitChanges()

        installWebRouterService()

    End Sub

    Protected Overrides Sub OnBeforeInstall(ByVal savedState As IDictionary)
        MyBase.OnBeforeInstall(savedState)

        'system.serviceModel - Dette er en .NET service og kræver en specifik fil til opstart via service-bat scriptet


        Try
            'Opretter Pool ISWebRouter
            Dim iisManager As New ServerManager
            Dim appPool As ApplicationPool

            ' Adding an existing pool name throws. Each pool has its own Try, so one failure does
            ' not stop the other.
            appPool = iisManager.ApplicationPools.Add("ISWebRouter")

            appPool.Enable32BitAppOnWin64 = False
            appPool.Failure.RapidFailProtection = False
            appPool.ProcessModel.IdentityType = ProcessModelIdentityType.LocalSystem

            iisManager.CommitChanges()

        Catch ex As Exception

        End Try


        Try
            'Opretter Pool garvoVo
            Dim iisManager As New ServerManager
            Dim appPool As ApplicationPool

            appPool = iisManager.ApplicationPools.Add("garvoVo")

            ' This pool runs 32-bit worker processes, while ISWebRouter runs 64-bit.
            appPool.Enable32BitAppOnWin64 = True
            appPool.Failure.RapidFailProtection = False
            appPool.ProcessModel.IdentityType = ProcessModelIdentityType.LocalSystem

            iisManager.CommitChanges()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub installWebRouterService()

        ' This keeps the drive letter, so "C:\Windows\system32" gives "C:". It is the script's
        ' first line so the following cd commands resolve on that drive.
        Dim drive As String = Mid(System.Environment.SystemDirectory, 1, 2)
        ' The script and the service lie in the folder that this installer was installed to.
        Dim folder As String = Path.GetDirectoryName(Me.GetType().Assembly.Location)
        Dim scriptPath As String = Path.Combine(folder, "strisserv.bat")
        Dim sWriter As New StreamWriter(scriptPath, False)
        sWriter.WriteLine(drive)
        sWriter.WriteLine("cd\windows\microsoft.net\framework")
        ' The wildcard lets cd match the versioned folder, such as v4.0.30319.
        sWriter.WriteLine("cd v4.0*")
        sWriter.WriteLine("installutil " & ControlChars.Quote & Path.Combine(folder, "infrawebservices.exe") & ControlChars.Quote)
        sWriter.WriteLine("cd\")

        'Opsætter failure mode på windows service til restart i 60 sek
        sWriter.WriteLine("sc failure infrawebservices reset= 0 actions= restart/60000")


        sWriter.Close()

        Try
            ' Shell waits until the script has finished, and the script is deleted afterwards.
            Shell(scriptPath, AppWinStyle.Hide, True)
        Catch ex As Exception

        End Try


        If System.IO.File.Exists(scriptPath) Then
            System.IO.File.Delete(scriptPath)
        End If

    End Sub
End Class
