Imports System.Data.Common
Imports System.Reflection

''' <summary>
''' Shared by the table classes: commands whose values go in as parameters, rows read by column
''' name, and records written or filled through their fields. A record field maps to the column
''' of its name less the type prefix (intTENPO → TENPO); fields with lower case after the prefix
''' (intLine, lngJan_Old, intJAN_Flag …) are working fields and map to no column.
''' </summary>
Friend Module modDbTool

    Private ReadOnly mstrPrefixes As String() = {"int", "lng", "dec", "str", "Dec", "mint", "mlng", "mdec", "mstr"}

    ''' <summary>A command on the connection (and transaction) with @p0, @p1 … bound to the values.</summary>
    Friend Function fncCommand(ByVal objConn As DbConnection, ByVal objTran As DbTransaction, ByVal strSQL As String, ByVal ParamArray objValues() As Object) As DbCommand
        Dim cmd As DbCommand = objConn.CreateCommand()
        cmd.CommandText = strSQL
        cmd.Transaction = objTran
        For i As Integer = 0 To objValues.Length - 1
            Dim prm As DbParameter = cmd.CreateParameter()
            prm.ParameterName = "p" & i
            prm.Value = If(objValues(i), DBNull.Value)
            cmd.Parameters.Add(prm)
        Next
        Return cmd
    End Function

    ''' <summary>Every row of a query, each as column name (upper case) → value.</summary>
    Friend Function fncReadRows(ByVal objConn As DbConnection, ByVal strSQL As String, ByVal ParamArray objValues() As Object) As List(Of Dictionary(Of String, Object))
        Dim lstRows As New List(Of Dictionary(Of String, Object))
        Using cmd As DbCommand = fncCommand(objConn, Nothing, strSQL, objValues)
            Using dr As DbDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim row As New Dictionary(Of String, Object)
                    For i As Integer = 0 To dr.FieldCount - 1
                        row(dr.GetName(i).ToUpperInvariant()) = dr.GetValue(i)
                    Next
                    lstRows.Add(row)
                End While
            End Using
        End Using
        Return lstRows
    End Function

    ''' <summary>The first row of a query, Nothing when there is none.</summary>
    Friend Function fncReadRow(ByVal objConn As DbConnection, ByVal strSQL As String, ByVal ParamArray objValues() As Object) As Dictionary(Of String, Object)
        Dim lstRows As List(Of Dictionary(Of String, Object)) = fncReadRows(objConn, strSQL, objValues)
        If lstRows.Count = 0 Then Return Nothing
        Return lstRows(0)
    End Function

    ''' <summary>A column's value, 0 / "" when it is NULL or missing.</summary>
    Friend Function fncInt(ByVal row As Dictionary(Of String, Object), ByVal strCol As String) As Integer
        Return CInt(fncDec(row, strCol))
    End Function

    Friend Function fncDec(ByVal row As Dictionary(Of String, Object), ByVal strCol As String) As Decimal
        Dim obj As Object = Nothing
        If row.TryGetValue(strCol, obj) AndAlso Not IsDBNull(obj) Then Return CDec(obj)
        Return 0D
    End Function

    Friend Function fncStr(ByVal row As Dictionary(Of String, Object), ByVal strCol As String) As String
        Dim obj As Object = Nothing
        If row.TryGetValue(strCol, obj) AndAlso Not IsDBNull(obj) Then Return CStr(obj)
        Return ""
    End Function

    ''' <summary>The column a record field maps to, Nothing for a working field.</summary>
    Friend Function fncColumnOf(ByVal fi As FieldInfo) As String
        For Each strPrefix As String In mstrPrefixes.OrderByDescending(Function(s) s.Length)
            If fi.Name.StartsWith(strPrefix, StringComparison.Ordinal) Then
                Dim strCol As String = fi.Name.Substring(strPrefix.Length)
                If strCol <> "" AndAlso strCol = strCol.ToUpperInvariant() AndAlso Char.IsLetter(strCol(0)) Then Return strCol
                Return Nothing
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Inserts one row: the column fields of each record in objRecords (a key, a line …), then the
    ''' name/value pairs of objExtra, which win over a record field of the same column.
    ''' </summary>
    Friend Function fncInsertRecord(ByVal objConn As DbConnection, ByVal objTran As DbTransaction, ByVal strTable As String, ByVal objRecords() As Object, ByVal ParamArray objExtra() As Object) As Integer
        Dim dicCols As New Dictionary(Of String, Object)
        For Each objRecord As Object In objRecords
            For Each fi As FieldInfo In objRecord.GetType().GetFields(BindingFlags.Public Or BindingFlags.Instance)
                Dim strCol As String = fncColumnOf(fi)
                If strCol IsNot Nothing Then dicCols(strCol) = fi.GetValue(objRecord)
            Next
        Next
        For i As Integer = 0 To objExtra.Length - 2 Step 2
            dicCols(CStr(objExtra(i))) = objExtra(i + 1)
        Next
        Dim strNames As String = String.Join(", ", dicCols.Keys)
        Dim strParams As String = String.Join(", ", Enumerable.Range(0, dicCols.Count).Select(Function(i) "@p" & i))
        Using cmd As DbCommand = fncCommand(objConn, objTran, "INSERT INTO " & strTable & " (" & strNames & ") VALUES (" & strParams & ")", dicCols.Values.ToArray())
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>A record of type T whose column fields are filled from the row.</summary>
    Friend Function fncReadRecord(Of T)(ByVal row As Dictionary(Of String, Object)) As T
        ' Held As ValueType: VB copies a boxed structure held As Object each time it is passed, so
        ' SetValue would fill a copy.
        Dim objRecord As ValueType = CType(Activator.CreateInstance(GetType(T)), ValueType)
        For Each fi As FieldInfo In GetType(T).GetFields(BindingFlags.Public Or BindingFlags.Instance)
            Dim strCol As String = fncColumnOf(fi)
            Dim obj As Object = Nothing
            If strCol Is Nothing OrElse Not row.TryGetValue(strCol, obj) OrElse IsDBNull(obj) Then Continue For
            fi.SetValue(objRecord, Convert.ChangeType(obj, fi.FieldType))
        Next
        Return CType(CObj(objRecord), T)
    End Function

    ''' <summary>
    ''' The columns every slip row carries besides its records: company, staff, terminal number and
    ''' program, set and changed today (SETDATE = HENDATE = KOSDATE, KOSTIME now) and not deleted.
    ''' </summary>
    Friend Function fncSlipColumns(ByVal intKaisya As Integer, ByVal lngTanto As Long, ByVal intTnmtno As Integer, ByVal strPgmid As String) As Object()
        Dim dtNow As DateTime = DateTime.Now
        Dim intDate As Integer = CInt(dtNow.ToString("yyyyMMdd"))
        Return New Object() {"KAISYA", intKaisya, "TANTO", lngTanto, "TNMTNO", intTnmtno, "PGMID", strPgmid, _
                             "SETDATE", intDate, "HENDATE", intDate, "KOSDATE", intDate, _
                             "KOSTIME", CInt(dtNow.ToString("HHmmss")), "DELDATE", 0}
    End Function

    ''' <summary>
    ''' Runs subWrite in one transaction: True when it committed. At the first failure it rolls back,
    ''' logs through objLog (when there is one) and returns False.
    ''' </summary>
    Friend Function fncInTransaction(ByVal objConn As DbConnection, ByVal objLog As clsCommDB.mclsCommDB, ByVal strPGMID As String, ByVal subWrite As Action(Of DbTransaction)) As Boolean
        Dim objTran As DbTransaction = Nothing
        Try
            objTran = objConn.BeginTransaction()
            subWrite(objTran)
            objTran.Commit()
            Return True
        Catch ex As Exception
            Try
                If objTran IsNot Nothing Then objTran.Rollback()
            Catch exRollback As Exception
            End Try
            If objLog IsNot Nothing Then objLog.psbログ出力ERR_LOG(strPGMID, ex.Message, Nothing)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts rows 1..intMax of udtLines (a slip's lines, element 0 unused) into strTable, each
    ''' after the records of objHead (the slip key) and with the columns of objCols.
    ''' </summary>
    Friend Sub subInsertLines(ByVal objConn As DbConnection, ByVal objTran As DbTransaction, ByVal strTable As String, ByVal objHead As Object(), ByVal udtLines As Array, ByVal intMax As Integer, ByVal objCols As Object())
        For i As Integer = 1 To intMax
            fncInsertRecord(objConn, objTran, strTable, objHead.Concat(New Object() {udtLines.GetValue(i)}).ToArray(), objCols)
        Next
    End Sub

End Module
