' Reads, inserts and flags rows of the HTTZM table through the connection of the mclsCommDB object
' given to the constructor. The Oracle or MySQL form of each statement is chosen by the connection
' setting of gobjCommDB. Rows are grouped under a Data_Key (KAISYA, TENPO, S_DATE, SEQ), and line
' data travel in glstData, which both GetJanKosu methods clear and refill and which Insert writes
' out under a fresh SEQ. Every query skips rows whose KOSI is not 0, and UpDate_KOSI sets KOSI to
' 1, so flagged groups drop out of later reads and counts. Read and Write are the only places that
' run SQL, and each returns -1 after logging an exception.
Option Explicit On
Option Strict On

Imports System.Text
Imports clsCommDB

Public Class clsHTTZM
	''' <summary>
	''' Identifies one group of HTTZM lines. UpDate_KOSI and GetJanKosu_ByKey filter on all four
	''' members, and Insert writes all four into each inserted row.
	''' </summary>
	Structure  Data_Key
		Dim intKAISYA As Integer
		Dim intTENPO As Integer
		Dim intS_DATE As Integer
		Dim intSEQ As Integer
	End Structure
	''' <summary>
	''' One line of a group. The GetJanKosu methods fill only lngJAN and decKOSU. MakeSQL_Insert
	''' reads intKUBN, intDENP, intGYO, lngJAN, decKOSU, intKOSI, intHTNO and intTNMTNO, and takes
	''' the dates, time and program id from elsewhere instead of the remaining members.
	''' </summary>
	Structure Data_M
		Dim intKUBN As Integer
		Dim intDENP As Integer
		Dim intGYO As Integer
		Dim lngJAN As Long
		Dim decKOSU As Decimal
		Dim intKOSI As Integer
		Dim intHTNO As Integer
		Dim intSETDATE As Integer
		Dim intHENDATE As Integer
		Dim intKOSDATE As Integer
		Dim intKOSTIME As Integer
		Dim intTNMTNO As Integer
		Dim strPGMID As String
	End Structure

	Public gudtData As Data_M = New Data_M
	''' <summary>
	''' Key shared between calls. GetJanKosu_ByDenp overwrites it with each row it reads, and Insert
	''' replaces only its SEQ, so the other three members must already be set by the caller or by an
	''' earlier read.
	''' </summary>
	Public gudtKey As Data_Key = New Data_Key
	''' <summary>
	''' Line buffer shared by the read methods, which clear it first, and by Insert, which writes
	''' every entry. Data_M is a structure, so Add stores a copy, and later changes to the local
	''' variable do not alter stored entries.
	''' </summary>
	Public glstData As New List(Of Data_M)
	''' <summary>
	''' Written to the PGMID column of inserted rows and passed as the source name when Read or
	''' Write log an error.
	''' </summary>
	Public C_PGMID As String = "clsHTTZM"

	Dim mobjCommDB As mclsCommDB

	Dim mintKaisya As Integer
	Dim mintTanmatu As Integer

	Sub New(objCommDB As mclsCommDB)
		mobjCommDB = objCommDB
		' Company code from the XML settings. It filters CheckSEQ and GetJanKosu_ByDenp, while the
		' other methods take KAISYA from a Data_Key. CInt throws if the setting is not numeric.
		mintKaisya = CInt(objCommDB.Xml初期設定.Xml会社)
		mintTanmatu = CInt(objCommDB.Xml初期設定.Xml端末)
	End Sub


	''' <summary>
	''' Counts the distinct SEQ groups that still have unflagged lines for the configured company,
	''' slip number and kind. It returns -1 if the query fails and the count otherwise. For example,
	''' groups with SEQ 5 and 6 give 2, however many lines each group has.
	''' </summary>
	Public Function CheckSEQ(ByVal intDENP As Integer, ByVal intKUBN As Integer) As Integer
		Dim sbSQL As New StringBuilder
		Dim drdMate As Common.DbDataReader = Nothing

		Dim udtData As Data_M = New Data_M

		CheckSEQ = -1

		Select Case gobjCommDB.Xml初期設定.XmlDB接続設定
			Case clsCommDB.enmXmlDB接続設定.オラクル, clsCommDB.enmXmlDB接続設定.オラクルデバック
                sbSQL.AppendLine(" select  count(*) as COUNT ")
                sbSQL.AppendLine("  from ( select SEQ from HTTZM ")
                sbSQL.AppendLine("      where KAISYA = " & mintKaisya.ToString)
                sbSQL.AppendLine("          and DENP = " & intDENP.ToString)
                sbSQL.AppendLine("          and KUBN = " & intKUBN.ToString)
                sbSQL.AppendLine("          and KOSI = 0 ")
                sbSQL.AppendLine("   group by SEQ )")

            ' MySQL requires an alias on a derived table, hence the trailing name that the Oracle
            ' branch does not need.
            Case clsCommDB.enmXmlDB接続設定.MySql, clsCommDB.enmXmlDB接続設定.MySqlデバック
                sbSQL.AppendLine(" select  count(*) as COUNT ")
                sbSQL.AppendLine("  from ( select SEQ from HTTZM ")
                sbSQL.AppendLine("      where KAISYA = " & mintKaisya.ToString)
                sbSQL.AppendLine("          and DENP = " & intDENP.ToString)
                sbSQL.AppendLine("          and KUBN = " & intKUBN.ToString)
                sbSQL.AppendLine("          and KOSI = 0 ")
                sbSQL.AppendLine("   group by SEQ ) as HTTZM")
        End Select

        ' Read returns 0 on success. The reader is then read once, since count(*) over the grouped
        ' subquery yields a single row.
        CheckSEQ = Read(sbSQL.ToString, drdMate)
        If CheckSEQ = 0 Then
            If drdMate.Read = True Then
                CheckSEQ = CInt(drdMate.Item(0))
            End If
        End If

        ' Read leaves the reader open for the caller, so it is closed here. After a failed Read it
        ' is Nothing and the check skips it.
        If drdMate IsNot Nothing Then drdMate.Close() : drdMate.Dispose()

        Return CheckSEQ
    End Function


    '端末伝票コード　を指定して、
    Public Function GetJanKosu_ByDenp(ByVal intDENP As Integer, ByVal intKUBN As Integer) As Integer
		' Loads the JAN and quantity of every unflagged line for the slip number and kind into
		' glstData and returns how many were loaded. The key columns are read too, so afterwards
		' gudtKey holds the key of the last row returned; the query fixes no row order. After a
		' failed query the list stays empty and 0 is returned, because the final Return uses the
		' list count rather than the Read status.
		Dim sbSQL As New StringBuilder
		Dim drdMate As Common.DbDataReader = Nothing
		Dim udtData As Data_M = New Data_M

		GetJanKosu_ByDenp = 0

		Select Case gobjCommDB.Xml初期設定.XmlDB接続設定
			Case clsCommDB.enmXmlDB接続設定.オラクル, clsCommDB.enmXmlDB接続設定.オラクルデバック
                ' nvl, and COALESCE in the MySQL branch, turn NULL into 0 so the CInt, CLng and
                ' CDec conversions below do not fail on DBNull.
                sbSQL.AppendLine(" select  ")
                sbSQL.AppendLine("  nvl(JAN  ,  0) as JAN   ")
                sbSQL.AppendLine(" ,nvl(KOSU ,  0) as KOSU  ")
                sbSQL.AppendLine(" ,nvl(KAISYA, 0) as KAISYA")
                sbSQL.AppendLine(" ,nvl(TENPO,  0) as TENPO ")
                sbSQL.AppendLine(" ,nvl(S_DATE, 0) as S_DATE")
                sbSQL.AppendLine(" ,nvl(SEQ   , 0) as SEQ   ")
                sbSQL.AppendLine(" from HTTZM")
                sbSQL.AppendLine("  where KAISYA = " & mintKaisya.ToString)
				sbSQL.AppendLine("    and DENP = " & intDENP.ToString)
                sbSQL.AppendLine("    and KUBN = " & intKUBN.ToString)
                sbSQL.AppendLine("    and KOSI = 0 ")

            Case clsCommDB.enmXmlDB接続設定.MySql, clsCommDB.enmXmlDB接続設定.MySqlデバック
                sbSQL.AppendLine(" select  ")
                sbSQL.AppendLine("  COALESCE(JAN  ,  0) as JAN   ")
                sbSQL.AppendLine(" ,COALESCE(KOSU ,  0) as KOSU  ")
                sbSQL.AppendLine(" ,COALESCE(KAISYA, 0) as KAISYA")
                sbSQL.AppendLine(" ,COALESCE(TENPO,  0) as TENPO ")
                sbSQL.AppendLine(" ,COALESCE(S_DATE, 0) as S_DATE")
                sbSQL.AppendLine(" ,COALESCE(SEQ   , 0) as SEQ   ")
                sbSQL.AppendLine(" from HTTZM")
                sbSQL.AppendLine("  where KAISYA = " & mintKaisya.ToString)
                sbSQL.AppendLine("    and DENP = " & intDENP.ToString)
                sbSQL.AppendLine("    and KUBN = " & intKUBN.ToString)
                sbSQL.AppendLine("    and KOSI = 0 ")
        End Select

        ' Cleared before querying so the list never mixes results of separate calls, even when the
        ' query fails.
        glstData.Clear()

        GetJanKosu_ByDenp = Read(sbSQL.ToString(), drdMate)
        If GetJanKosu_ByDenp = 0 Then
            While drdMate.Read()
                gudtKey.intKAISYA = CInt(drdMate.Item("KAISYA"))
                gudtKey.intTENPO = CInt(drdMate.Item("TENPO"))
                gudtKey.intS_DATE = CInt(drdMate.Item("S_DATE"))
                gudtKey.intSEQ = CInt(drdMate.Item("SEQ"))

                ' udtData is reused, and only these two members change per row; the rest keep
                ' their default values in every stored copy.
                udtData.lngJAN = CLng(drdMate.Item("JAN"))
                udtData.decKOSU = CDec(drdMate.Item("KOSU"))

                glstData.Add(udtData)
            End While

            GetJanKosu_ByDenp = glstData.Count
        End If

        If drdMate IsNot Nothing Then drdMate.Close() : drdMate.Dispose()

        Return glstData.Count
    End Function

    '指定した行数
    Public Function GetJanKosu_ByKey(ByVal udtKey As Data_Key, intKUBN As Integer) As Integer
		' Loads the JAN and quantity of the unflagged lines of one group and kind. Ordering by GYO
		' makes list position follow line number, so lines with GYO 1, 2 and 3 sit at indexes 0, 1
		' and 2. Returns the count, which is 0 when nothing matched or the query failed; gudtKey
		' is not touched.
		Dim sbSQL As New StringBuilder
		Dim drdMate As Common.DbDataReader = Nothing
		Dim udtData As Data_M = New Data_M

		GetJanKosu_ByKey = 0

		Select Case gobjCommDB.Xml初期設定.XmlDB接続設定
			Case clsCommDB.enmXmlDB接続設定.オラクル, clsCommDB.enmXmlDB接続設定.オラクルデバック
                sbSQL.AppendLine(" select  ")
                sbSQL.AppendLine("  nvl(JAN  , 0) as JAN   ")
                sbSQL.AppendLine(" ,nvl(KOSU , 0) as KOSU  ")
                sbSQL.AppendLine(" from HTTZM")
                sbSQL.AppendLine(" where KAISYA = " & udtKey.intKAISYA.ToString())
                sbSQL.AppendLine("   and TENPO = " & udtKey.intTENPO.ToString())
                sbSQL.AppendLine("   and S_DATE = " & udtKey.intS_DATE.ToString())
                sbSQL.AppendLine("   and SEQ = " & udtKey.intSEQ.ToString())
                sbSQL.AppendLine("   and KUBN = " & intKUBN.ToString)
                sbSQL.AppendLine("   and KOSI = 0 ")
                sbSQL.AppendLine(" order by GYO ")

            Case clsCommDB.enmXmlDB接続設定.MySql, clsCommDB.enmXmlDB接続設定.MySqlデバック
                sbSQL.AppendLine(" select  ")
                sbSQL.AppendLine("  COALESCE(JAN  , 0) as JAN   ")
                sbSQL.AppendLine(" ,COALESCE(KOSU , 0) as KOSU  ")
                sbSQL.AppendLine(" from HTTZM")
                sbSQL.AppendLine(" where KAISYA = " & udtKey.intKAISYA.ToString())
                sbSQL.AppendLine("   and TENPO = " & udtKey.intTENPO.ToString())
                sbSQL.AppendLine("   and S_DATE = " & udtKey.intS_DATE.ToString())
                sbSQL.AppendLine("   and SEQ = " & udtKey.intSEQ.ToString())
                sbSQL.AppendLine("   and KUBN = " & intKUBN.ToString)
                sbSQL.AppendLine("   and KOSI = 0 ")
                sbSQL.AppendLine(" order by GYO ")
        End Select

        glstData.Clear()

        GetJanKosu_ByKey = Read(sbSQL.ToString(), drdMate)
        If GetJanKosu_ByKey = 0 Then
            While drdMate.Read()
                udtData.lngJAN = CLng(drdMate.Item("JAN"))
                udtData.decKOSU = CDec(drdMate.Item("KOSU"))
                glstData.Add(udtData)
            End While
            GetJanKosu_ByKey = glstData.Count
        End If

		If drdMate IsNot Nothing Then drdMate.Close() : drdMate.Dispose()

		Return glstData.Count
	End Function

	''' <summary>
	''' Writes every glstData entry as a line of one new group inside a single transaction.
	''' pfcGetSysdate must run first because MakeSQL_Insert reads mintSYSDATE and mintSYSDATE_Time.
	''' The SEQ from pfcGetIdotzSEQ_999 goes into gudtKey, so the caller must have set the other key
	''' members. Any Write returning 0 or -1 rolls back all lines and returns False.
	''' </summary>
	Public Function Insert() As Boolean
        Dim strSQL As String
        Dim intRecordNO As Integer = 0
        Dim intRetCode As Integer = 0

        mobjCommDB.pfcGetSysdate()
		mobjCommDB.pfcGetIdotzSEQ_999()
		gudtKey.intSEQ = mobjCommDB.mintIdotzSEQ_999


		Dim oraTransaction As Common.DbTransaction
		oraTransaction = mobjCommDB.CommConnection.BeginTransaction()

		For Each udtM As Data_M In glstData
			intRecordNO = intRecordNO + 1
			udtM.intGYO = intRecordNO

			strSQL = MakeSQL_Insert(udtM, gudtKey)
			intRetCode = Write(strSQL, oraTransaction)
			If intRetCode <= 0 Then
				oraTransaction.Rollback()
				Return False
			End If
		Next
		' With an empty list nothing is written, yet the SEQ has already been fetched into gudtKey
		' and True is returned.
		oraTransaction.Commit()

		Return True
	End Function

	''' <summary>
	''' Builds one insert statement with values in the same order as the column list. SETDATE and
	''' KOSTIME come from the date and time last fetched by mobjCommDB, HENDATE and KOSDATE are
	''' fixed at 0, and PGMID is always C_PGMID, not udtM.strPGMID. Both branches produce the same
	''' text.
	''' </summary>
	Public Function MakeSQL_Insert(ByVal udtM As Data_M, ByVal udtKey As Data_Key) As String
		Dim sbSQL As New StringBuilder
        Select Case gobjCommDB.Xml初期設定.XmlDB接続設定
            Case clsCommDB.enmXmlDB接続設定.オラクル, clsCommDB.enmXmlDB接続設定.オラクルデバック
                sbSQL.AppendLine(" insert into HTTZM  ( ")
				sbSQL.AppendLine("  KAISYA   ")
				sbSQL.AppendLine(" ,TENPO    ")
				sbSQL.AppendLine(" ,S_DATE   ")
				sbSQL.AppendLine(" ,SEQ      ")
				sbSQL.AppendLine(" ,KUBN     ")
				sbSQL.AppendLine(" ,DENP     ")
                sbSQL.AppendLine(" ,GYO     ")
                sbSQL.AppendLine(" ,JAN     ")
                sbSQL.AppendLine(" ,KOSU    ")
                sbSQL.AppendLine(" ,KOSI    ")
                sbSQL.AppendLine(" ,HTNO    ")
				sbSQL.AppendLine(" ,SETDATE ")
				sbSQL.AppendLine(" ,HENDATE ")
				sbSQL.AppendLine(" ,KOSDATE ")
				sbSQL.AppendLine(" ,KOSTIME ")
				sbSQL.AppendLine(" ,TNMTNO  ")
				sbSQL.AppendLine(" ,PGMID   ")
				sbSQL.AppendLine(" ) VALUES ( ")
				sbSQL.AppendLine("   " & udtKey.intKAISYA)
				sbSQL.AppendLine(" , " & udtKey.intTENPO)
				sbSQL.AppendLine(" , " & udtKey.intS_DATE)
				sbSQL.AppendLine(" , " & udtKey.intSEQ)
                sbSQL.AppendLine(" , " & udtM.intKUBN)
                sbSQL.AppendLine(" , " & udtM.intDENP)
                sbSQL.AppendLine(" ," & udtM.intGYO)
                sbSQL.AppendLine(" ," & udtM.lngJAN)
                sbSQL.AppendLine(" ," & udtM.decKOSU)
                sbSQL.AppendLine(" ," & udtM.intKOSI)
                sbSQL.AppendLine(" ," & udtM.intHTNO)
                sbSQL.AppendLine(" , " & mobjCommDB.mintSYSDATE)
                sbSQL.AppendLine(" , 0")
                sbSQL.AppendLine(" , 0")
                sbSQL.AppendLine(" , " & mobjCommDB.mintSYSDATE_Time)
                sbSQL.AppendLine(" , " & udtM.intTNMTNO)
                sbSQL.AppendLine(" , '" & C_PGMID & "'")
                sbSQL.AppendLine("  ) ")

            Case clsCommDB.enmXmlDB接続設定.MySql, clsCommDB.enmXmlDB接続設定.MySqlデバック
                sbSQL.AppendLine(" insert into HTTZM  ( ")
                sbSQL.AppendLine("  KAISYA   ")
                sbSQL.AppendLine(" ,TENPO    ")
                sbSQL.AppendLine(" ,S_DATE   ")
                sbSQL.AppendLine(" ,SEQ      ")
                sbSQL.AppendLine(" ,KUBN     ")
                sbSQL.AppendLine(" ,DENP     ")
                sbSQL.AppendLine(" ,GYO     ")
                sbSQL.AppendLine(" ,JAN     ")
                sbSQL.AppendLine(" ,KOSU    ")
                sbSQL.AppendLine(" ,KOSI    ")
                sbSQL.AppendLine(" ,HTNO    ")
                sbSQL.AppendLine(" ,SETDATE ")
                sbSQL.AppendLine(" ,HENDATE ")
                sbSQL.AppendLine(" ,KOSDATE ")
                sbSQL.AppendLine(" ,KOSTIME ")
                sbSQL.AppendLine(" ,TNMTNO  ")
                sbSQL.AppendLine(" ,PGMID   ")
                sbSQL.AppendLine(" ) VALUES ( ")
                sbSQL.AppendLine("   " & udtKey.intKAISYA)
                sbSQL.AppendLine(" , " & udtKey.intTENPO)
                sbSQL.AppendLine(" , " & udtKey.intS_DATE)
                sbSQL.AppendLine(" , " & udtKey.intSEQ)
                sbSQL.AppendLine(" , " & udtM.intKUBN)
                sbSQL.AppendLine(" , " & udtM.intDENP)
                sbSQL.AppendLine(" ," & udtM.intGYO)
                sbSQL.AppendLine(" ," & udtM.lngJAN)
                sbSQL.AppendLine(" ," & udtM.decKOSU)
                sbSQL.AppendLine(" ," & udtM.intKOSI)
                sbSQL.AppendLine(" ," & udtM.intHTNO)
                sbSQL.AppendLine(" , " & mobjCommDB.mintSYSDATE)
                sbSQL.AppendLine(" , 0")
                sbSQL.AppendLine(" , 0")
                sbSQL.AppendLine(" , " & mobjCommDB.mintSYSDATE_Time)
                sbSQL.AppendLine(" , " & udtM.intTNMTNO)
                sbSQL.AppendLine(" , '" & C_PGMID & "'")
                sbSQL.AppendLine("  ) ")
        End Select

        Return sbSQL.ToString
	End Function

    ''' <summary>
    ''' Sets KOSI to 1 on every line of the group with the given kind, which removes those lines
    ''' from CheckSEQ and both GetJanKosu queries. Returns the number of rows changed, or -1 after a
    ''' logged failure. Passing a transaction makes the update part of a larger unit.
    ''' </summary>
    Public Function UpDate_KOSI(ByVal udtKey As Data_Key, intKUBN As Integer, Optional ByVal oraTransaction As Common.DbTransaction = Nothing) As Integer
        Dim intRetcode As Integer = 0
        Dim sbSQL As New StringBuilder

        Select Case gobjCommDB.Xml初期設定.XmlDB接続設定
            Case clsCommDB.enmXmlDB接続設定.オラクル, clsCommDB.enmXmlDB接続設定.オラクルデバック
                sbSQL.AppendLine(" update HTTZM set ")
                sbSQL.AppendLine("  KOSI = 1")
                sbSQL.AppendLine(" where KAISYA = " & udtKey.intKAISYA)
                sbSQL.AppendLine("   and TENPO = " & udtKey.intTENPO)
                sbSQL.AppendLine("   and S_DATE = " & udtKey.intS_DATE)
                sbSQL.AppendLine("   and SEQ = " & udtKey.intSEQ)
                sbSQL.AppendLine("   and KUBN = " & intKUBN)

            Case clsCommDB.enmXmlDB接続設定.MySql, clsCommDB.enmXmlDB接続設定.MySqlデバック
                sbSQL.AppendLine(" update HTTZM set ")
                sbSQL.AppendLine("  KOSI = 1")
                sbSQL.AppendLine(" where KAISYA = " & udtKey.intKAISYA)
                sbSQL.AppendLine("   and TENPO = " & udtKey.intTENPO)
                sbSQL.AppendLine("   and S_DATE = " & udtKey.intS_DATE)
                sbSQL.AppendLine("   and SEQ = " & udtKey.intSEQ)
                sbSQL.AppendLine("   and KUBN = " & intKUBN)

        End Select

        intRetcode = Write(sbSQL.ToString, oraTransaction)

        Return intRetcode
    End Function

    ''' <summary>
    ''' Runs a query and hands the open reader back through drdMate. Returns 0 on success, or -1
    ''' after logging the SQL. The reader is not closed here, so the caller must close it.
    ''' </summary>
    Public Function Read(ByVal strSQL As String, ByRef drdMate As Common.DbDataReader) As Integer
        Dim oraCommand As Common.DbCommand
        Dim intDRead As Integer = 0

        oraCommand = Nothing
        Try
            oraCommand = mobjCommDB.CommConnection.CreateCommand()

            ' Cleared before execution so that a failing ExecuteReader leaves drdMate as Nothing
            ' instead of a reader from an earlier call.
            drdMate = Nothing
            With oraCommand
                .CommandText = strSQL
                .Connection = mobjCommDB.CommConnection
            End With
            drdMate = oraCommand.ExecuteReader()

        Catch ex As Exception
            mobjCommDB.psbログ出力ERR(C_PGMID, strSQL, Nothing)
            intDRead = -1

        Finally
            oraCommand.Dispose()

        End Try

        Return intDRead
    End Function


    ''' <summary>
    ''' Runs a non-query statement and returns the affected row count from ExecuteNonQuery, or -1
    ''' after logging. Insert treats 0 as a failure as well, while UpDate_KOSI passes the count
    ''' through unchanged.
    ''' </summary>
    Public Function Write(ByVal strSQL As String, Optional ByVal oraTransaction As Common.DbTransaction = Nothing) As Integer
        Dim oraCommand As Common.DbCommand
        Dim intRetcode As Integer = 0

        oraCommand = Nothing

        Try
            oraCommand = mobjCommDB.CommConnection.CreateCommand()

            With oraCommand
                .CommandType = System.Data.CommandType.Text
                .CommandText = strSQL
                .Connection = mobjCommDB.CommConnection
                ' トランザクションがある場合
                If oraTransaction IsNot Nothing Then
                    .Transaction = oraTransaction
                End If
            End With

            ' An exception skips this assignment and the Catch sets -1, which callers can tell
            ' apart from 0 rows affected.
            intRetcode = oraCommand.ExecuteNonQuery()

        Catch ex As Exception
            mobjCommDB.psbログ出力ERR_LOG(C_PGMID, strSQL, Nothing)
            intRetcode = -1

        End Try

        oraCommand.Dispose()

        Return intRetcode

    End Function

End Class
