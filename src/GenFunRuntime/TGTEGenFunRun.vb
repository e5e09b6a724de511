Namespace GenFunRuntime

    ''' <summary>
    ''' The geometry engine's functions, as the commands call them. Each works through the
    ''' ArcObjects interfaces its caller hands it, never starts or stops an edit operation (the
    ''' caller does), adds what it changes to the IInvalidArea it gets, and traps its own errors to
    ''' return False.
    ''' </summary>
    Public Interface _TGTEGenFunRun
    End Interface

    ''' <summary>The engine as the commands hold it (MapSession.GenFunRunner); it keeps no state
    ''' between calls.</summary>
    Public Class TGTEGenFunRun
        Implements _TGTEGenFunRun
    End Class

    Public Class TGTEGenFunRunClass
        Inherits TGTEGenFunRun
    End Class

End Namespace
