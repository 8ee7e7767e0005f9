' Stand-in for DevExpress (no registry here serves it): the markers that show a class and its
' constructor to the report designer's object binding. They carry no behaviour.
Namespace DevExpress.DataAccess.ObjectBinding
    Public NotInheritable Class HighlightedClassAttribute
        Inherits Attribute
    End Class

    Public NotInheritable Class HighlightedMemberAttribute
        Inherits Attribute
    End Class
End Namespace
