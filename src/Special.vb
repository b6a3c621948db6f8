' Rebuilds a graphics viewer control around a fresh element reference from the adapter. The two
' overloads differ only in the interface the reference is cast to. Each disposes the caller's
' existing control, then returns the new control and the cast reference through ByRef parameters,
' passing the caller's message handler and no menu-item source.
Imports ABB.xA.ProcessGraphics.Adapter.Implementation
Imports Abb.XA.ProcessGraphics.SystemAccess
Imports Abb.XA.ProcessGraphics.Types
Imports AfwDynamicGraphics

Public Class Special

    Public Sub New()
    End Sub

    Public Sub GetGraphicsViewerControl(ByVal systemAccess As SystemAccessAdapter, ByRef graphicsViewerControl As GraphicsViewerControl, ByRef elementReference As IElementInstanceReference, ByVal displayMessage As DisplayMessage)
        Dim b As Object = systemAccess.CreateElementReference()
        If graphicsViewerControl IsNot Nothing Then
            ' The old control is disposed before its variable is overwritten below.
            graphicsViewerControl.Dispose()
        End If
        ' TryCast gives Nothing when the created object lacks this interface, and that Nothing
        ' reaches the constructor.
        elementReference = TryCast(b, IElementInstanceReference)
        graphicsViewerControl = New GraphicsViewerControl(CType(systemAccess, ISystemAccess), elementReference, CType(Nothing, GetMenuItems), displayMessage)
        b = Nothing
    End Sub

    Public Sub GetGraphicsViewerControl(ByVal systemAccessAdapter As SystemAccessAdapter, ByRef graphicsViewerControl As GraphicsViewerControl, ByRef elementID As IGenericElementId, ByVal displayMessage As DisplayMessage)
        Dim b As Object = systemAccessAdapter.CreateElementReference()
        If graphicsViewerControl IsNot Nothing Then
            graphicsViewerControl.Dispose()
        End If
        ' Same cast, here to IGenericElementId.
        elementID = TryCast(b, IGenericElementId)
        graphicsViewerControl = New GraphicsViewerControl(CType(systemAccessAdapter, ISystemAccess), elementID, CType(Nothing, GetMenuItems), displayMessage)
        b = Nothing
    End Sub

End Class
