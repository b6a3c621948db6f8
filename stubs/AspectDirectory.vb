' Stand-in for the host control system's aspect directory access: an object manager over the
' aspect directory in AspectDirectory.xml, which is copied beside the program.
Namespace Afw.AspectObjects.Engineering

    Public Class AfwAspectDirectoryBasedRepository
        Public Shared Function CreateObjectManager() As IAfwObjectManager
            Return New AfwObjectManager(AspectDirectoryFile.Load())
        End Function
    End Class

    Public Interface IAfwObjectManager
        Inherits IDisposable
        ReadOnly Property Context As Context
        Function GetAspect(objectId As String, aspectId As String) As IAfwAspect
    End Interface

    Public Interface IAfwAspect
        ReadOnly Property Id As String
    End Interface

    Public Class AfwAspectRef
        Public ReadOnly Property ObjectId As String
        Public ReadOnly Property AspectId As String

        Public Sub New(objectId As String, aspectId As String)
            Me.ObjectId = objectId
            Me.AspectId = aspectId
        End Sub
    End Class

    Friend Class AfwObjectManager
        Implements IAfwObjectManager

        Private directory As XElement

        Friend Sub New(directory As XElement)
            Me.directory = directory
        End Sub

        Public ReadOnly Property Context As New Context Implements IAfwObjectManager.Context

        Public Function GetAspect(objectId As String, aspectId As String) As IAfwAspect Implements IAfwObjectManager.GetAspect
            Return New AfwAspect(directory.<Object>.Single(Function(o) o.@Id = objectId).<Aspect>.Single(Function(a) a.@Id = aspectId))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            directory = Nothing
        End Sub
    End Class

    Friend Class AfwAspect
        Implements IAfwAspect

        Friend ReadOnly Element As XElement

        Friend Sub New(element As XElement)
            Me.Element = element
        End Sub

        Public ReadOnly Property Id As String Implements IAfwAspect.Id
            Get
                Return Element.@Id
            End Get
        End Property
    End Class

    Friend Module AspectDirectoryFile
        Friend Function Load() As XElement
            Return XElement.Load(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AspectDirectory.xml"))
        End Function
    End Module

End Namespace
