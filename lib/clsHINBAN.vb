Imports System.Data.Common

Namespace clsHINBAN

    ''' <summary>Item-number master HINBAN: the name of a maker's item number.</summary>
    Public Class mclsHINBAN

        ''' <summary>The program's session, used for logging.</summary>
        Public mobjcommDB As clsCommDB.mclsCommDB
        ''' <summary>Key of Fnc品番_Check: company, maker, item number.</summary>
        Public mintKAISYA As Integer
        Public mintMAKER As Integer
        Public mstrHINBAN As String = ""
        ''' <summary>Name found by Fnc品番_Check ("" when none).</summary>
        Public mstrHINBAN_NM As String = ""

        Private mobjConn As DbConnection

        ''' <summary>Shares the program's open connection.</summary>
        Public Sub SetCommConnection(ByVal objConn As DbConnection)
            mobjConn = objConn
        End Sub

        ''' <summary>True when item number mstrHINBAN of maker mintMAKER exists; sets mstrHINBAN_NM.</summary>
        Public Function Fnc品番_Check() As Boolean
            Return fncLookupName(mstrHINBAN_NM, mobjConn, mobjcommDB, "clsHINBAN", "SELECT HINBAN_NM AS NM FROM HINBAN WHERE KAISYA = @p0 AND MAKER = @p1 AND HINBAN = @p2", mintKAISYA, mintMAKER, mstrHINBAN)
        End Function

    End Class

End Namespace
