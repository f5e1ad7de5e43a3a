Namespace TTErrorHandler

''' <summary>
''' Off is 0, so an unset field of this type means Off.
''' </summary>
Public Enum ExceptionManagementMode
    Off = 0
    [On] = 1 ' Enclose reserved objects with [ ]
End Enum

End Namespace
