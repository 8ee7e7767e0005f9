''' <summary>
''' Declares an empty class with no members, state or behavior.
''' </summary>
Public Class clRechte

End Class
