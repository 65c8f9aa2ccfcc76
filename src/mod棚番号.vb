' Updates the shelf number and TNMTNO of one item master row from an input row. The UPDATE is
' built from the row's columns and run through Write. The result is the affected row count, or -2
' when a column is not numeric or the command throws.
Imports clsCOMMON

Module mod棚番号

    ''' <summary>
    ''' 棚番号更新
    ''' </summary>
    ''' <param name="strRowData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function fnc棚番号更新(strRowData() As String) As Integer

        Dim intRet As Integer = -1
        Dim strSQL As String
        Dim strFrom As String = ""

        ' Columns 1 to 4 must be numeric, because CInt and CLng throw on other text.
        If Not IsNumeric(strRowData(2)) OrElse Not IsNumeric(strRowData(1)) OrElse Not IsNumeric(strRowData(3)) OrElse Not IsNumeric(strRowData(4)) Then
            intRet = -2
            Write_Log("棚番号", "TNMTNO不正")
            Return intRet
        End If

        ' Values are concatenated straight into the SQL text. Column 2 goes in as its original
        ' text once it has passed IsNumeric.
        strSQL = " update SYOHN set "
        strSQL = strSQL & "  HENDATE = " & gobjCommDB.mintSYSDATE
        strSQL = strSQL & " ,KOSDATE = " & gobjCommDB.mintSYSDATE
        strSQL = strSQL & " ,KOSTIME = " & gobjCommDB.mintSYSDATE_Time
        strSQL = strSQL & " ,TANABAN = " & CInt(strRowData(3))
        strSQL = strSQL & " ,TNMTNO = " & strRowData(2)
        strSQL = strSQL & " ,PGMID  = '" & gstrPGMID & "'"
        strSQL = strSQL & "  where "
        strSQL = strSQL & "        KAISYA = " & gintIni会社

        ' With store lock on, the shared row under store 0 is updated instead of the row's own
        ' store.
        If gintSyohnTenpoLock = 1 Then
            '商品_店舗コードロックあり
            strSQL = strSQL & "    and TENPO = 0" & ""
        Else
            strSQL = strSQL & "    and TENPO = " & CInt(strRowData(1))
        End If

        strSQL = strSQL & "    and CD = " & CLng(strRowData(4))

        ' A result of 0 means no item matched the company, store and code.
        intRet = Write(strSQL)

        Return intRet

    End Function


    ''' <summary>
    ''' Runs the text as a non-query, optionally inside a transaction. It returns the affected
    ''' count, or logs the message with the SQL and returns -2. The command is disposed on both
    ''' paths.
    ''' </summary>
    Private Function Write(strSQL As String,
                           Optional dbTransaction As Common.DbTransaction = Nothing) As Integer

        Dim intRet As Integer = 0

        Dim cmdDB As Common.DbCommand
        cmdDB = gobjCommDB.CommConnection.CreateCommand()

        Try
            With cmdDB
                .CommandText = strSQL
                .Connection = gobjCommDB.CommConnection
                If Not (dbTransaction Is Nothing) Then
                    cmdDB.Transaction = dbTransaction
                End If

            End With
            intRet = cmdDB.ExecuteNonQuery()
        Catch ex As Exception
            intRet = -2
            Write_Log("棚番号", ex.Message & "  SQL = " & strSQL)
        End Try

        cmdDB.Dispose()

        Return intRet

    End Function


End Module
