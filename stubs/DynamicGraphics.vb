' Stand-in for the host control system's dynamic graphics library. GraphicsViewerControl stands in
' for the renderer: a blank placeholder that shows the background its host sets.
Namespace AfwDynamicGraphics

    ''' <summary>
    ''' The host session that an object manager opens and a viewer draws in.
    ''' </summary>
    Public Class Context
    End Class

    Public Enum DisplayMessageType
        Information
        Warning
        [Error]
    End Enum

    Public Delegate Sub DisplayMessage(messageType As DisplayMessageType, message As String, messageId As String, messageIsExternal As Boolean, messageContainsHtml As Boolean)

    Public Delegate Function GetMenuItems() As IList

    Public Interface IViewPanelHost
        Function ToScreenCoordinates(p As Point) As Point
        Function IsActiveForm() As Boolean
        Function IsIconic() As Boolean
        Function IsVisible() As Boolean
    End Interface

    Public Class GraphicsViewerControl
        Inherits UserControl
        Implements IDisposable

        Public ReadOnly Property Context As Context

        Public Sub New(systemAccess As ISystemAccess, elementReference As IElementInstanceReference, menuItems As GetMenuItems, displayMessage As DisplayMessage)
            Context = DirectCast(systemAccess, SystemAccessAdapter).Context
        End Sub

        Public Sub New(systemAccess As ISystemAccess, elementId As IGenericElementId, menuItems As GetMenuItems, displayMessage As DisplayMessage)
            Context = DirectCast(systemAccess, SystemAccessAdapter).Context
        End Sub

        Public Sub ActionTopOfTabs()
        End Sub

        Public Sub SetHost(host As IViewPanelHost)
        End Sub

        Public Sub Resize(size As Size)
            Width = size.Width
            Height = size.Height
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
