Imports System.Data.Common

Namespace clsTRTZ

    ''' <summary>Layaway (TRTZ) slips: the program only connects it.</summary>
    Public Class ClsTRTZ

        ''' <summary>The program's session, for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

    End Class

End Namespace
