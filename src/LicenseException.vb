' Internal exception that carries only a message, with no inner exception.
Imports System

Friend NotInheritable Class LicenseException
 Inherits Exception

 Friend Sub New(ByVal message As String)
  MyBase.New(message)
 End Sub
End Class
