Imports Extensibility
Imports Microsoft.Office.Interop

''' <summary>
''' The add-in's jobs, driven as the Office stand-in drives them: through IDTExtensibility2 and the buttons of
''' the "QuaviMex" command bar.
''' </summary>
Public Class ConnectTests

    <Theory>
    <InlineData(GetType(Word.Application))>
    <InlineData(GetType(Excel.Application))>
    <InlineData(GetType(PowerPoint.Application))>
    Public Sub LoadingAddsTheBarAndHandsTheHostToCaseDocAndUnloadingDeletesTheBar(ByVal appType As Type)
        Dim app As OfficeHost.HostApplication = Activator.CreateInstance(appType)
        Dim addin As Connect = Load(app)
        Dim caseDoc As KHCaseDocs.CaseDoc = addin.moCaseDoc

        Dim bar = app.CommandBars("QuaviMex")
        Assert.True(bar.Visible)
        Assert.Equal({"Save to Case", "About"}, bar.Controls.Where(Function(c) c.Visible).Select(Function(c) c.Caption))
        Assert.Equal({app}, New Object() {caseDoc.moWordApp, caseDoc.moExcelApp, caseDoc.moPowerPointApp}.Where(Function(o) o IsNot Nothing))

        CType(addin, IDTExtensibility2).OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, Nothing)
        Assert.Empty(app.CommandBars)
    End Sub

    <Fact>
    Public Sub AnotherHostOnlyGetsTheAddinsLocationOnThePath()
        Dim sPath As String = Environment.GetEnvironmentVariable("PATH")
        Dim addin As Connect
        Try
            Environment.SetEnvironmentVariable("PATH", "/usr/bin")
            addin = Load(New Object)
            Assert.Contains(IO.Path.GetDirectoryName(GetType(Connect).Assembly.Location), Environment.GetEnvironmentVariable("PATH"))
            Assert.Contains("/usr/bin", Environment.GetEnvironmentVariable("PATH"))
        Finally
            Environment.SetEnvironmentVariable("PATH", sPath)
        End Try
        Assert.Equal({Nothing, Nothing, Nothing}, New Object() {addin.moCaseDoc.moWordApp, addin.moCaseDoc.moExcelApp, addin.moCaseDoc.moPowerPointApp})
    End Sub

    <Fact>
    Public Sub SaveToCaseFilesTheDocumentIntoItsCaseFolder()
        Dim sStore As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "DocTopia")
        Dim bStore As Boolean = IO.Directory.Exists(sStore)
        Dim sCase As String = Guid.NewGuid.ToString("N")
        Dim sFile As String = IO.Path.GetTempFileName()
        Dim app As New Excel.Application
        IO.File.WriteAllText(sFile, "figures")
        app.Open(New Excel.Workbook With {.FullName = sFile})
        Load(app)
        Try
            Answer(Sub() app.CommandBars("QuaviMex").Controls(0).Execute(),
                   Sub(dialog)
                       dialog.Controls.OfType(Of TextBox).Single.Text = sCase
                       dialog.AcceptButton.PerformClick()
                   End Sub)
            Assert.Equal("figures", IO.File.ReadAllText(IO.Path.Combine(sStore, sCase, IO.Path.GetFileName(sFile))))
        Finally
            IO.File.Delete(sFile)
            IO.Directory.Delete(If(bStore, IO.Path.Combine(sStore, sCase), sStore), True)
        End Try
    End Sub

    <Fact>
    Public Sub SaveToCaseRefusesWithoutADocumentOrACaseNumberAndShowsTheResult()
        Dim app As New Word.Application
        Dim caseDoc As KHCaseDocs.CaseDoc = Load(app).moCaseDoc
        Dim iResult As Integer
        Dim titles As New List(Of String)

        Assert.Equal(1, caseDoc.SaveToCase())

        app.Open(New Word.Document With {.FullName = "letter.docx"})
        Answer(Sub() iResult = caseDoc.SaveToCase(), Sub(dialog) dialog.AcceptButton.PerformClick())
        Assert.Equal(2, iResult)

        Answer(Sub() app.CommandBars("QuaviMex").Controls(0).Execute(),
               Sub(dialog)
                   titles.Add(dialog.Text)
                   dialog.Close()
               End Sub)
        Assert.Equal({"Save to Case", "QuaviMex"}, titles)
    End Sub

    <Fact>
    Public Sub AboutShowsTheAddinsNameAndVersion()
        Dim app As New PowerPoint.Application
        Dim texts As New List(Of String)
        Load(app)
        Answer(Sub() app.CommandBars("QuaviMex").Controls(1).Execute(),
               Sub(dialog)
                   texts.Add(dialog.Text)
                   texts.AddRange(dialog.Controls.OfType(Of Label).Select(Function(label) label.Text))
                   dialog.AcceptButton.PerformClick()
               End Sub)
        Assert.Equal({"About QuaviMex", "QuaviMex", "Version " & GetType(Connect).Assembly.GetName.Version.ToString}, texts)
    End Sub

    ''' <summary>
    ''' Connects a new add-in to the host, as the Office stand-in does.
    ''' </summary>
    Private Shared Function Load(ByVal app As Object) As Connect
        Dim addin As IDTExtensibility2 = New Connect
        addin.OnConnection(app, ext_ConnectMode.ext_cm_Startup, addin, Nothing)
        Return addin
    End Function

    ''' <summary>
    ''' Runs what opens modal dialogs, and hands each dialog to answers once it is open.
    ''' </summary>
    Private Shared Sub Answer(ByVal opens As Action, ByVal answers As Action(Of Form))
        Dim answered As Form = Nothing
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim forms As FormCollection = Application.OpenForms
                                   If forms.Count > 0 AndAlso forms(forms.Count - 1) IsNot answered Then
                                       answered = forms(forms.Count - 1)
                                       answers(answered)
                                   End If
                               End Sub
        timer.Start()
        opens()
        timer.Dispose()
    End Sub

End Class
