' Stand-in for Office's host program: opens a document in the stand-in Word, Excel or PowerPoint, loads a COM
' add-in into it by its ProgId, shows the add-in's command bars as toolbars and unloads the add-in on close.
Imports Extensibility
Imports Microsoft.Office.Core

Namespace OfficeHost

    Public Module Host

        Public Sub Main(ByVal args() As String)
            ' Office is an unmanaged program: in an AppDomain of its own the add-in, as in Office, finds no
            ' managed entry assembly.
            Dim domain As AppDomain = AppDomain.CreateDomain("Office")
            domain.SetData("args", args)
            domain.DoCallBack(AddressOf Run)
        End Sub

        Private Sub Run()
            Dim args() As String = AppDomain.CurrentDomain.GetData("args")
            Dim app As HostApplication
            Dim doc As HostDocument
            Select Case If(args.Length = 3, args(0), "")
                Case "Word"
                    app = New Microsoft.Office.Interop.Word.Application
                    doc = New Microsoft.Office.Interop.Word.Document
                Case "Excel"
                    app = New Microsoft.Office.Interop.Excel.Application
                    doc = New Microsoft.Office.Interop.Excel.Workbook
                Case "PowerPoint"
                    app = New Microsoft.Office.Interop.PowerPoint.Application
                    doc = New Microsoft.Office.Interop.PowerPoint.Presentation
                Case Else
                    Console.WriteLine("usage: Office.exe <Word|Excel|PowerPoint> <ProgId> <document>")
                    Return
            End Select
            doc.FullName = System.IO.Path.GetFullPath(args(2))
            app.Open(doc)

            Dim addin As IDTExtensibility2 = CreateObject(args(1))
            addin.OnConnection(app, ext_ConnectMode.ext_cm_Startup, addin, Nothing)
            addin.OnStartupComplete(Nothing)

            Dim window As New Form With {.Text = doc.Name & " - " & args(0), .Width = 480}
            For Each bar As CommandBar In app.CommandBars
                If bar.Visible Then
                    Dim strip As New ToolStrip
                    For Each control As CommandBarButton In bar.Controls
                        If control.Visible Then
                            Dim button As ToolStripItem = strip.Items.Add(control.Caption)
                            button.ToolTipText = control.TooltipText
                            AddHandler button.Click, Sub() control.Execute()
                        End If
                    Next
                    window.Controls.Add(strip)
                End If
            Next
            Application.Run(window)

            app.Close()
            addin.OnBeginShutdown(Nothing)
            addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
        End Sub

    End Module

End Namespace
