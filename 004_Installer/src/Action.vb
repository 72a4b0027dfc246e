' Installs and removes an add-on. Install runs on an instance after the shared strDll has been
' set. It makes that folder current, optionally hands a new target to the native install library,
' and unpacks each embedded resource into the target tree through ExtractFile. Each extraction
' points the watcher at its destination folder, and Install then loops on the shared bFileCreated
' flag that the watcher handler sets. UnInstall finds the install folder through ReadPath and
' RegValue, deletes the executable, reports the removal to the native library and ends the
' process.
Imports Microsoft.Win32
Imports System.Windows.Forms

Class Action
    Public Sub New()
        Me.FileWatcher = New System.IO.FileSystemWatcher
    End Sub

    ''' <summary>
    ''' Install makes this the working directory, so it has to name an existing folder before
    ''' Install runs; otherwise that assignment throws and Install returns False.
    ''' </summary>
    Friend Shared strDll As String
    ''' <summary>
    ''' Shared, so one flag serves every instance: the watcher handler sets it and Install polls it.
    ''' </summary>
    Friend Shared bFileCreated As Boolean

    ''' <summary>
    ''' Install root that ExtractFile builds every destination path under.
    ''' </summary>
    Private strPath As String
    Private WithEvents FileWatcher As System.IO.FileSystemWatcher
    ''' <summary>
    ''' These native routines are bound at first call, which is why Install changes the working
    ''' directory before calling SetAddOnFolder.
    ''' </summary>
    Declare Function EndInstallEx Lib "AddOnInstallAPI.dll" (ByVal str As String, ByVal b As Boolean) As Integer
    Declare Function EndUninstall Lib "AddOnInstallAPI.dll" (ByVal str As String, ByVal b As Boolean) As Integer
    Declare Function SetAddOnFolder Lib "AddOnInstallAPI.dll" (ByVal strPath As String) As Integer
    Declare Function RestartNeeded Lib "AddOnInstallAPI.dll" () As Integer
    Declare Function B1Info Lib "AddOnInstallAPI.dll" (ByRef lpBuffer As String, ByVal length As Integer) As Integer

