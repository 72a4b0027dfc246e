Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' Install and uninstall: Installer.exe in a child process (UnInstall ends it) with Mono's polling file watcher, its
''' registry in a temporary folder, its message boxes answered by xdotool; the host is the stand-in library,
''' whose log is beside it.
''' </summary>
Public Class InstallerTests
    Implements IDisposable

    Private ReadOnly strBin As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly strLog As String = Path.Combine(strBin, "AddOnInstallAPI.log")
    Private ReadOnly strTemp As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly strTarget As String = Path.Combine(strTemp, "AddOn")

    ''' <summary>
    ''' Runs the installer and returns what the host was told.
    ''' </summary>
    Private Function Run(ByVal strArgs As String, ByVal strRegistry As String) As String
        If File.Exists(strLog) Then File.Delete(strLog)
        Dim objInfo As New ProcessStartInfo("xvfb-run", "-a sh -c 'mono Installer.exe " & strArgs &
            " & p=$!; while kill -0 $p 2>/dev/null; do sleep 0.5; xdotool key Return; done'")
        objInfo.UseShellExecute = False
        objInfo.WorkingDirectory = strBin
        objInfo.EnvironmentVariables("MONO_IOMAP") = "all"
        objInfo.EnvironmentVariables("MONO_MANAGED_WATCHER") = "1"
        objInfo.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(strTemp, strRegistry)
        Assert.True(Process.Start(objInfo).WaitForExit(60000))
        Return If(File.Exists(strLog), File.ReadAllText(strLog), "")
    End Function

    <Fact>
    Public Sub InstallExtractsEveryFileAndRecordsTheFolder()
        Assert.Equal("SetAddOnFolder """ & strTarget & """" & vbLf & "EndInstallEx """" 1" & vbLf, Run("install " & strTarget & " changed", "reg"))
        Dim objInstaller = Reflection.Assembly.LoadFrom(Path.Combine(strBin, "Installer.exe"))
        Dim strNames = objInstaller.GetManifestResourceNames()
        Assert.Equal(16, strNames.Length)
        Assert.Equal(16, Directory.GetFiles(strTarget, "*", SearchOption.AllDirectories).Length)
        For Each strName In strNames
            Dim objStream As New MemoryStream
            objInstaller.GetManifestResourceStream(strName).CopyTo(objStream)
            Dim strFile = Directory.GetFiles(strTarget, strName.Substring(10), SearchOption.AllDirectories).Single()
            Assert.Equal(objStream.ToArray(), File.ReadAllBytes(strFile))
        Next
        Assert.Contains(">" & strTarget & "<", File.ReadAllText(Path.Combine(strTemp, "reg", "LocalMachine", "software", "values.xml")))
    End Sub

    <Fact>
    Public Sub UninstallDeletesTheExeAndTellsTheHost()
        Run("install " & strTarget, "reg")
        Assert.Equal("EndUninstall """" 1" & vbLf, Run("uninstall", "reg"))
        Assert.False(File.Exists(Path.Combine(strTarget, "ELVATIAAddOn.exe")))
        ' Nothing recorded: the host is not told.
        Assert.Equal("", Run("uninstall", "empty"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(strTemp) Then Directory.Delete(strTemp, True)
    End Sub

End Class
