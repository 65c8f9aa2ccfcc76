Namespace clsKMFSUB

    ''' <summary>Customer sub master KMFSUB: the program only gives it the session.</summary>
    Public Class mclsKMFSUB

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB

    End Class

End Namespace
