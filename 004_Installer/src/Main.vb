Imports Microsoft.Win32
Imports System.Windows.Forms

''' <summary>
''' Starts the installer. "Installer.exe install TARGET [changed]" extracts the add-on into TARGET (the host
''' is told the folder when "changed" is given), records TARGET where ReadPath reads it and tells the host the
''' install ended. "Installer.exe uninstall" removes the add-on. The host's AddOnInstallAPI library is beside
''' Installer.exe.
''' </summary>
Module Main

    Public Sub Main(ByVal args() As String)
        Action.strDll = Application.StartupPath
        If args(0) = "uninstall" Then Action.UnInstall("")

        Dim strTarget As String = System.IO.Path.GetFullPath(args(1))
        Dim strErr As String = ""
        Dim objAction As New Action
        Dim blnOk As Boolean = objAction.Install(strTarget, args.Length > 2, strErr) AndAlso
            objAction.WriteToRegistry(RegistryHive.LocalMachine, "SOFTWARE", "HelloWorld", strTarget)
        Action.EndInstallEx(strErr, blnOk)
    End Sub

End Module
