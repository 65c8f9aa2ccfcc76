Imports System.Data.Common

''' <summary>
''' Shared by the master classes: lookups that log a failing query and answer Nothing, records
''' filled from a lookup or left holding only their keys, and the CD/NM lists the screens bind to.
''' </summary>
Friend Module modMasterTool

    ''' <summary>Every row of a query; Nothing when the query fails (logged under strPGMID).</summary>
    Friend Function fncLookupRows(ByVal objConn As DbConnection, ByVal objCommDB As clsCommDB.mclsCommDB, ByVal strPGMID As String, ByVal strSQL As String, ByVal ParamArray objValues() As Object) As List(Of Dictionary(Of String, Object))
        Try
            Return fncReadRows(objConn, strSQL, objValues)
        Catch ex As Exception
            subLogErr(objCommDB, strPGMID, ex.Message & "  SQL = " & strSQL)
            Return Nothing
        End Try
    End Function

    ''' <summary>The first row of a query; Nothing when there is none or the query fails.</summary>
    Friend Function fncLookupRow(ByVal objConn As DbConnection, ByVal objCommDB As clsCommDB.mclsCommDB, ByVal strPGMID As String, ByVal strSQL As String, ByVal ParamArray objValues() As Object) As Dictionary(Of String, Object)
        Dim lstRows As List(Of Dictionary(Of String, Object)) = fncLookupRows(objConn, objCommDB, strPGMID, strSQL, objValues)
        If lstRows Is Nothing OrElse lstRows.Count = 0 Then Return Nothing
        Return lstRows(0)
    End Function

    ''' <summary>
    ''' Fills udtRecord from the first row of a query, or sets it to udtKeys (the keys alone, every
    ''' other value cleared) when there is none or the query fails. Returns the row or Nothing.
    ''' </summary>
    Friend Function fncLookupRecord(Of T)(ByRef udtRecord As T, ByVal udtKeys As T, ByVal objConn As DbConnection, ByVal objCommDB As clsCommDB.mclsCommDB, ByVal strPGMID As String, ByVal strSQL As String, ByVal ParamArray objValues() As Object) As Dictionary(Of String, Object)
        Dim row As Dictionary(Of String, Object) = fncLookupRow(objConn, objCommDB, strPGMID, strSQL, objValues)
        udtRecord = If(row Is Nothing, udtKeys, fncReadRecord(Of T)(row))
        Return row
    End Function

    ''' <summary>True when a query finds a row; strName gets its NM column ("" when none).</summary>
    Friend Function fncLookupName(ByRef strName As String, ByVal objConn As DbConnection, ByVal objCommDB As clsCommDB.mclsCommDB, ByVal strPGMID As String, ByVal strSQL As String, ByVal ParamArray objValues() As Object) As Boolean
        Dim row As Dictionary(Of String, Object) = fncLookupRow(objConn, objCommDB, strPGMID, strSQL, objValues)
        strName = If(row Is Nothing, "", fncStr(row, "NM"))
        Return row IsNot Nothing
    End Function

    ''' <summary>
    ''' Refills the caller's table (CD, NM) with the rows of a CD/NM query, so calling again on the
    ''' same table adds no duplicates. Returns the row count, -1 when the query fails (table kept).
    ''' </summary>
    Friend Function fncFillCdNm(ByVal dtb As DataTable, ByVal objConn As DbConnection, ByVal objCommDB As clsCommDB.mclsCommDB, ByVal strPGMID As String, ByVal strSQL As String, ByVal ParamArray objValues() As Object) As Integer
        Dim lstRows As List(Of Dictionary(Of String, Object)) = fncLookupRows(objConn, objCommDB, strPGMID, strSQL, objValues)
        If lstRows Is Nothing Then Return -1
        dtb.Clear()
        For Each row As Dictionary(Of String, Object) In lstRows
            Dim dr As DataRow = dtb.NewRow()
            dr("CD") = fncInt(row, "CD")
            dr("NM") = fncStr(row, "NM")
            dtb.Rows.Add(dr)
        Next
        Return lstRows.Count
    End Function

    ''' <summary>A line in the error log of the session, when the class was given one.</summary>
    Friend Sub subLogErr(ByVal objCommDB As clsCommDB.mclsCommDB, ByVal strPGMID As String, ByVal strMsg As String)
        If objCommDB IsNot Nothing Then objCommDB.psbログ出力ERR_LOG(strPGMID, strMsg, Nothing)
    End Sub

End Module