#Region "Events"
    ''' <summary>
    ''' Raised by ExtractFile after each file is moved into place, so a complete install raises it
    ''' 16 times.
    ''' </summary>
    Public Event FileFinished()
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Maps the enum to its base key, opens Key read-only and returns ValueName as a String. A
    ''' missing key or value leaves the result Nothing, which VB compares equal to "".
    ''' </summary>
    Public Shared Function RegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, Optional ByRef ErrInfo As String = "") As String
        Dim HiveKey As RegistryKey
        Dim ReturnValue As String

        Select Case Hive
            Case RegistryHive.ClassesRoot
                HiveKey = Registry.ClassesRoot
            Case RegistryHive.CurrentUser
                HiveKey = Registry.CurrentUser
            Case RegistryHive.LocalMachine
                HiveKey = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                HiveKey = Registry.PerformanceData
            Case RegistryHive.CurrentConfig
                HiveKey = Registry.CurrentConfig
            Case RegistryHive.DynData
                HiveKey = Registry.DynData
            Case RegistryHive.Users
                HiveKey = Registry.Users
        End Select

        Try
            Dim TmpKey As RegistryKey = HiveKey.OpenSubKey(Key)
            'return to function
            If Not TmpKey Is Nothing Then
                ' GetValue returns Object, and a value that cannot convert to String throws here
                ' and lands in the Catch.
                ReturnValue = TmpKey.GetValue(ValueName)
                TmpKey.Close()
            End If
        Catch ex As Exception
            ErrInfo = ex.Message
        Finally
            ' A caught exception has already filled ErrInfo, so only an empty result with no error
            ' gets this default text.
            If ErrInfo = "" And ReturnValue = "" Then
                ErrInfo = "No value found for requested registry key"
            End If
        End Try

        Return ReturnValue

    End Function


    ''' <summary>
    ''' Opens SubKeyName writable and creates it when absent before setting ValueName. Any
    ''' exception, such as lacking rights under LocalMachine, gives False instead of propagating.
    ''' </summary>
    Public Function WriteToRegistry(ByVal ParentKeyHive As RegistryHive, ByVal SubKeyName As String, ByVal ValueName As String, ByVal Value As Object) As Boolean
        Try
            Dim mHivekey As RegistryKey
            Select Case ParentKeyHive
                Case RegistryHive.ClassesRoot
                    mHivekey = Registry.ClassesRoot
                Case RegistryHive.CurrentUser
                    mHivekey = Registry.CurrentUser
                Case RegistryHive.LocalMachine
                    mHivekey = Registry.LocalMachine
                Case RegistryHive.PerformanceData
                    mHivekey = Registry.PerformanceData
                Case RegistryHive.CurrentConfig
                    mHivekey = Registry.CurrentConfig
                Case RegistryHive.DynData
                    mHivekey = Registry.DynData
                Case RegistryHive.Users
                    mHivekey = Registry.Users
            End Select

            Dim objSubKey As RegistryKey = mHivekey.OpenSubKey(SubKeyName, True)
            If objSubKey Is Nothing Then
                objSubKey = mHivekey.CreateSubKey(SubKeyName)
            End If
            objSubKey.SetValue(ValueName, Value)
            objSubKey.Close()

            WriteToRegistry = True


        Catch ex As Exception
            'error in writing to registry
            WriteToRegistry = False
        End Try

        Return WriteToRegistry

    End Function

    ''' <summary>
    ''' Reads the install folder from value HelloWorld under HKEY_LOCAL_MACHINE\SOFTWARE. An empty
    ''' result is shown to the user with its reason and still returned, so callers must test for "".
    ''' </summary>
    Public Shared Function ReadPath() As String

        Dim ErrInfo As String = ""
        Dim strValue = RegValue(RegistryHive.LocalMachine, "SOFTWARE", "HelloWorld", ErrInfo)

        If strValue = "" Then

            MessageBox.Show("This error occurred: " & ErrInfo)

        End If

        Return strValue
    End Function


    Public Shared Function UnInstall(ByRef ErrorMsg As String) As Boolean


        Dim mPath As String = ReadPath()

        ' An empty path skips removal entirely.
        If mPath <> "" Then
            Try

                ' Only the executable is deleted, and the other extracted files stay in place.
                If System.IO.File.Exists(mPath & "\ELVATIAAddOn.exe") Then
                    System.IO.File.Delete(mPath & "\ELVATIAAddOn.exe")

                    MessageBox.Show(mPath & "\ELVATIAAddOn.exe was deleted")


                    ' The native library is told about the uninstall only after a successful
                    ' delete.
                    EndUninstall("", True)

                Else

                    MessageBox.Show(mPath & "\ELVATIAAddOn.exe was not found")

                End If

            Catch

                MessageBox.Show(mPath & " - ERROR UNINSTALLING")

            End Try


        Else

            MessageBox.Show("Path not found")
        End If

        ' End right after this terminates the process, so the Boolean result and ErrorMsg never
        ' reach a caller.
        GC.Collect()
        End


    End Function
    ''' <summary>
    ''' Returns True once every file is extracted and the watcher has fired. Any exception,
    ''' including a wrapped ExtractFile error, skips the remaining files and returns False with its
    ''' message in ErrorMsg.
    ''' </summary>
    Public Function Install(ByVal Target As String, ByVal TargetChanged As Boolean, ByRef ErrorMsg As String) As Boolean
        Try
            ' The current directory has to be set first so the loader can find the native library
            ' in that folder when SetAddOnFolder is first called.
            Environment.CurrentDirectory = Action.strDll

            If TargetChanged = True Then
                ' Only a changed target is passed to the native library.
                SetAddOnFolder(Target)
            End If
            strPath = Target
            If System.IO.Directory.Exists(strPath) = False Then System.IO.Directory.CreateDirectory(strPath)

            ExtractFile("ELVATIAAddOn", "exe")
            ExtractFile("ELVATIA", "dll")
            ExtractFile("ELVATIAAddOn.vshost.exe", "manifest")
            ExtractFile("Interop.SAPbobsCOM", "dll")
            ExtractFile("Interop.SAPbouiCOM", "dll")
            ExtractFile("SBOAddOn", "dll")
            ExtractFile("SBOBDIBusinessLogic", "dll")

            ' The third argument is a subfolder under the target, which ExtractFile creates when
            ' missing.
            ExtractFile("ELVATIAEntityInfoFrom", "xml", "Resources\Forms")
            ExtractFile("frmELVATIASettings", "xml", "Resources\Forms")
            ExtractFile("frmELVATIACardsReport", "xml", "Resources\Forms")
            ExtractFile("frmELVATIACardsReportSettings", "xml", "Resources\Forms")

            ExtractFile("arrow_down", "jpg", "Resources\Images")
            ExtractFile("GradeRuler", "gif", "Resources\Images")
            ExtractFile("logo", "jpg", "Resources\Images")
            ExtractFile("sargel_dirug", "jpg", "Resources\Images")
            ExtractFile("small_logo", "jpg", "Resources\Images")

            ' Waits until the watcher has seen a rename, created or changed file. The flag is shared,
            ' set by the first such event and never reset here, so later installs in the same process do not wait.
            While bFileCreated = False
                Application.DoEvents()
            End While

            Install = True

        Catch ex As Exception
            ErrorMsg = ex.Message
            Install = False
        End Try
    End Function
    ''' <summary>
    ''' Copies embedded resource Installer.name.ext to name.tmp in the target folder, then moves it
    ''' to name.ext. For example, logo, jpg and Resources\Images give resource Installer.logo.jpg,
    ''' written as &lt;target&gt;\Resources\Images\logo.tmp and then moved to logo.jpg. Any failure
    ''' is rethrown with the file name prepended.
    ''' </summary>
    Private Sub ExtractFile(ByVal name As String, ByVal ext As String, Optional ByVal location As String = "")
        Dim s As System.IO.Stream

        Dim f As System.IO.FileStream
        Try
            Dim p As String = strPath
            If location <> "" Then
                p = p & "\" & location
            End If
            If System.IO.Directory.Exists(p) = False Then
                System.IO.Directory.CreateDirectory(p)
            End If
            Dim destination As String = p & "\" & name & "." & ext

            Dim newName As String = p & "\" & name & ".tmp"

            ' The watcher follows the folder of the latest file, so only events there can set the
            ' flag.
            FileWatcher.Path = p
            FileWatcher.EnableRaisingEvents = True

            Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly

            ' A missing resource returns Nothing, and s.Length below then throws, which is
            ' reported as an extraction error.
            s = asm.GetManifestResourceStream("Installer." & name & "." & ext)

            ' A leftover temp file from an earlier run is removed before writing.
            If System.IO.File.Exists(newName) = True Then
                System.IO.File.Delete(newName)
            End If

            f = System.IO.File.Create(newName)

            Dim Data(s.Length) As Byte

            s.Read(Data, 0, s.Length)
            f.Write(Data, 0, s.Length)
            f.Close()

            ' File.Move fails when the target exists, so an older copy is deleted first.
            If System.IO.File.Exists(destination) = True Then
                System.IO.File.Delete(destination)
            End If

            ' Moving the .tmp file within the same folder counts as a rename for the watcher, which
            ' (like a created or changed file) sets bFileCreated. The destination only appears once it is fully
            ' written.
            System.IO.File.Move(newName, destination)

            s.Close()
            RaiseEvent FileFinished()
        Catch ex As Exception
            Throw New Exception("Error while extracting " & name & "." & ext & vbCrLf & ex.Message)
        Finally


            ' Closing again here covers paths that threw before the normal Close calls.
            If Not IsNothing(f) Then
                f.Close()

            End If
            If Not IsNothing(s) Then
                s.Close()
            End If
        End Try
    End Sub
#End Region


#Region " FileWatcher Event handler "

    ''' <summary>
    ''' The first rename, created or changed file ends the wait and stops further events.
    ''' </summary>
    Private Sub FileWatcher_Renamed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FileWatcher.Renamed, FileWatcher.Created, FileWatcher.Changed
        ' Mono's File.Move links and unlinks, so a rename is never seen there: a created file ends the wait too.
        bFileCreated = True
        ' ExtractFile turns events back on for each file, so this only pauses the watcher until
        ' the next extraction, while the flag stays set.
        Me.FileWatcher.EnableRaisingEvents = False
    End Sub

#End Region
End Class
