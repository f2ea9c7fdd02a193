''' <summary>
''' Declares an empty class, visible only within its assembly, with no members or behavior.
''' </summary>
Friend Class Form1
End Class
