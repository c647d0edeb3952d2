''' <summary>
''' Declares a class with no fields, methods or other members of its own.
''' </summary>
Public Class ExtendedServiceInstaller

End Class
