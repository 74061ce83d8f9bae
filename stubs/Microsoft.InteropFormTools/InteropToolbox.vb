' Stand-in for the Interop Forms Toolkit's Microsoft.InteropFormTools library, which no package
' registry serves: only the InteropToolbox class that DrateVo's My.InteropToolbox creates.
Namespace Microsoft.InteropFormTools
    Public Class InteropToolbox
    End Class
End Namespace
