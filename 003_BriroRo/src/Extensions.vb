' Declares an empty module that holds no extension methods.
Imports System.Runtime.CompilerServices

Module Extensions

End Module
