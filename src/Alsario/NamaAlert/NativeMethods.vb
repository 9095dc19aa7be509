' Declares NativeMethods as a non-inheritable Friend class with no members.
Namespace NamaAlert
    Friend NotInheritable Class NativeMethods

    End Class
End Namespace
