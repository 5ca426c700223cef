' Connects a COM add-in to Word, Excel or PowerPoint through IDTExtensibility2. On connection it
' adds the folders where the add-in's files are found to the process PATH. It then casts the host
' object to whichever of the three application types it is and builds a temporary top command bar
' named "QuaviMex" holding a Save to Case button and an About button. Clicks reach the handlers
' through the WithEvents fields. Save to Case forwards to a KHCaseDocs.CaseDoc that was handed the
' same typed host reference, and About opens a modal dialog. On disconnection the bar is deleted
' by name from the same host's command bars.
Imports Extensibility
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Microsoft.Office.Interop.PowerPoint
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.CompilerServices
Imports KHCaseDocs

''' <summary>
''' The Guid and ProgId are the add-in's COM identity, so changing either one means the add-in has
''' to be registered again under the new values.
''' </summary>
<Guid("EF18D619-335E-49A8-9CC3-6DD3BD7FABFE"), ProgId("QuaviMex.Connect")> _
Public Class Connect
    Implements Extensibility.IDTExtensibility2

    ''' <summary>
    ''' OnConnection sets these three by casting the host object, and a field stays Nothing when the
    ''' cast fails. Later code takes command bars from the last non-null field in the order Excel,
    ''' Word, PowerPoint.
    ''' </summary>
    Private WithEvents moWordApp As Microsoft.Office.Interop.Word.Application
    Private WithEvents moExcelApp As Microsoft.Office.Interop.Excel.Application
    Private WithEvents moPowerPointApp As Microsoft.Office.Interop.PowerPoint.Application
    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive Click from whichever button object is
    ''' currently stored here.
    ''' </summary>
    Private WithEvents btnSaveToCase As Microsoft.Office.Core.CommandBarButton
    Private WithEvents btnAbout As Microsoft.Office.Core.CommandBarButton
    ''' <summary>
    ''' Kept so that the About dialog can be given the host object.
    ''' </summary>
    Private applicationObject As Object
    Private addInInstance As Object

    ''' <summary>
    ''' This and the next two members are part of IDTExtensibility2 and are left empty; setup and
    ''' teardown happen in OnConnection and OnDisconnection.
    ''' </summary>
    Public Sub OnBeginShutdown(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnBeginShutdown

    End Sub

    Public Sub OnAddInsUpdate(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnAddInsUpdate

    End Sub

    Public Sub OnStartupComplete(ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnStartupComplete

    End Sub

    Public Sub OnDisconnection(ByVal RemoveMode As Extensibility.ext_DisconnectMode, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnDisconnection
        Dim cBars As Microsoft.Office.Core.CommandBars
        cBars = Nothing
        ' The three checks below use the same precedence as OnConnection, so the bar is looked up
        ' in the same host's CommandBars collection it was added to.
        If moExcelApp IsNot Nothing Then
            Try
                cBars = moExcelApp.CommandBars
            Catch ex As Exception
                cBars = Nothing
            End Try
        End If
        If moWordApp IsNot Nothing Then
            Try
                cBars = moWordApp.CommandBars
            Catch ex As Exception
                cBars = Nothing
            End Try
        End If
        If moPowerPointApp IsNot Nothing Then
            Try
                cBars = moPowerPointApp.CommandBars
            Catch ex As Exception
                cBars = Nothing
            End Try
        End If
        If cBars IsNot Nothing Then
            If cBars("QuaviMex") IsNot Nothing Then
                cBars("QuaviMex").Delete()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Order matters here: PATH is extended first, then the host is identified, then the UI is
    ''' built, and last the CaseDoc is given the host reference. If the host is none of the three
    ''' types, the method returns before touching PATH or the UI.
    ''' </summary>
    Public Sub OnConnection(ByVal application As Object, ByVal connectMode As Extensibility.ext_ConnectMode, ByVal addInInst As Object, ByRef custom As System.Array) Implements Extensibility.IDTExtensibility2.OnConnection
        SetAddinLocation()
        applicationObject = application
        addInInstance = addInInst
        Dim iDx As Integer
        Dim cBar As Microsoft.Office.Core.CommandBar
        Dim cBars As Microsoft.Office.Core.CommandBars
        Dim sDir As String
        Dim sPath As String
        moWordApp = Nothing
        Try
            moWordApp = TryCast(application, Microsoft.Office.Interop.Word.Application)
        Catch ex As Exception
            moWordApp = Nothing
        End Try
        moExcelApp = Nothing
        Try
            moExcelApp = TryCast(application, Microsoft.Office.Interop.Excel.Application)
        Catch ex As Exception
            moExcelApp = Nothing
        End Try
        moPowerPointApp = Nothing
        Try
            moPowerPointApp = TryCast(application, Microsoft.Office.Interop.PowerPoint.Application)
        Catch ex As Exception
            moPowerPointApp = Nothing
        End Try
        ' Each failed cast leaves its field as Nothing, so an unknown host ends here with no
        ' command bar and no CaseDoc setup.
        If moWordApp Is Nothing And moExcelApp Is Nothing And moPowerPointApp Is Nothing Then
            Exit Sub
        End If

        ' This takes the directory of the loaded assembly, e.g. "C:\X\Foo.dll" becomes "C:\X".
        sDir = System.Reflection.Assembly.GetExecutingAssembly().Location
        iDx = sDir.LastIndexOf("\")
        If iDx >= 0 Then
            sDir = sDir.Substring(0, iDx)
        End If
        sPath = System.Environment.GetEnvironmentVariable("PATH")
        ' The trailing ";" lets the last PATH entry match as well. With PATH "C:\A;C:\X" and sDir
        ' "C:\X", the search of "c:\a;c:\x;" for "c:\x;" succeeds and nothing changes. Otherwise
        ' the result is "C:\A;C:\B;C:\X", and the change applies only to this process.
        sPath += ";"
        If sPath.ToLower.IndexOf((sDir & ";").ToLower) < 0 Then
            sPath += sDir
            System.Environment.SetEnvironmentVariable("PATH", sPath, System.EnvironmentVariableTarget.Process)
        End If

        cBars = Nothing
        cBar = Nothing
        btnSaveToCase = Nothing
        btnAbout = Nothing

        ' No Else is used, so a later match overrides an earlier one and PowerPoint wins over
        ' Word, which wins over Excel.
        Try
            If moExcelApp IsNot Nothing Then
                cBars = moExcelApp.CommandBars
            End If
            If moWordApp IsNot Nothing Then
                cBars = moWordApp.CommandBars
            End If
            If moPowerPointApp IsNot Nothing Then
                cBars = moPowerPointApp.CommandBars
            End If
        Catch ex As Exception
            cBars = Nothing
        End Try
        If cBars Is Nothing Then
            MsgBox("can't set commandbars")
        End If
        If cBars IsNot Nothing Then
            Try
                ' The last argument marks the bar as temporary, so Office does not keep it between
                ' sessions. OnDisconnection still deletes it by the name "QuaviMex".
                cBar = cBars.Add("QuaviMex", MsoBarPosition.msoBarTop, False, True)
            Catch ex As Exception
                cBar = Nothing
            End Try
        End If
        If cBar Is Nothing Then
            MsgBox("can't set bar")
        End If
        If cBar IsNot Nothing Then
            Try
                ' The fifth argument marks the button as temporary, matching the temporary bar.
                btnSaveToCase = TryCast(cBar.Controls.Add(MsoControlType.msoControlButton, , , , True), CommandBarButton)
            Catch ex As Exception
                btnSaveToCase = Nothing
            End Try
        End If
        If btnSaveToCase Is Nothing Then
            MsgBox("can't set button")
        End If
        If btnSaveToCase IsNot Nothing Then
            Try
                With btnSaveToCase
                    .Caption = "Save to Case"
                    ' btnSaveToCase_Click compares against this exact Tag text, so the two strings
                    ' must stay identical.
                    .Tag = "Save To Case [WD]"
                    .Style = MsoButtonStyle.msoButtonIconAndCaption
                    .FaceId = 172
                    .TooltipText = "Save To Case"
                    .BeginGroup = True
                    .Visible = True
                End With
                cBar.Visible = True
            Catch ex As Exception

            End Try
        End If

        If cBar IsNot Nothing Then
            Try
                btnAbout = TryCast(cBar.Controls.Add(MsoControlType.msoControlButton, , , , True), CommandBarButton)
            Catch ex As Exception
                btnAbout = Nothing
            End Try
        End If
        If btnAbout Is Nothing Then
            MsgBox("can't set button")
        End If
        If btnAbout IsNot Nothing Then
            Try
                With btnAbout
                    .Caption = "About"
                    ' btnAbout_Click compares against this exact Tag text.
                    .Tag = "About Save To Case [WD]"
                    .Style = MsoButtonStyle.msoButtonIconAndCaption
                    .FaceId = 49
                    .TooltipText = "About Save To Case"
                    .BeginGroup = True
                    .Visible = True
                End With
                cBar.Visible = True
            Catch ex As Exception

            End Try
        End If

        ' moCaseDoc is created by its field initializer when Connect is constructed, so it is
        ' normally set by now. Only the field matching the host is assigned, and if an assignment
        ' throws, all three are cleared so CaseDoc is left with no host.
        If moCaseDoc IsNot Nothing Then
            Try
                If moExcelApp IsNot Nothing Then
                    moCaseDoc.moExcelApp = moExcelApp
                End If
                If moWordApp IsNot Nothing Then
                    moCaseDoc.moWordApp = moWordApp
                End If
                If moPowerPointApp IsNot Nothing Then
                    moCaseDoc.moPowerPointApp = moPowerPointApp
                End If
            Catch ex As Exception
                moCaseDoc.moExcelApp = Nothing
                moCaseDoc.moWordApp = Nothing
                moCaseDoc.moPowerPointApp = Nothing
            End Try
        End If

    End Sub

    Private Sub moExcelApp_WorkbookBeforeClose(ByVal Wb As Microsoft.Office.Interop.Excel.Workbook, ByRef Cancel As Boolean) Handles moExcelApp.WorkbookBeforeClose
    End Sub
    Private Sub moPowerPointApp_PresentationClose(ByVal Pres As Microsoft.Office.Interop.PowerPoint.Presentation) Handles moPowerPointApp.PresentationClose

    End Sub

    Private Sub moWordApp_Quit() Handles moWordApp.Quit

    End Sub

    ''' <summary>
    ''' Created together with the Connect instance, before OnConnection runs.
    ''' </summary>
    Public moCaseDoc As New KHCaseDocs.CaseDoc
    Private Sub btnSaveToCase_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnSaveToCase.Click
        Dim bErr As Boolean
        Dim iRslt As Integer

        ' bErr starts as True, so if the check itself throws, the handler still treats that as an
        ' error and exits.
        bErr = True
        Try
            bErr = moCaseDoc Is Nothing
        Catch ex As Exception
        End Try
        If bErr Then
            Exit Sub
        End If

        bErr = True
        Try
            ' Tag guard: only a button carrying the Tag set in OnConnection triggers a save.
            bErr = Ctrl.Tag <> "Save To Case [WD]"
        Catch ex As Exception
        End Try
        If bErr Then
            Exit Sub
        End If

        ' Zero means success; any other value is shown to the user as the result code.
        iRslt = moCaseDoc.SaveToCase()
        If iRslt <> 0 Then
            MsgBox("Error saving document to DocTopia. Save To Result: " & iRslt.ToString)
        End If
    End Sub

    Private Sub btnAbout_Click(ByVal Ctrl As Microsoft.Office.Core.CommandBarButton, ByRef CancelDefault As Boolean) Handles btnAbout.Click
        Dim bErr As Boolean
        Dim oAbout As fAbout

        bErr = True
        Try
            bErr = Ctrl.Tag <> "About Save To Case [WD]"
        Catch ex As Exception
        End Try
        If bErr Then
            Exit Sub
        End If

        ' ProductName and Version come from the add-in assembly's attributes. ShowDialog blocks
        ' until the form closes, and Dispose runs only after that.
        oAbout = New fAbout(applicationObject, My.Application.Info.ProductName, My.Application.Info.Version.ToString)
        oAbout.ShowDialog()
        oAbout.Dispose()
        oAbout = Nothing
    End Sub

    ''' <summary>
    ''' Chooses a folder to add to the process PATH. It tries, in order, the assembly's CodeBase
    ''' folder, the current directory and the x86 system folder, and stops at the first non-empty
    ''' one. Only if all three are empty does it search Excel's add-in registry entries for this
    ''' assembly's .vsto manifest.
    ''' </summary>
    Public Sub SetAddinLocation()
        Dim sName As String
        Dim sLocation As String
        Dim iStart As Integer
        Dim vROOTkey As Microsoft.Win32.RegistryKey
        Dim vSUBkey As Microsoft.Win32.RegistryKey
        Dim oUri As Uri
        Dim keyValue As Object
        Dim sManifest As String

        'try to use folder the assembly is in
        sLocation = ""
        sName = ""

        Try
            sName = System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
            If String.IsNullOrEmpty(sName) Then
                sName = ""
            End If
            If sName.IndexOf(",") >= 0 Then
                sName = sName.Substring(0, sName.IndexOf(","))
            End If
            oUri = New Uri(System.Reflection.Assembly.GetExecutingAssembly.CodeBase)
            sLocation = oUri.LocalPath
            iStart = sLocation.LastIndexOf("\")
            If iStart >= 0 Then
                sLocation = sLocation.Substring(0, iStart)
            End If
        Catch ex As Exception
        End Try

        'try current application path 
        If sLocation = "" Then
            Try
                sLocation = System.IO.Directory.GetCurrentDirectory
            Catch ex As Exception
            End Try
        End If

        ' try the x86 system folder
        If sLocation = "" Then
            Try
                sLocation = System.Environment.GetFolderPath(System.Environment.SpecialFolder.SystemX86)
            Catch ex As Exception
                sLocation = ""
            End Try
        End If

        ' if we find a location, try envs
        If sLocation <> "" Then
            ' Exit Sub here means the registry search runs only when all three earlier sources
            ' gave an empty string.
            AddPathToEnvPath(sLocation)
            Exit Sub
        End If

        ' try to read from the registry
        Dim keyList() As String
        Dim kName As String
        vROOTkey = Nothing
        ' The walk goes HKCU\Software\Microsoft\Office\Excel\Addins one level at a time. Every
        ' give-up branch passes sLocation, which is empty at this point, so AddPathToEnvPath
        ' returns without changing PATH.
        Try
            vROOTkey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            ' give up
            AddPathToEnvPath(sLocation)
            Exit Sub
        End Try
        If vROOTkey Is Nothing Then
            ' give up
            AddPathToEnvPath(sLocation)
            Exit Sub
        End If
        Try
            vROOTkey = vROOTkey.OpenSubKey("Microsoft", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            'give up
            AddPathToEnvPath(sLocation)
            Exit Sub
        End Try
        If vROOTkey Is Nothing Then
            'give up
            AddPathToEnvPath(sLocation)
            Exit Sub
        End If
        Try
            vROOTkey = vROOTkey.OpenSubKey("Office", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            ' give up
            AddPathToEnvPath(sLocation)
            Exit Sub
        End Try
        If vROOTkey Is Nothing Then
            'give up
            AddPathToEnvPath(sLocation)
            Exit Sub
        End If
        Try
            vROOTkey = vROOTkey.OpenSubKey("Excel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            ' give up
            AddPathToEnvPath(sLocation)
            Exit Sub
        End Try
        If vROOTkey Is Nothing Then
            ' give up
            AddPathToEnvPath(sLocation)
            Exit Sub
        End If
        Try
            vROOTkey = vROOTkey.OpenSubKey("Addins", Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
            ' give up
            AddPathToEnvPath(sLocation)
            Exit Sub
        End Try
        If vROOTkey Is Nothing Then
            'give up
            AddPathToEnvPath(sLocation)
            Exit Sub
        End If
        ' An Addins key with no subkeys means there is nothing to search.
        If vROOTkey.GetSubKeyNames.Length = 0 Then
            'give up
            AddPathToEnvPath(sLocation)
            Exit Sub
        End If
        keyList = vROOTkey.GetSubKeyNames
        ' The loop does not stop at the first match, so every subkey whose manifest names this
        ' assembly adds its folder. AddPathToEnvPath skips duplicates.
        For Each kName In keyList
            vSUBkey = Nothing
            Try
                vSUBkey = vROOTkey.OpenSubKey(kName, Microsoft.Win32.RegistryKeyPermissionCheck.ReadSubTree)
            Catch ex As Exception
                'try next sub key
            End Try
            If Not vSUBkey Is Nothing Then
                keyValue = Nothing
                Try
                    ' A subkey without a "manifest" value gives Nothing and is skipped.
                    keyValue = vSUBkey.GetValue("manifest")
                Catch ex As Exception
                    ' key has no value, try next sub key
                End Try
                If Not keyValue Is Nothing Then
                    sManifest = ""
                    Try
                        sManifest = keyValue.ToString
                    Catch ex As Exception
                        'value did not convert to string, not our require value, try next sub key
                    End Try
                    If String.IsNullOrEmpty(sManifest) Then
                        sManifest = ""
                    End If
                    ' keyValue is a string
                    If sManifest.IndexOf(sName + ".vsto", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                        If sManifest.IndexOf("file:///", 0, StringComparison.CurrentCultureIgnoreCase) >= 0 Then
                            sManifest = sManifest.Substring(8).Replace("/", "\")
                        End If
                        sManifest = sManifest.Substring(0, sManifest.LastIndexOf("\"))
                        AddPathToEnvPath(sManifest)
                    Else
                        'next registry key
                        sManifest = ""
                    End If
                End If
            End If
        Next
        ' sLocation is still empty here, so this call leaves PATH unchanged.
        AddPathToEnvPath(sLocation)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Appends sPath to this process's PATH unless it is already listed, comparing
    ''' case-insensitively. An empty sPath and any exception are both ignored, so callers never see
    ''' a failure.
    ''' </summary>
    Private Sub AddPathToEnvPath(ByVal sPath As String)
        Try
            If sPath <> "" Then
                Dim sEnvPath As String
                sEnvPath = System.Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Process)
                sEnvPath += ";"
                ' The same trailing-";" test as in OnConnection, e.g. "C:\Addins" counts as
                ' present when PATH ends in ";c:\addins".
                If sEnvPath.ToLower.IndexOf((sPath + ";").ToLower) < 0 Then
                    sEnvPath += sPath
                    System.Environment.SetEnvironmentVariable("PATH", sEnvPath, System.EnvironmentVariableTarget.Process)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
