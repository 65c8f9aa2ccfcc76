Imports System.Data.Common

Namespace clsREGMF

    ''' <summary>Register master REGMF: the program only connects it.</summary>
    Public Class mclsREGMF

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

    End Class

End Namespace
