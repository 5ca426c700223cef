' Stand-in for Word, Excel and PowerPoint (Microsoft.Office.Interop): an application with its command bars and
' one open document, and the members that QuaviMex and the host part use.
Namespace OfficeHost

    ''' <summary>
    ''' What the stand-in Word, Excel and PowerPoint share.
    ''' </summary>
    Public MustInherit Class HostApplication
        Public ReadOnly Property CommandBars As New Microsoft.Office.Core.CommandBars
        Protected Document As HostDocument

        Public Sub Open(ByVal Document As HostDocument)
            Me.Document = Document
        End Sub

        ''' <summary>
        ''' Raises the application's close event.
        ''' </summary>
        Public MustOverride Sub Close()
    End Class

    ''' <summary>
    ''' A document on a file. The stand-in holds no unsaved changes, so Save has nothing to write.
    ''' </summary>
    Public Class HostDocument
        Public FullName As String

        Public ReadOnly Property Name As String
            Get
                Return System.IO.Path.GetFileName(FullName)
            End Get
        End Property

        Public Sub Save()
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Interop.Word

    Public Class Application
        Inherits OfficeHost.HostApplication

        Public Event Quit()

        Public ReadOnly Property ActiveDocument As Document
            Get
                Return Document
            End Get
        End Property

        Public Overrides Sub Close()
            RaiseEvent Quit()
        End Sub
    End Class

    Public Class Document
        Inherits OfficeHost.HostDocument
    End Class

End Namespace

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        Inherits OfficeHost.HostApplication

        Public Event WorkbookBeforeClose(ByVal Wb As Workbook, ByRef Cancel As Boolean)

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Document
            End Get
        End Property

        Public Overrides Sub Close()
            RaiseEvent WorkbookBeforeClose(ActiveWorkbook, False)
        End Sub
    End Class

    Public Class Workbook
        Inherits OfficeHost.HostDocument
    End Class

End Namespace

Namespace Microsoft.Office.Interop.PowerPoint

    Public Class Application
        Inherits OfficeHost.HostApplication

        Public Event PresentationClose(ByVal Pres As Presentation)

        Public ReadOnly Property ActivePresentation As Presentation
            Get
                Return Document
            End Get
        End Property

        Public Overrides Sub Close()
            RaiseEvent PresentationClose(ActivePresentation)
        End Sub
    End Class

    Public Class Presentation
        Inherits OfficeHost.HostDocument
    End Class

End Namespace
