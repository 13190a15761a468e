' Declares the CConsole class, which has no members of its own.
Imports Microsoft.Win32.SafeHandles
Public Class CConsole
End Class
