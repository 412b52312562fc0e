' Stand-in for the outside ObjectBuilder library (dependency injection attributes), written from
' the module's callers. The injection itself is done by the CAB stand-in's builder (CompositeUI.vb).

Namespace Microsoft.Practices.ObjectBuilder

    ''' <summary>
    ''' Marks a property that the builder sets to a newly built object of the property's type.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)>
    Public NotInheritable Class CreateNewAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' Marks the constructor the builder uses; its parameters are resolved as services.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Constructor)>
    Public NotInheritable Class InjectionConstructorAttribute
        Inherits Attribute
    End Class

End Namespace
