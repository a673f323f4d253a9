Namespace Brarevia.NetListView

    ''' <summary>Marks a member whose name must be kept as it is.</summary>
    <AttributeUsage(AttributeTargets.All, Inherited:=False)> _
    Friend NotInheritable Class DoNotObfuscateAttribute
        Inherits Attribute
    End Class

End Namespace
