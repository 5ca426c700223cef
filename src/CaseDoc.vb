Namespace Global.KHCaseDocs

    ''' <summary>
    ''' Files the active document of the host that Connect hands over into its case folder of the DocTopia
    ''' store, &lt;My Documents&gt;\DocTopia\&lt;case number&gt;\&lt;document name&gt;.
    ''' </summary>
    Public Class CaseDoc
        Public moWordApp As Microsoft.Office.Interop.Word.Application
        Public moExcelApp As Microsoft.Office.Interop.Excel.Application
        Public moPowerPointApp As Microsoft.Office.Interop.PowerPoint.Application

        ''' <summary>
        ''' Returns 0 when the document is filed, 1 when there is no host or no document open, 2 when no
        ''' case number is given and 3 when the document can't be saved or copied.
        ''' </summary>
        Public Function SaveToCase() As Integer
            Dim oDoc As Object
            Dim sCase As String
            Dim sDir As String

            oDoc = Nothing
            Try
                If moWordApp IsNot Nothing Then
                    oDoc = moWordApp.ActiveDocument
                End If
                If moExcelApp IsNot Nothing Then
                    oDoc = moExcelApp.ActiveWorkbook
                End If
                If moPowerPointApp IsNot Nothing Then
                    oDoc = moPowerPointApp.ActivePresentation
                End If
            Catch ex As Exception
                oDoc = Nothing
            End Try
            If oDoc Is Nothing Then
                Return 1
            End If

            sCase = InputBox("Case number", "Save to Case")
            If sCase = "" Then
                Return 2
            End If

            Try
                oDoc.Save()
                sDir = System.IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.MyDocuments), "DocTopia", sCase)
                System.IO.Directory.CreateDirectory(sDir)
                System.IO.File.Copy(oDoc.FullName, System.IO.Path.Combine(sDir, oDoc.Name), True)
            Catch ex As Exception
                Return 3
            End Try
            Return 0
        End Function
    End Class

End Namespace
