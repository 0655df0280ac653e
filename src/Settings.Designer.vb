Option Strict On
Option Explicit On

Friend NotInheritable Class Settings
End Class
