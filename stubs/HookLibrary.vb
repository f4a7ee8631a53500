' Stand-in for HookLibrary, the suite's keyboard hook library: src/ names only the KeyStroke type.
Namespace HookLibrary

    Public Class KeyStroke
    End Class

End Namespace
