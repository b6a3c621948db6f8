' Stand-in for the host control system's object automation library: the systems, aspect
' categories, aspects and objects of the aspect directory in AspectDirectory.xml, with only what
' Snapshot calls.
Namespace Afw.Interop.ABBObjectAutomationInterfaces

    Public Class ABBSystems
        Public ReadOnly Property DefaultSystem As ABBSystem

        Public Sub New()
            DefaultSystem = New ABBSystem(AspectDirectoryFile.Load())
        End Sub
    End Class

    Public Class ABBSystem
        Public ReadOnly Property AspectCategories As ABBAspectCategories

        Friend Sub New(directory As XElement)
            AspectCategories = New ABBAspectCategories(directory)
        End Sub
    End Class

    Public Class ABBAspectCategories
        Private ReadOnly directory As XElement

        Friend Sub New(directory As XElement)
            Me.directory = directory
        End Sub

        ''' <summary>
        ''' A category is known by the aspects that name it; an unknown name throws.
        ''' </summary>
        Public Function AspectCategory(name As String) As ABBAspectCategory
            Dim aspects As List(Of XElement) = directory.<Object>.<Aspect>.Where(Function(a) a.@Category = name).ToList()
            If aspects.Count = 0 Then
                Throw New ArgumentException("No aspect category named " & name)
            End If
            Return New ABBAspectCategory(name, aspects)
        End Function
    End Class

    Public Class ABBAspectCategory
        Public ReadOnly Property Name As String
        Private ReadOnly aspectElements As List(Of XElement)

        Friend Sub New(name As String, aspectElements As List(Of XElement))
            Me.Name = name
            Me.aspectElements = aspectElements
        End Sub

        Public ReadOnly Property Aspects As ABBAspects
            Get
                Return New ABBAspects(aspectElements.Select(Function(a) New ABBAspect(a, Me)).ToList())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Inherited aspects count only after IncludeInheritedAspects(True).
    ''' </summary>
    Public Class ABBAspects
        Private ReadOnly all As List(Of ABBAspect)
        Private includeInherited As Boolean

        Friend Sub New(all As List(Of ABBAspect))
            Me.all = all
        End Sub

        Public Sub IncludeInheritedAspects(include As Boolean)
            includeInherited = include
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Included().Count
            End Get
        End Property

        Public Function Aspect(index As Integer) As ABBAspect
            Return Included()(index)
        End Function

        Private Function Included() As List(Of ABBAspect)
            Return all.Where(Function(a) includeInherited OrElse Not a.Inherited).ToList()
        End Function
    End Class

    Public Class ABBAspect
        Public ReadOnly Property Name As String
        Public ReadOnly Property id As String
        Public ReadOnly Property ModificationTime As Date
        Public ReadOnly Property AspectCategory As ABBAspectCategory
        Public ReadOnly Property [Object] As ABBObject
        Friend ReadOnly Property Inherited As Boolean

        Friend Sub New(element As XElement, category As ABBAspectCategory)
            Name = element.@Name
            id = element.@Id
            ModificationTime = CDate(element.Attribute("Modified"))
            AspectCategory = category
            [Object] = New ABBObject(element.Parent)
            Inherited = element.@Inherited = "true"
        End Sub
    End Class

    Public Class ABBObject
        Public ReadOnly Property Name As String
        Public ReadOnly Property id As String

        Friend Sub New(element As XElement)
            Name = element.@Name
            id = element.@Id
        End Sub
    End Class

End Namespace
