' Stand-in for the host control system's process graphics libraries: system access, element
' references, and each aspect's graphic as AspectDirectory.xml describes it.
Namespace Abb.XA.ProcessGraphics.SystemAccess

    Public Interface ISystemAccess
    End Interface

    Public Enum OperationalMode
        OPERATIONSTS
    End Enum

End Namespace

Namespace Abb.XA.ProcessGraphics.Types

    Public Interface IElementInstanceReference
    End Interface

    Public Interface IGenericElementId
    End Interface

End Namespace

Namespace ABB.xA.ProcessGraphics.Adapter.Implementation

    Public Class SystemAccessAdapter
        Implements ISystemAccess, IDisposable

        Friend ReadOnly Context As Context
        Private ReadOnly aspectId As String

        Public Sub New(context As Context, aspectId As String, mode As OperationalMode, options As Object)
            Me.Context = context
            Me.aspectId = aspectId
        End Sub

        Public Function CreateElementReference() As Object
            Return New ElementReference(aspectId)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Friend Class ElementReference
        Implements IElementInstanceReference, IGenericElementId

        Friend ReadOnly AspectId As String

        Friend Sub New(aspectId As String)
            Me.AspectId = aspectId
        End Sub
    End Class

End Namespace

Namespace Abb.XA.ProcessGraphics.Design

    Public Class ElementStorage
        Implements IDisposable

        Public Sub New(objectManager As IAfwObjectManager)
        End Sub

        Public Function GetElement(aspect As IAfwAspect) As Element
            Return New Element(DirectCast(aspect, AfwAspect).Element.<Graphic>.Single())
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Element
        Public ReadOnly Property Width As Double
        Public ReadOnly Property Height As Double
        Public ReadOnly Property NumberOfViews As Integer
        Public Property CurrentView As Integer
        Public ReadOnly Property PresentationMode As String
        Public ReadOnly Property ObjectAware As Boolean
        Public ReadOnly Property ExpressionVariables As List(Of ExpressionVariable)
        Public ReadOnly Property GraphicItems As List(Of DynamicPropertiesItem)
        Private ReadOnly customViewSelection As Expression

        Friend Sub New(graphic As XElement)
            Width = CDbl(graphic.Attribute("Width"))
            Height = CDbl(graphic.Attribute("Height"))
            NumberOfViews = CInt(graphic.Attribute("Views"))
            PresentationMode = graphic.@PresentationMode
            ObjectAware = CBool(graphic.Attribute("ObjectAware"))
            customViewSelection = New Expression(graphic.@CustomView)
            ExpressionVariables = graphic.<Variable>.Select(Function(v) New ExpressionVariable(v.@Name, New Expression(v.@Expression))).ToList()
            GraphicItems = graphic.<Item>.Select(Function(i) New DynamicPropertiesItem(i)).ToList()
        End Sub

        Public Function GetCustomViewSelection() As Expression
            Return customViewSelection
        End Function
    End Class

    Public Class ExpressionVariable
        Public ReadOnly Property Name As String
        Public ReadOnly Property Expression As Expression

        Friend Sub New(name As String, expression As Expression)
            Me.Name = name
            Me.Expression = expression
        End Sub
    End Class

    Public Class DynamicPropertiesItem
        Public ReadOnly Property Name As String
        Public ReadOnly Property TypeName As String
        Public ReadOnly Property Properties As List(Of DynamicProperty)

        Friend Sub New(item As XElement)
            Name = item.@Name
            TypeName = item.@Type
            Properties = item.<Property>.Select(Function(p) New DynamicProperty(p.@Name, New Expression(p.@Value))).ToList()
        End Sub
    End Class

    Public Class DynamicProperty
        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Expression

        Friend Sub New(name As String, value As Expression)
            Me.Name = name
            Me.Value = value
        End Sub
    End Class

    ''' <summary>
    ''' An expression of the graphic; its presentation is its text, whatever the options.
    ''' </summary>
    Public Class Expression
        Private ReadOnly text As String

        Friend Sub New(text As String)
            Me.text = text
        End Sub

        Public Function GetPresentation(ParamArray options As Boolean()) As String
            Return text
        End Function
    End Class

End Namespace
