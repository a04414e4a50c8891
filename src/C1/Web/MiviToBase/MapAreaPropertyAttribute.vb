Namespace C1.Web.MiviToBase

    ''' <summary>
    ''' Marks the properties that built-in map areas show in the collection editor.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property)> _
    Friend Class MapAreaPropertyAttribute
        Inherits Attribute
    End Class

End Namespace
