' Stand-in for Office's command bars (Microsoft.Office.Core): the members that QuaviMex and the host part use.
Namespace Microsoft.Office.Core

    Public Enum MsoBarPosition
        msoBarTop = 1
    End Enum

    Public Enum MsoControlType
        msoControlButton = 1
    End Enum

    Public Enum MsoButtonStyle
        msoButtonIconAndCaption = 3
    End Enum

    Public Class CommandBars
        Inherits System.Collections.Generic.List(Of CommandBar)

        ''' <summary>
        ''' The bar of that name, or Nothing when there is none.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal Name As String) As CommandBar
            Get
                Return Find(Function(bar) bar.Name = Name)
            End Get
        End Property

        Public Overloads Function Add(ByVal Name As String, ByVal Position As MsoBarPosition, ByVal MenuBar As Boolean, ByVal Temporary As Boolean) As CommandBar
            Dim bar As New CommandBar(Name, Me)
            Add(bar)
            Return bar
        End Function
    End Class

    Public Class CommandBar
        Public ReadOnly Name As String
        Public ReadOnly Controls As New CommandBarControls
        Public Visible As Boolean
        Private ReadOnly Bars As CommandBars

        Friend Sub New(ByVal Name As String, ByVal Bars As CommandBars)
            Me.Name = Name
            Me.Bars = Bars
        End Sub

        Public Sub Delete()
            Bars.Remove(Me)
        End Sub
    End Class

    Public Class CommandBarControls
        Inherits System.Collections.Generic.List(Of CommandBarButton)

        Public Overloads Function Add(ByVal Type As MsoControlType, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarButton
            Dim button As New CommandBarButton
            Add(button)
            Return button
        End Function
    End Class

    Public Class CommandBarButton
        Public Caption As String
        Public Tag As String
        Public Style As MsoButtonStyle
        Public FaceId As Integer
        Public TooltipText As String
        Public BeginGroup As Boolean
        Public Visible As Boolean

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        ''' <summary>
        ''' Raises Click, as a press of the button does.
        ''' </summary>
        Public Sub Execute()
            RaiseEvent Click(Me, False)
        End Sub
    End Class

End Namespace
