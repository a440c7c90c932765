' Stand-in for the Office core library (Microsoft.Office.Core): the command bars that an add-in
' puts its buttons on, and the ribbon's interfaces. The real assembly is not to be had here.
Imports System.Collections.Generic

Namespace Microsoft.Office.Core
    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id As String
    End Interface

    ''' <summary>The control that the host hands to a ribbon callback: the element's id.</summary>
    Public Class RibbonControl
        Implements IRibbonControl

        Private ReadOnly controlId As String

        Public Sub New(ByVal Id As String)
            controlId = Id
        End Sub

        Public ReadOnly Property Id As String Implements IRibbonControl.Id
            Get
                Return controlId
            End Get
        End Property
    End Class

    Public Enum MsoButtonStyle
        msoButtonIconAndCaption
    End Enum

    ''' <summary>An explorer's command bars; it has the Standard bar.</summary>
    Public Class CommandBars
        Private ReadOnly bars As New Dictionary(Of String, CommandBar)(StringComparer.OrdinalIgnoreCase) From {{"Standard", New CommandBar()}}

        ''' <summary>Fails for a name that no bar has, as Office does.</summary>
        Default Public ReadOnly Property Item(ByVal Index As Object) As CommandBar
            Get
                Return bars(CStr(Index))
            End Get
        End Property
    End Class

    Public Class CommandBar
        Public ReadOnly Property Controls As New CommandBarControls()
    End Class

    Public Class CommandBarControls
        Inherits ObjectModel.ReadOnlyCollection(Of CommandBarControl)

        Friend Sub New()
            MyBase.New(New List(Of CommandBarControl))
        End Sub

        ''' <summary>Adds a button at the end of the bar; every control lives only in memory.</summary>
        Public Function Add(Optional ByVal Type As Object = Nothing, Optional ByVal Id As Object = Nothing, Optional ByVal Parameter As Object = Nothing, Optional ByVal Before As Object = Nothing, Optional ByVal Temporary As Object = Nothing) As CommandBarControl
            Dim control As New CommandBarButton()
            Items.Add(control)
            Return control
        End Function
    End Class

    Public MustInherit Class CommandBarControl
        Public Property Caption As String = ""

        ''' <summary>Does what a click on the control does.</summary>
        Public MustOverride Sub Execute()
    End Class

    Public Class CommandBarButton
        Inherits CommandBarControl

        Public Event Click(ByVal Ctrl As CommandBarButton, ByRef CancelDefault As Boolean)

        Public Property Enabled As Boolean = True
        Public Property TooltipText As String = ""
        Public Property FaceId As Integer
        Public Property Style As MsoButtonStyle
        Public Property BeginGroup As Boolean
        Public Property Picture As stdole.IPictureDisp
        Public Property Mask As stdole.IPictureDisp

        Public Overrides Sub Execute()
            Dim cancelDefault As Boolean = False
            RaiseEvent Click(Me, cancelDefault)
        End Sub
    End Class
End Namespace
