#Region "Imports"

Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.ObjectBuilder
Imports TALMEBEX.Infrastructure.Interface

#End Region 'Imports

Public Class ModuleInitializer
    Inherits Microsoft.Practices.CompositeUI.ModuleInit


#Region " Initialization "

    ' Private reference to the root work item.
    Private _rootWorkItem As WorkItem

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ModuleInitializer"/> class.
    ''' </summary>
    ''' <param name="rootWorkItem">The root work item.</param>
    <InjectionConstructor()> _
    Public Sub New( _
           <ServiceDependency()> ByVal rootWorkItem As WorkItem)
        ' Supplied by ObjectBuilder through the ServiceDependency on the injection constructor.
        _rootWorkItem = rootWorkItem
    End Sub

#End Region 'Initialization

#Region " Public Overrides "

    ''' <summary>
    ''' Load this instance.
    ''' </summary>
    Public Overrides Sub Load()
        ' Base loading runs before the module's own work item is created.
        MyBase.Load()
        ' Creates a child work item under the root, controlled by ModuleController, and runs the
        ' controller straight away, so the module's setup happens during Load.
        _rootWorkItem.WorkItems.AddNew(Of ControlledWorkItem(Of ModuleController))().Controller.Run()
    End Sub

#End Region 'Public Overrides

End Class
