' Stands in for the engine's attributes that describe enums, properties and locations.
Namespace Sydadex.Common

    ''' <summary>A text read from a shared member of a literals type.</summary>
    <AttributeUsage(AttributeTargets.All)>
    Public Class Description : Inherits Attribute
        Public ReadOnly Property ResourceType As Type
        Public ReadOnly Property Key As String
        Public Sub New(resourceType As Type, key As String)
            Me.ResourceType = resourceType
            Me.Key = key
        End Sub
        Public ReadOnly Property Text As String
            Get
                Dim field = ResourceType.GetField(Key)
                Return CStr(If(field IsNot Nothing, field.GetValue(Nothing), ResourceType.GetProperty(Key)?.GetValue(Nothing)))
            End Get
        End Property
    End Class

    <AttributeUsage(AttributeTargets.All)>
    Public Class NonTranslatableDescriptionAttribute : Inherits Attribute
        Public ReadOnly Property Text As String
        Public Sub New(text As String)
            Me.Text = text
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Field)>
    Public Class ImageAttribute : Inherits Attribute
        Public ReadOnly Property Image As Object
        Public Sub New(image As Object)
            Me.Image = image
        End Sub
    End Class

    ''' <summary>The property is left out when the object is serialized.</summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Field)>
    Public Class NoSerializeAttribute : Inherits Attribute
    End Class

    ''' <summary>Marks a concrete type so that ConcreteTypeWithMark finds it (for example by its protocol).</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class MarkAttribute : Inherits Attribute
        Public ReadOnly Property Mark As Object
        Public Sub New(mark As Object)
            Me.Mark = mark
        End Sub
    End Class

    ''' <summary>The language code of a Languages member.</summary>
    <AttributeUsage(AttributeTargets.Field)>
    Public Class Code : Inherits Attribute
        Public ReadOnly Property Value As String
        Public Sub New(value As String)
            Me.Value = value
        End Sub
    End Class

End Namespace

Namespace Sydadex.Sql

    ''' <summary>The name by which the engine finds a view or table function.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public Class NameAttribute : Inherits Attribute
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    ''' <summary>The SDL name by which the engine finds a command, display, target or object.</summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Interface)>
    Public Class SDL : Inherits Attribute
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Interface)>
    Public Class Category : Inherits Attribute
        Public ReadOnly Property Name As String
        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

End Namespace
