' Records rows in the HANDY_HISTORY table from the public gudtData structure, which a caller fills
' (or resets with Clear) before calling Insert. The parameterless Insert runs only when
' gintHandyHisrtory equals 1. It asks GetMaxGyo for the highest GYO under the same five key fields
' and inserts with that plus one. SQL text is built by concatenation and run through dbWrite or
' dbRead, both on the connection of the clsCommDB.mclsCommDB given to the constructor, joining an
' optional transaction. Failures are caught, sent to that object's error log with the SQL, and
' turned into negative return codes.
Option Explicit On

Imports System.Data.Common
Imports MyLib

Public Class clsHandy_History
    ''' <summary>
    ''' Holds one history row: the key, the received file name, per-category integer counts, a
    ''' Result code, a memo and the audit fields; Insert reads all of it except udtKey.intGYO,
    ''' intSETDATE and intSETTIME.
    ''' </summary>
    Public Structure Data
        Public udtKey As Key
        Public strRECEIVE_FILE As String
        Public intHACYU As Integer
        Public intTANA As Integer
        Public intSIIRE As Integer
        Public intBAIHEN As Integer
        Public intHENPIN As Integer
        Public intIDO As Integer
        Public intURIAGE_M As Integer
        Public intURIAGE_D As Integer
        Public intMAESABA_M As Integer
        Public intMAESABA_D As Integer
        Public intETC As Integer
        Public intRESULT As Integer
        Public strMemo As String
        Public intSETDATE As Integer
        Public intSETTIME As Integer
        Public strPGMID As String

        ''' <summary>
        ''' Resets every field for reuse; strMemo becomes a single space rather than empty, and
        ''' intRESULT becomes Result.NON.
        ''' </summary>
        Public Sub Clear()
            udtKey.intKAISYA = 0
            udtKey.intTENPO = 0
            udtKey.intHT_NUM = 0
            udtKey.intRECEIVE_DATE = 0
            udtKey.intRECEIVE_TIME = 0
            udtKey.intGYO = 0
            strRECEIVE_FILE = ""
            intHACYU = 0
            intTANA = 0
            intSIIRE = 0
            intBAIHEN = 0
            intHENPIN = 0
            intIDO = 0
            intURIAGE_M = 0
            intURIAGE_D = 0
            intMAESABA_M = 0
            intMAESABA_D = 0
            intETC = 0
            intRESULT = Result.NON
            strMemo = " "
            intSETDATE = 0
            intSETTIME = 0
            strPGMID = ""
        End Sub
    End Structure
    ''' <summary>
    ''' Stored as its integer value in the RESULT column.
    ''' </summary>
    Public Enum Result
        NON = 0
        SUCCESS = 1
        FAILURE = 2
        FILE_ERR = 3
    End Enum
    ''' <summary>
    ''' The first five fields group history rows, and intGYO numbers rows within such a group, as
    ''' GetMaxGyo shows.
    ''' </summary>
    Public Structure Key
        Public intKAISYA As Integer
        Public intTENPO As Integer
        Public intHT_NUM As Integer
        Public intRECEIVE_DATE As Integer
        Public intRECEIVE_TIME As Integer
        Public intGYO As Integer
    End Structure

    ''' <summary>
    ''' Shared state read by Insert, so it must be filled before each call.
    ''' </summary>
    Public gudtData As Data

    Private mobjCommDB As clsCommDB.mclsCommDB

    Sub New(ByVal objCommDB As clsCommDB.mclsCommDB)
        mobjCommDB = objCommDB
    End Sub

    ''' <summary>
    ''' Returns 1 without touching the database when the flag is not 1; otherwise returns what the
    ''' numbered Insert returns. Example: if the group already has rows with GYO 1 to 3, the new row
    ''' gets 4; an empty group makes GetMaxGyo return 0, giving GYO 1. Passing the same transaction
    ''' to both calls lets the read see rows written earlier in that transaction.
    ''' </summary>
    Public Function Insert(Optional dbTransaction As DbTransaction = Nothing) As Integer
        Dim Ret As Integer = 1
        Dim NewNo As Integer
        If gintHandyHisrtory = 1 Then
            NewNo = GetMaxGyo(gudtData.udtKey, dbTransaction) + 1
            Ret = Me.Insert(NewNo, dbTransaction)
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' Writes one row using intGyo as GYO instead of udtKey.intGYO, and returns the affected row
    ''' count from dbWrite, or -2 when the command throws.
    ''' </summary>
    Public Function Insert(ByVal intGyo As Integer, Optional dbTransaction As DbTransaction = Nothing) As Integer
        Dim strSQL As New Text.StringBuilder
        Dim intRet As Integer

        intRet = -1

        Dim strMemo As String
        ' The memo is passed through Tool.GetByteSizeStr with 59, and a trailing space is appended
        ' before it is quoted.
        strMemo = Tool.GetByteSizeStr(gudtData.strMemo, 59) + " "

        strSQL.AppendLine(" insert into HANDY_HISTORY ( ")
        strSQL.AppendLine("  KAISYA ")
        strSQL.AppendLine(" ,TENPO  ")
        strSQL.AppendLine(" ,HT_NUM ")
        strSQL.AppendLine(" ,RECEIVE_DATE")
        strSQL.AppendLine(" ,RECEIVE_TIME")
        strSQL.AppendLine(" ,GYO      ")
        strSQL.AppendLine(" ,RECEIVE_FILE")
        strSQL.AppendLine(" ,HACYU    ")
        strSQL.AppendLine(" ,TANA     ")
        strSQL.AppendLine(" ,SIIRE    ")
        strSQL.AppendLine(" ,BAIHEN   ")
        strSQL.AppendLine(" ,HENPIN   ")
        strSQL.AppendLine(" ,IDO      ")
        strSQL.AppendLine(" ,URIAGE_M ")
        strSQL.AppendLine(" ,URIAGE_D ")
        strSQL.AppendLine(" ,MAESABA_M")
        strSQL.AppendLine(" ,MAESABA_D")
        strSQL.AppendLine(" ,ETC      ")
        strSQL.AppendLine(" ,RESULT   ")
        strSQL.AppendLine(" ,MEMO   ")
        strSQL.AppendLine(" ,SETDATE  ")
        strSQL.AppendLine(" ,SETTIME  ")
        strSQL.AppendLine(" ,PGMID     ")
        strSQL.AppendLine(" ) VALUES ( ")
        strSQL.AppendLine("  " & gudtData.udtKey.intKAISYA)
        strSQL.AppendLine(" ," & gudtData.udtKey.intTENPO)
        strSQL.AppendLine(" ," & gudtData.udtKey.intHT_NUM)
        strSQL.AppendLine(" ," & gudtData.udtKey.intRECEIVE_DATE)
        strSQL.AppendLine(" ," & gudtData.udtKey.intRECEIVE_TIME)
        strSQL.AppendLine(" ," & intGyo)
        ' Text values have each single quote doubled so they stay inside the SQL literal; numeric
        ' fields are concatenated as they are.
        strSQL.AppendLine(" ,'" & Replace(gudtData.strRECEIVE_FILE, "'", "''") & "'")
        strSQL.AppendLine(" ," & gudtData.intHACYU)
        strSQL.AppendLine(" ," & gudtData.intTANA)
        strSQL.AppendLine(" ," & gudtData.intSIIRE)
        strSQL.AppendLine(" ," & gudtData.intBAIHEN)
        strSQL.AppendLine(" ," & gudtData.intHENPIN)
        strSQL.AppendLine(" ," & gudtData.intIDO)
        strSQL.AppendLine(" ," & gudtData.intURIAGE_M)
        strSQL.AppendLine(" ," & gudtData.intURIAGE_D)
        strSQL.AppendLine(" ," & gudtData.intMAESABA_M)
        strSQL.AppendLine(" ," & gudtData.intMAESABA_D)
        strSQL.AppendLine(" ," & gudtData.intETC)
        strSQL.AppendLine(" ," & gudtData.intRESULT)
        strSQL.AppendLine(" ,'" + Replace(strMemo, "'", "''") & "'")
        ' SETDATE and SETTIME come from the clock as yyyyMMdd and HHmmss numbers, so the
        ' structure's intSETDATE and intSETTIME are not stored.
        strSQL.AppendLine(" ," & Now.ToString("yyyyMMdd"))
        strSQL.AppendLine(" ," & Now.ToString("HHmmss"))
        strSQL.AppendLine(" ,'" & Replace(gudtData.strPGMID, "'", "''") & "'") 'PGMID
        strSQL.AppendLine("  ) ")

        intRet = dbWrite(strSQL.ToString, dbTransaction)

        Return intRet

    End Function

    ''' <summary>
    ''' Runs a non-query on the shared connection; the command is disposed whether or not it throws.
    ''' </summary>
    Public Function dbWrite(ByVal strSQL As String, Optional dbTransaction As DbTransaction = Nothing) As Integer
        Dim objCMD As System.Data.Common.DbCommand
        Dim intRet As Integer

        intRet = 0
        objCMD = mobjCommDB.CommConnection.CreateCommand()

        Try
            With objCMD
                .CommandText = strSQL
                .Connection = mobjCommDB.CommConnection
                If Not dbTransaction Is Nothing Then
                    objCMD.Transaction = dbTransaction
                End If
            End With

            ' ExecuteNonQuery gives the affected row count, which is 1 when this single-row insert
            ' succeeds.
            intRet = objCMD.ExecuteNonQuery()

        Catch ex As Exception
            intRet = -2
            mobjCommDB.psbログ出力ERR_LOG("clsHANDY_HISTORY", ex.Message & "  SQL = " & strSQL, Nothing)

        End Try

        objCMD.Dispose()

        Return intRet
    End Function

    ''' <summary>
    ''' Returns the highest GYO for the five key fields (GYO itself is ignored), 0 when no row
    ''' matches and -1 when the query fails. Given a transaction, it reads inside it.
    ''' </summary>
    Public Function GetMaxGyo(ByVal udtKey As Key, Optional dbTransaction As DbTransaction = Nothing) As Integer
        Dim strSQL As New Text.StringBuilder
        Dim intRet As Integer
        Dim dbReader As System.Data.Common.DbDataReader

        intRet = -1
        dbReader = Nothing

        ' Descending order puts the largest GYO on the first row, so reading only that row gives
        ' the maximum; coalesce turns a null GYO into 0.
        strSQL.AppendLine(" select coalesce(GYO, 0 ) as GYO ")
        strSQL.AppendLine(" from HANDY_HISTORY")
        strSQL.AppendLine(" where KAISYA   = " & udtKey.intKAISYA)
        strSQL.AppendLine("   and TENPO    = " & udtKey.intTENPO)
        strSQL.AppendLine("   and HT_NUM    = " & udtKey.intHT_NUM)
        strSQL.AppendLine("   and RECEIVE_DATE = " & udtKey.intRECEIVE_DATE)
        strSQL.AppendLine("   and RECEIVE_TIME = " & udtKey.intRECEIVE_TIME)
        strSQL.AppendLine(" order by GYO desc")

        intRet = dbRead(strSQL.ToString, dbReader, dbTransaction)

        If intRet = 0 Then
            ' With no matching row, Read is False and intRet keeps dbRead's 0. On failure,
            ' dbReader is Nothing and intRet stays -1, so this block is skipped.
            If dbReader.Read = True Then
                intRet = CInt(dbReader.Item("GYO"))
            End If
        End If

        ' Closing here is required because dbRead hands the open reader to its caller.
        If dbReader IsNot Nothing Then
            dbReader.Close()
        End If

        Return intRet
    End Function

    ''' <summary>
    ''' Returns 0 with an open reader in dbReader on success, or -1 with dbReader left Nothing; the
    ''' caller must read and close it.
    ''' </summary>
    Public Function dbRead(ByVal strSQL As String, ByRef dbReader As System.Data.Common.DbDataReader, Optional dbTransaction As DbTransaction = Nothing) As Integer
        Dim objCMD As System.Data.Common.DbCommand
        Dim intRet As Integer

        intRet = 0
        objCMD = mobjCommDB.CommConnection.CreateCommand()
        dbReader = Nothing

        Try
            With objCMD
                .CommandText = strSQL
                .Connection = mobjCommDB.CommConnection
                If Not dbTransaction Is Nothing Then
                    objCMD.Transaction = dbTransaction
                End If
            End With

            dbReader = objCMD.ExecuteReader()
            intRet = 0


        Catch ex As Exception
            intRet = -1
            mobjCommDB.psbログ出力ERR_LOG("clsHANDY_HISTORY", ex.Message & "  SQL = " & strSQL, Nothing)

        End Try

        objCMD.Dispose()

        Return intRet
    End Function

End Class
