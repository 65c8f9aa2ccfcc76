' Exports sales detail rows from the database into a CSV file named after a day number, then
' copies that file to a second directory. Each instance is built for one day and one copy
' directory: it fixes both file names and makes sure both directories exist. The two public Write
' overloads turn a transaction key or a start point (date and time) into a Criteria, and
' SelectUriData turns that into dialect-specific SQL. The private Write then walks the rows, asks
' SelectTenderData for each row's payment data, and appends one CSV line per row to the source
' file. Copy is meant to run after the writes, since it copies whatever the source file holds at
' that moment.
Imports System.IO
Imports System.Text

Public Class clsUriFile

    ''' <summary>
    ''' Chooses which WHERE clause SelectUriData builds. Key matches one transaction exactly. Ymdhms
    ''' matches every row from a start point onward.
    ''' </summary>
    Public Enum CriteriaType
        Key
        Ymdhms
    End Enum
    ''' <summary>
    ''' Carries the filter from the public Write overloads to SelectUriData. Only the fields for the
    ''' chosen type are read: urtzKey in Key mode, and ymd and hms in Ymdhms mode.
    ''' </summary>
    Public Class Criteria
        Public type As CriteriaType
        ''' <summary>
        ''' In Key mode, SelectUriData reads intS_DATE, intTENPO, intREGNO, intKUBN, lngKYAKU,
        ''' intDDATE and intDENP from this key. It does not read intKAISYA; the company comes from
        ''' gintNowKaisya instead.
        ''' </summary>
        Public urtzKey As clsURTZ.ClsURTZ.Data_Key
        ''' <summary>
        ''' Compared with um.SETDATE in Ymdhms mode, with hms compared with um.KOSTIME on that same
        ''' SETDATE only.
        ''' </summary>
        Public ymd As Integer
        Public hms As Integer
        Public Sub New()
            ' Key is also the enum's default value, so a new Criteria always starts in Key mode
            ' until type is set.
            type = CriteriaType.Key
        End Sub
    End Class

    ''' <summary>
    ''' {0} is filled with the constructor's ymd argument, so the source and copied files share the
    ''' same number and differ only in prefix.
    ''' </summary>
    Public Const MotoFileFormat As String = "MOTO{0}.CSV"
    Public Const UriFileFormat As String = "URI{0}.CSV"

    ''' <summary>
    ''' File name only; it is joined with motoDirectry each time it is used.
    ''' </summary>
    Private motoFile As String
    ''' <summary>
    ''' Fixed location of the file that Write appends to and Copy reads from; no constructor
    ''' argument changes it.
    ''' </summary>
    Private motoDirectry As String = "C:\MATE\CSV"
    Private uriFile As String
    ''' <summary>
    ''' The default here is always replaced in the constructor by copyDirectry, before the Try block
    ''' runs.
    ''' </summary>
    Private uriDirectry As String = "C:\CSV"

    ''' <summary>
    ''' Sets up paths for one day and creates any missing directory. It does not touch the files
    ''' themselves. Any failure is logged and swallowed, so the object is still returned even if a
    ''' directory could not be created, and later calls will then fail and log on their own.
    ''' </summary>
    Public Sub New(ymd As Integer, copyDirectry As String)
        uriDirectry = copyDirectry
        Try
            ' The file names are set before the directory checks, so they are already filled even
            ' when directory creation throws.
            motoFile = String.Format(MotoFileFormat, ymd)
            uriFile = String.Format(UriFileFormat, ymd)
            ' Creating the directories here lets Write and Copy assume both folders exist, so
            ' those two methods only have to deal with file errors.
            If Not Directory.Exists(motoDirectry) Then
                Directory.CreateDirectory(motoDirectry)
            End If
            If Not Directory.Exists(uriDirectry) Then
                Directory.CreateDirectory(uriDirectry)
            End If
        Catch ex As Exception
            Write_Log("clsUriFile.New", "★Error : " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when File.Copy succeeds. A missing source file, a locked target or any
    ''' other exception is logged, and the method returns False.
    ''' </summary>
    Public Function Copy() As Boolean
        Dim fncRtn As Boolean = False

        Try
            ' The True argument overwrites an existing copy, so calling Copy again replaces the
            ' target with the source's current contents.
            File.Copy(Path.Combine(motoDirectry, motoFile),
                    Path.Combine(uriDirectry, uriFile), True)
            fncRtn = True

        Catch ex As Exception
            Write_Log("clsUriFile.Copy", "★Error : " & ex.Message)
        End Try

        Return fncRtn
    End Function

    ''' <summary>
    ''' Exports the rows of one transaction identified by urtzKey. With overwrite True, the source
    ''' file is emptied first, so it ends up holding only this transaction; otherwise the rows are
    ''' added after what is already there.
    ''' </summary>
    Public Function Write(urtzKey As clsURTZ.ClsURTZ.Data_Key,
            Optional overwrite As Boolean = False) As Boolean
        Try
            Dim uriCriteria As New clsUriFile.Criteria
            uriCriteria.type = CriteriaType.Key
            uriCriteria.urtzKey = urtzKey

            ' SelectUriData returns Nothing when the query fails. The private Write then returns
            ' False, but only after it has emptied the file if overwrite was requested.
            Dim dt As DataTable = SelectUriData(uriCriteria)

            Return Write(dt, overwrite)

        Catch ex As Exception
            Write_Log("clsUriFile.Write", "★Error : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exports every matching row whose SETDATE is after ymd, or equal to ymd with KOSTIME at or
    ''' above hms. The overwrite flag behaves as in the key overload.
    ''' </summary>
    Public Function Write(ymd As Integer, hms As Integer,
            Optional overwrite As Boolean = False) As Boolean
        Try
            Dim uriCriteria As New clsUriFile.Criteria
            uriCriteria.type = CriteriaType.Ymdhms
            uriCriteria.ymd = ymd
            uriCriteria.hms = hms

            Dim dt As DataTable = SelectUriData(uriCriteria)

            Return Write(dt, overwrite)

        Catch ex As Exception
            Write_Log("clsUriFile.Write", "★Error : " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Turns each DataRow into one CSV line and appends it to the source file. It returns True only
    ''' when every row was written. Any exception stops the loop, is logged and leaves fncRtn False,
    ''' yet the lines already appended stay in the file.
    ''' </summary>
    Private Function Write(uriData As DataTable,
            Optional overwrite As Boolean = False) As Boolean
        ' Starts as False, so reaching the Catch block or leaving the loop early returns False
        ' without an extra assignment.
        Dim fncRtn As Boolean
        Dim urtzKey As clsURTZ.ClsURTZ.Data_Key

        Try
            '出力ファイル削除
            If overwrite Then
                ' Writing an empty string creates or truncates the file. This happens before the
                ' Nothing check, so an overwrite call whose query failed still leaves an empty
                ' file behind.
                File.WriteAllText(Path.Combine(motoDirectry, motoFile), "", Encoding.Default)
            End If

            ' A failed query (Nothing) is reported as False. An empty table instead passes through
            ' the loop without writing anything and returns True.
            If uriData Is Nothing Then
                Return False
            End If

            Dim lstCsv As New List(Of String)

            ' Rows arrive in the ORDER BY order set by SelectUriData, so lines are appended in the
            ' same order.
            For Each dr As DataRow In uriData.Rows
                Dim line As New List(Of Object)

                ' Convert.ToString later turns each value into text; DBNull becomes an empty
                ' string, though the SQL already replaces most nulls with 0 or ''.
                line.Add(dr("TENPO"))               'ストア
                line.Add(dr("TENPO_NM"))            'ストア名
                line.Add(dr("DDATE"))               '日付
                line.Add(dr("UTIME"))               '時刻
                line.Add(dr("REGNO"))               'レジ機№
                line.Add(dr("DENP"))                '伝票№
                line.Add(dr("KUBN_NM"))             '区分
                line.Add(dr("KYAKU"))               '顧客№
                line.Add(dr("TANTO"))               '担当
                line.Add(dr("GYO"))                 '行
                line.Add(dr("JAN"))                 'JAN
                ' gintEOSCD decides whether one extra column appears here. 1 adds EOSCD, 2 adds
                ' CLASS, and any other value adds nothing. The number of columns after JAN
                ' therefore depends on this setting.
                If gintEOSCD = 1 Then
                    line.Add(dr("EOSCD"))               'EOS
                End If
                If gintEOSCD = 2 Then
                    line.Add(dr("CLASS"))               'CLASS
                End If
                line.Add(dr("SIIRE"))               '仕入先
                line.Add(dr("BUMON"))               '部門
                line.Add(dr("JAN_NM"))              '商品名

                line.Add(dr("KOSU"))                '個数
                ' When gintIni下代表示 is 0, an empty field keeps the column position, so DKINS is
                ' hidden without shifting the columns after it.
                If gintIni下代表示 = 0 Then
                    line.Add(String.Empty)
                Else
                    line.Add(dr("DKINS"))           '値引額
                End If
                line.Add(dr("UKINS"))               '売上額
                line.Add(dr("NEBKS"))               '値引前金額
                line.Add(dr("URKEIS"))              '売上累計
                line.Add(dr("URKEI"))               '売上累計
                ' Same masking as the DKINS field, applied to DKEI with the same setting.
                If gintIni下代表示 = 0 Then
                    line.Add(String.Empty)
                Else
                    line.Add(dr("DKEI"))            '値引累計
                End If

                '-----------------------------------------------------------------------
                'テンダー情報
                '-----------------------------------------------------------------------
                With urtzKey
                    ' Rebuilt from the current row on each pass, so each row's tender lookup uses
                    ' that row's own company, set date, store, register, sales type and slip
                    ' number.
                    .intKAISYA = dr("KAISYA")
                    .intS_DATE = dr("S_DATE")
                    .intTENPO = dr("TENPO")
                    .intREGNO = dr("REGNO")
                    .intKUBN = dr("KUBN")
                    .intDENP = dr("DENP")
                End With

                ' Runs one extra query for each exported row. Rows from the same slip share this
                ' key, so they all receive the same tender fields.
                Dim dtTender As DataTable = SelectTenderData(urtzKey)
                ' A failed tender query still adds three empty fields, so the line keeps the same
                ' width as lines that found a tender.
                If dtTender Is Nothing Then
                    line.Add(String.Empty)
                    line.Add(String.Empty)
                    line.Add(String.Empty)
                Else
                    ' Only the first row is used because of Exit For. SelectTenderData orders by
                    ' TENDER_CD, so this is the lowest tender code. When the query returns zero
                    ' rows, no fields are added, and the line is three fields shorter than the
                    ' others.
                    For Each drTend As DataRow In dtTender.Rows
                        line.Add(drTend("TENDER_CD"))
                        line.Add(drTend("TENDER_NM"))
                        ' The third tender field is always empty here; the KINGAKU sum from
                        ' SelectTenderData is not written.
                        line.Add(String.Empty)
                        Exit For
                    Next
                End If

                ' A field holding a comma, quote or line break is quoted, its quotes doubled.
                lstCsv.Add(String.Join(",", line.Select(Function(v) Convert.ToString(v)).Select(Function(f) If(f.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0, f, """" & f.Replace("""", """""") & """"))))

                ' Appending after every row, not once after the loop, means rows written before an
                ' exception stay in the file.
                File.AppendAllLines(Path.Combine(motoDirectry, motoFile), lstCsv, Encoding.Default)

                ' The list is emptied after each append so the next pass writes only its own line,
                ' not the earlier ones again.
                lstCsv.Clear()

                ' Lets the UI process pending messages between rows, because this loop runs a
                ' database query and a file write for every row.
                Application.DoEvents()

            Next

            ' Reached only after every row was appended without an exception.
            fncRtn = True
        Catch ex As Exception
            Write_Log("clsUriFile.Write", "★Error : " & ex.Message)
        End Try

        Return fncRtn
    End Function

    ''' <summary>
    ''' Builds one SELECT for the configured database and runs it through gobjURTZ. It returns the
    ''' filled table, or Nothing when the execution helper reports -1. All three dialects return the
    ''' same column names, so Write can read them the same way whatever the connection.
    ''' </summary>
    Private Function SelectUriData(uriCriteria As Criteria) As DataTable
        Dim dt As New DataTable
        Dim sql As New StringBuilder

        ' The Oracle branch uses NVL and the (+) outer join syntax. SQL Server and PostgreSQL use
        ' ISNULL or COALESCE with LEFT OUTER JOIN, but they share the same filters and ordering.
        Select Case gobjCommDB.Xml初期設定.XmlDB接続設定
            Case clsCommDB.DBSetting.Oracle,
                 clsCommDB.DBSetting.OracleManaged
                '-------------------------------------------------------------------------------
                'URTZM(売上(Master))
                '-------------------------------------------------------------------------------
                sql.Append("SELECT ")

                '-------------------------------------------------------------------------------
                '会社   　         KAISYA
                'セット日    　     S_DATE
                '店　　　         TENPO
                'レジ№　　         REGNO
                '売上区分_名称      KUBN_NM
                '売上区分 　       KUBN
                '客№   　         KYAKU     
                '伝№        　    DENP
                '伝票日付　        DATE
                '行番号　          GYO      
                '取引時刻　        UTIME
                '担当ｺｰﾄﾞ　        TANTO
                '商品 　           JAN
                '行区分　          DKUBN       
                '商品名　          JAN_NM
                '取消区分　        DELDATE
                '全取消　          DELFLG
                '下取消　          DKDFLG
                '個数　            KOSU
                '下値引額　        DKINS
                '売上額　          UKINS
                '値引前金額　      NEBKS
                '消費税　          TAS
                '内消費税 　       NTAX1 'BNTAX1
                '部門          　  BUMON
                '部門名　          BUMON_NM
                '原価        　    URGENKA
                '値下額  　        NESAGAK
                '特売  　          '24.6.12
                'カード売上額　    CARUKN
                '外貨額　          GKUKN
                '特売額  　        TOKBAIK
                '税額  　          TAX1
                '前受消込        　MZNO
                '前受伝票        　MDATE
                '入力区分  　      IRYOKBN  19.7.19
                '商品区分          SYOKBN
                '入力値上区分        NEUPDATE  H24.6.22
                '入数              IRISUU       
                '請求書№          SEKYUNO    2018.11.29


                '-------------------------------------------------------------------------------
                'EOSCD
                '-------------------------------------------------------------------------------
                '会社   　         KAISYA
                '店　　　         TENPO
                'JANｺｰﾄﾞ  　      JAN
                'EOSｺｰﾄﾞ          EOSCD

                '-------------------------------------------------------------------------------
                'BUMON(部門)
                '-------------------------------------------------------------------------------
                '会社 　           KAISYA
                '部門             CD

                '-------------------------------------------------------------------------------
                'TENPO(店舗)
                '-------------------------------------------------------------------------------
                '会社 　           KAISYA
                '店　　　         CD
                'ストア名  　      NM

                '-------------------------------------------------------------------------------
                'SYOHN(商品)
                '-------------------------------------------------------------------------------
                '会社 　           KAISYA
                '店            　 TENPO
                'JANｺｰﾄﾞ  　      CD
                '商品名　          Name


                '-------------------------------------------------------------------------------
                'URTZT (仕入(Tmp))
                '-------------------------------------------------------------------------------
                '会社  　          KAISYA
                'セット日    　     S_DATE
                '店　             TENPO
                'レジ№  　        REGNO
                '売上区分 　       KUBN
                '客               KYAKU
                '伝№  　          DENP
                '伝票日付  　      DDATE  
                '行区分            DKUBN
                '行               GYO


                '-------------------------------------------------------------------------------
                '仕入区分            KYKSO

                '会社                KAISYA
                'メインKEY           MAIN
                'サブKEY             SUB
                '名称                NM

                '------------------------------------------------------------------------------- 

                '-----------
                '★URTZM(ヘッダー部)
                '-----------
                sql.Append("    NVL(um.KAISYA, 0) AS KAISYA, ")
                ' Nulls become 0 or '' so that Write always finds a value in each column, even
                ' when an outer-joined table has no match.
                sql.Append("    NVL(um.S_DATE, 0) AS S_DATE, ")
                sql.Append("    NVL(um.TENPO, 0) AS TENPO, ")
                sql.Append("    NVL(tp.NM, '') AS TENPO_NM, ")
                sql.Append("    NVL(um.DDATE, 0) AS DDATE, ")
                sql.Append("    NVL(um.UTIME, 0) AS UTIME, ")
                sql.Append("    NVL(um.REGNO, 0) AS REGNO, ")
                sql.Append("    NVL(um.DENP, 0) AS DENP, ")
                sql.Append("    NVL(um.KUBN, 0) AS KUBN, ")
                ' KUBN 1 becomes '売上' and 2 becomes '返品'. The WHERE clause also admits 11 and 12,
                ' and those rows get an empty KUBN_NM.
                sql.Append("    DECODE(um.KUBN, 1, '売上', 2, '返品', '') AS KUBN_NM, ")
                sql.Append("    NVL(um.KYAKU, 0) AS KYAKU, ")
                sql.Append("    NVL(um.TANTO, 0) AS TANTO, ")
                sql.Append("    NVL(um.GYO, 0) AS GYO, ")
                sql.Append("    NVL(um.JAN, 0) AS JAN, ")
                ' When no EOSCD row matches the store and JAN, this outer-joined value becomes 0.
                sql.Append("    NVL(ec.EOSCD, 0) AS EOSCD, ")
                sql.Append("    NVL(um.CLASS, 0) AS CLASS, ")
                sql.Append("    NVL(um.SIIRE, 0) AS SIIRE, ")
                sql.Append("    NVL(um.BUMON, 0) AS BUMON, ")
                ' When JAN is 0, the name comes from the department table. Otherwise it comes from
                ' the product table, and a missing product shows '未登録'. For example, JAN 0 with
                ' BUMON 5 shows department 5's name.
                sql.Append("    CASE WHEN um.JAN=0 THEN NVL(bm.NM, '') ELSE NVL(sh.NM, '未登録') END JAN_NM, ")
                sql.Append("    NVL(um.KOSU, 0) AS KOSU, ")
                sql.Append("    NVL(um.DKINS, 0) AS DKINS, ")
                sql.Append("    NVL(um.UKINS, 0) AS UKINS, ")
                sql.Append("    NVL(um.NEBKS, 0) AS NEBKS, ")
                sql.Append("    NVL(um.URKEIS, 0) AS URKEIS, ")
                sql.Append("    NVL(um.URKEI, 0) AS URKEI, ")
                sql.Append("    NVL(um.DKEI, 0) AS DKEI, ")

                '----------
                '★URTZT(仕入)
                '----------
                sql.Append("    NVL(ut.KYKSO, 0) AS KYKSO, ")

                ' Empty when SNAME has no matching entry, including the case where KYKSO is 0,
                ' which the join condition excludes.
                sql.Append("    NVL(sn.NM, '') AS KYKSO_NM ")
                sql.Append("FROM ")
                sql.Append("    URTZM um, ")
                sql.Append("    TENPO tp, ")
                ' GROUP BY over all four columns drops duplicate EOSCD rows. Two different EOSCD
                ' values for the same store and JAN still both match, and each sales row is then
                ' returned once per value.
                sql.Append("    (SELECT ")
                sql.Append("        KAISYA,TENPO,JAN,EOSCD ")
                sql.Append("    FROM ")
                sql.Append("        EOSCD ")
                sql.Append("    GROUP BY ")
                sql.Append("        KAISYA,TENPO,JAN,EOSCD ")
                sql.Append("    ) ec, ")

                sql.Append("    BUMON bm, ")
                sql.Append("    SYOHN sh, ")

                sql.Append("    URTZT ut, ")
                sql.Append("    SNAME sn ")

                sql.Append("WHERE ")

                ' In Key mode, the company comes from the global gintNowKaisya, not from the key.
                ' Each of the other clauses must match exactly.
                If uriCriteria.type = CriteriaType.Key Then
                    sql.Append("    um.KAISYA=" & gintNowKaisya & " AND ")
                    sql.Append("    um.S_DATE=" & uriCriteria.urtzKey.intS_DATE & " AND ")
                    sql.Append("    um.TENPO=" & uriCriteria.urtzKey.intTENPO & " AND ")
                    sql.Append("    um.REGNO=" & uriCriteria.urtzKey.intREGNO & " AND ")
                    sql.Append("    um.KUBN=" & uriCriteria.urtzKey.intKUBN & " AND ")
                    ' KYAKU and DDATE narrow the match here, although SelectTenderData later looks
                    ' up tenders without them.
                    sql.Append("    um.KYAKU=" & uriCriteria.urtzKey.lngKYAKU & " AND ")
                    sql.Append("    um.DDATE=" & uriCriteria.urtzKey.intDDATE & " AND ")
                    sql.Append("    um.DENP=" & uriCriteria.urtzKey.intDENP & " AND ")
                Else
                    ' With hms = 120000, a row on SETDATE = ymd with KOSTIME 115959 is skipped and
                    ' one with 120000 is kept. A row with any later SETDATE is kept whatever its
                    ' KOSTIME.
                    sql.Append("    ((um.SETDATE=" & uriCriteria.ymd & " AND um.KOSTIME>=" & uriCriteria.hms & ") OR ")
                    sql.Append("    um.SETDATE>" & uriCriteria.ymd & ") AND ")
                End If
                ' Only rows with DELDATE 0 are exported.
                sql.Append("    um.DELDATE = 0 AND ")

                ' Restricts rows to sales types 1, 11, 2 and 12 and to MKUBN 0 or 1; rows with any
                ' other value are left out.
                sql.Append("    um.KUBN  IN ( 1 , 11 , 2 , 12 ) AND ")
                sql.Append("    um.MKUBN IN ( 0 , 1 ) AND ")

                ' The (+) marks make TENPO, EOSCD, BUMON and SYOHN optional, so a sales row is
                ' kept even when a lookup has no match.
                sql.Append("    tp.KAISYA(+)=um.KAISYA AND ")
                sql.Append("    tp.CD(+)=um.TENPO AND ")
                sql.Append("    ec.KAISYA(+)=um.KAISYA AND ")
                sql.Append("    ec.TENPO(+)=um.TENPO AND ")
                sql.Append("    ec.JAN(+)=um.JAN AND ")
                sql.Append("    bm.KAISYA(+)=um.KAISYA AND ")
                sql.Append("    bm.CD(+)=um.BUMON AND ")
                sql.Append("    sh.KAISYA(+)=um.KAISYA AND ")
                sql.Append("    sh.TENPO(+)=um.TENPO AND ")
                sql.Append("    sh.CD(+)=um.JAN AND ")

                ' URTZT is an inner join with no (+), so a sales row is dropped unless a matching
                ' URTZT row with GYO 1 and DKUBN 0 exists. That row supplies KYKSO.
                sql.Append("    ut.KAISYA=um.KAISYA AND ")
                sql.Append("    ut.S_DATE=um.S_DATE AND ")
                sql.Append("    ut.TENPO=um.TENPO AND ")
                sql.Append("    ut.REGNO=um.REGNO AND ")
                sql.Append("    ut.KUBN=um.KUBN AND ")
                sql.Append("    ut.KYAKU=um.KYAKU AND ")
                sql.Append("    ut.DDATE=um.DDATE AND ")
                sql.Append("    ut.DENP=um.DENP AND ")
                sql.Append("    ut.GYO=1 AND ")
                sql.Append("    ut.DKUBN=0 AND ")


                ' KYKSO is looked up in SNAME under MAIN 20. The SUB<>0 condition means that a
                ' KYKSO of 0 never finds a name.
                sql.Append("    sn.KAISYA(+)=ut.KAISYA AND ")
                sql.Append("    sn.MAIN(+)=20 AND ")
                sql.Append("    sn.SUB(+)=ut.KYKSO AND ")
                sql.Append("    sn.SUB(+)<>0 ")

                ' Sorting by SETDATE and KOSTIME first puts rows in the same order as the Ymdhms
                ' filter; GYO last keeps a slip's lines in line order.
                sql.Append("ORDER BY ")
                sql.Append("    um.SETDATE, ")
                sql.Append("    um.KOSTIME, ")
                sql.Append("    um.S_DATE, ")
                sql.Append("    um.UTIME, ")
                sql.Append("    um.TENPO, ")
                sql.Append("    um.REGNO, ")
                sql.Append("    um.DENP, ")
                sql.Append("    um.GYO ")

            ' SQL Server form of the same query: ISNULL replaces NVL and explicit LEFT OUTER JOINs
            ' replace the (+) conditions.
            Case clsCommDB.DBSetting.SQLServer
                '-------------------------------------------------------------------------------
                'URTZM(売上(Master))
                '-------------------------------------------------------------------------------
                sql.Append("SELECT ")

                '-------------------------------------------------------------------------------
                '会社   　         KAISYA
                '店　　　         TENPO
                'JANｺｰﾄﾞ  　      JAN
                'EOSｺｰﾄﾞ          EOSCD

                '-------------------------------------------------------------------------------
                'BUMON(部門)
                '-------------------------------------------------------------------------------
                '会社 　           KAISYA
                '部門             CD

                '-------------------------------------------------------------------------------
                'TENPO(店舗)
                '-------------------------------------------------------------------------------
                '会社 　           KAISYA
                '店　　　         CD
                'ストア名  　      NM

                '-------------------------------------------------------------------------------
                'SYOHN(商品)
                '-------------------------------------------------------------------------------
                '会社 　           KAISYA
                '店            　 TENPO
                'JANｺｰﾄﾞ  　      CD
                '商品名　          Name

                '-------------------------------------------------------------------------------
                'URTZT (仕入(Tmp))
                '-------------------------------------------------------------------------------
                '会社  　          KAISYA
                'セット日    　     S_DATE
                '店　             TENPO
                'レジ№  　        REGNO
                '売上区分 　       KUBN
                '客               KYAKU
                '伝№  　          DENP
                '伝票日付  　      DDATE  
                '行区分            DKUBN
                '行               GYO


                '-------------------------------------------------------------------------------
                '仕入区分            KYKSO

                '会社                KAISYA
                'メインKEY           MAIN
                'サブKEY             SUB
                '名称                NM

                '------------------------------------------------------------------------------- 

                '-----------
                '★URTZM(ヘッダー部)
                '-----------
                sql.Append("    ISNULL(um.KAISYA, 0) AS KAISYA, ")
                sql.Append("    ISNULL(um.S_DATE, 0) AS S_DATE, ")
                sql.Append("    ISNULL(um.TENPO, 0) AS TENPO, ")
                sql.Append("    ISNULL(tp.NM, '') AS TENPO_NM, ")
                sql.Append("    ISNULL(um.DDATE, 0) AS DDATE, ")
                sql.Append("    ISNULL(um.UTIME, 0) AS UTIME, ")
                sql.Append("    ISNULL(um.REGNO, 0) AS REGNO, ")
                sql.Append("    ISNULL(um.DENP, 0) AS DENP, ")
                sql.Append("    ISNULL(um.KUBN, 0) AS KUBN, ")
                ' Same mapping as Oracle's DECODE: 1 and 2 get names, and every other KUBN gets
                ' ''.
                sql.Append("    CASE um.KUBN WHEN 1 THEN '売上' WHEN 2 THEN '返品' ELSE '' END AS KUBN_NM, ")
                sql.Append("    ISNULL(um.KYAKU, 0) AS KYAKU, ")
                sql.Append("    ISNULL(um.TANTO, 0) AS TANTO, ")
                sql.Append("    ISNULL(um.GYO, 0) AS GYO, ")
                sql.Append("    ISNULL(um.JAN, 0) AS JAN, ")
                sql.Append("    ISNULL(ec.EOSCD, 0) AS EOSCD, ")
                sql.Append("    ISNULL(um.CLASS, 0) AS CLASS, ")
                sql.Append("    ISNULL(um.SIIRE, 0) AS SIIRE, ")
                sql.Append("    ISNULL(um.BUMON, 0) AS BUMON, ")
                sql.Append("    CASE WHEN um.JAN=0 THEN ISNULL(bm.NM, '') ELSE ISNULL(sh.NM, '未登録') END JAN_NM, ")
                sql.Append("    ISNULL(um.KOSU, 0) AS KOSU, ")
                sql.Append("    ISNULL(um.DKINS, 0) AS DKINS, ")
                sql.Append("    ISNULL(um.UKINS, 0) AS UKINS, ")
                sql.Append("    ISNULL(um.NEBKS, 0) AS NEBKS, ")
                sql.Append("    ISNULL(um.URKEIS, 0) AS URKEIS, ")
                sql.Append("    ISNULL(um.URKEI, 0) AS URKEI, ")
                sql.Append("    ISNULL(um.DKEI, 0) AS DKEI, ")

                '----------
                '★URTZT(仕入)
                '----------
                sql.Append("    ISNULL(ut.KYKSO, 0) AS KYKSO, ")

                sql.Append("    ISNULL(sn.NM, '') AS KYKSO_NM ")
                sql.Append("FROM ")
                sql.Append("    URTZM um ")

                'TENPO(店舗)
                sql.Append("LEFT OUTER JOIN TENPO tp ")
                sql.Append("ON (  tp.KAISYA = um.KAISYA ")
                sql.Append("AND   tp.CD = um.TENPO ) ")

                'EOSCD
                sql.Append("LEFT OUTER JOIN ( SELECT ")
                sql.Append("        KAISYA,TENPO,JAN,EOSCD ")
                sql.Append("    FROM ")
                sql.Append("        EOSCD ")
                sql.Append("    GROUP BY ")
                sql.Append("        KAISYA,TENPO,JAN,EOSCD ")
                sql.Append("    ) ec ")
                sql.Append("ON (  ec.KAISYA = um.KAISYA ")
                sql.Append("AND   ec.TENPO = um.TENPO ")
                sql.Append("AND   ec.JAN = um.JAN ) ")

                'BUMON(部門)
                sql.Append("LEFT OUTER JOIN BUMON bm ")
                sql.Append("ON ( bm.KAISYA = um.KAISYA ")
                sql.Append("AND  bm.CD = um.BUMON )  ")

                'SYOHN(商品)
                sql.Append("LEFT OUTER JOIN SYOHN sh ")
                sql.Append("ON ( sh.KAISYA = um.KAISYA ")
                sql.Append("AND  sh.TENPO = um.TENPO ")
                sql.Append("AND  sh.CD = um.JAN ) ")

                'URTZT (仕入(Tmp))
                sql.Append("INNER JOIN URTZT ut ")
                ' As in the Oracle branch, this inner join removes sales rows that have no URTZT
                ' row with GYO 1 and DKUBN 0.
                sql.Append("ON ( ut.KAISYA = um.KAISYA  ")
                sql.Append("AND  ut.S_DATE = um.S_DATE  ")
                sql.Append("AND  ut.TENPO = um.TENPO  ")
                sql.Append("AND  ut.REGNO = um.REGNO  ")
                sql.Append("AND  ut.KUBN = um.KUBN  ")
                sql.Append("AND  ut.KYAKU = um.KYAKU  ")
                sql.Append("AND  ut.DDATE = um.DDATE  ")
                sql.Append("AND  ut.DENP = um.DENP  ")
                sql.Append("AND  ut.GYO = 1  ")
                sql.Append("AND  ut.DKUBN = 0 )  ")

                '仕入区分(仮)
                sql.Append("LEFT OUTER JOIN SNAME sn ")
                sql.Append("ON ( sn.KAISYA = ut.KAISYA ")
                sql.Append("AND  sn.MAIN = 20 ")
                sql.Append("AND  sn.SUB = ut.KYKSO ")
                sql.Append("AND  sn.SUB <> 0 ) ")

                sql.Append("WHERE ")

                ' The WHERE clause matches the Oracle branch clause for clause; the outer join
                ' conditions live in the ON clauses above.
                If uriCriteria.type = CriteriaType.Key Then
                    sql.Append("    um.KAISYA=" & gintNowKaisya & " AND ")
                    sql.Append("    um.S_DATE=" & uriCriteria.urtzKey.intS_DATE & " AND ")
                    sql.Append("    um.TENPO=" & uriCriteria.urtzKey.intTENPO & " AND ")
                    sql.Append("    um.REGNO=" & uriCriteria.urtzKey.intREGNO & " AND ")
                    sql.Append("    um.KUBN=" & uriCriteria.urtzKey.intKUBN & " AND ")
                    sql.Append("    um.KYAKU=" & uriCriteria.urtzKey.lngKYAKU & " AND ")
                    sql.Append("    um.DDATE=" & uriCriteria.urtzKey.intDDATE & " AND ")
                    sql.Append("    um.DENP=" & uriCriteria.urtzKey.intDENP & " AND ")
                Else
                    ' Same start-point rule as Oracle: the same SETDATE with KOSTIME at or above
                    ' hms, or any later SETDATE.
                    sql.Append("    ((um.SETDATE=" & uriCriteria.ymd & " AND um.KOSTIME>=" & uriCriteria.hms & ") OR ")
                    sql.Append("    um.SETDATE>" & uriCriteria.ymd & ") AND ")
                End If
                sql.Append("    um.DELDATE = 0 AND ")

                sql.Append("    um.KUBN  IN ( 1 , 11 , 2 , 12 ) AND ")
                ' This is the last WHERE condition, so it has no trailing AND before ORDER BY.
                sql.Append("    um.MKUBN IN ( 0 , 1 ) ")


                sql.Append("ORDER BY ")
                sql.Append("    um.SETDATE, ")
                sql.Append("    um.KOSTIME, ")
                sql.Append("    um.S_DATE, ")
                sql.Append("    um.UTIME, ")
                sql.Append("    um.TENPO, ")
                sql.Append("    um.REGNO, ")
                sql.Append("    um.DENP, ")
                sql.Append("    um.GYO ")

            ' PostgreSQL form: COALESCE in place of NVL, with the same joins, filters and ordering
            ' as the SQL Server branch.
            Case clsCommDB.DBSetting.PostgreSQL
                '-------------------------------------------------------------------------------
                'URTZM(売上(Master))
                '-------------------------------------------------------------------------------
                sql.Append("SELECT ")

                '-------------------------------------------------------------------------------
                '会社   　         KAISYA
                '店　　　         TENPO
                'JANｺｰﾄﾞ  　      JAN
                'EOSｺｰﾄﾞ          EOSCD

                '-------------------------------------------------------------------------------
                'BUMON(部門)
                '-------------------------------------------------------------------------------
                '会社 　           KAISYA
                '部門             CD

                '-------------------------------------------------------------------------------
                'TENPO(店舗)
                '-------------------------------------------------------------------------------
                '会社 　           KAISYA
                '店　　　         CD
                'ストア名  　      NM

                '-------------------------------------------------------------------------------
                'SYOHN(商品)
                '-------------------------------------------------------------------------------
                '会社 　           KAISYA
                '店            　 TENPO
                'JANｺｰﾄﾞ  　      CD
                '商品名　          Name

                '-------------------------------------------------------------------------------
                'URTZT (仕入(Tmp))
                '-------------------------------------------------------------------------------
                '会社  　          KAISYA
                'セット日    　     S_DATE
                '店　             TENPO
                'レジ№  　        REGNO
                '売上区分 　       KUBN
                '客               KYAKU
                '伝№  　          DENP
                '伝票日付  　      DDATE  
                '行区分            DKUBN
                '行               GYO


                '-------------------------------------------------------------------------------
                '仕入区分            KYKSO

                '会社                KAISYA
                'メインKEY           MAIN
                'サブKEY             SUB
                '名称                NM

                '------------------------------------------------------------------------------- 

                '-----------
                '★URTZM(ヘッダー部)
                '-----------
                sql.Append("    COALESCE(um.KAISYA, 0) AS KAISYA, ")
                ' COALESCE gives the same 0 or '' defaults as the other dialects, so Write sees
                ' the same values.
                sql.Append("    COALESCE(um.S_DATE, 0) AS S_DATE, ")
                sql.Append("    COALESCE(um.TENPO, 0) AS TENPO, ")
                sql.Append("    COALESCE(tp.NM, '') AS TENPO_NM, ")
                sql.Append("    COALESCE(um.DDATE, 0) AS DDATE, ")
                sql.Append("    COALESCE(um.UTIME, 0) AS UTIME, ")
                sql.Append("    COALESCE(um.REGNO, 0) AS REGNO, ")
                sql.Append("    COALESCE(um.DENP, 0) AS DENP, ")
                sql.Append("    COALESCE(um.KUBN, 0) AS KUBN, ")
                sql.Append("    CASE um.KUBN WHEN 1 THEN '売上' WHEN 2 THEN '返品' ELSE '' END AS KUBN_NM, ")
                sql.Append("    COALESCE(um.KYAKU, 0) AS KYAKU, ")
                sql.Append("    COALESCE(um.TANTO, 0) AS TANTO, ")
                sql.Append("    COALESCE(um.GYO, 0) AS GYO, ")
                sql.Append("    COALESCE(um.JAN, 0) AS JAN, ")
                sql.Append("    COALESCE(ec.EOSCD, 0) AS EOSCD, ")
                sql.Append("    COALESCE(um.CLASS, 0) AS CLASS, ")
                sql.Append("    COALESCE(um.SIIRE, 0) AS SIIRE, ")
                sql.Append("    COALESCE(um.BUMON, 0) AS BUMON, ")
                sql.Append("    CASE WHEN um.JAN=0 THEN COALESCE(bm.NM, '') ELSE COALESCE(sh.NM, '未登録') END JAN_NM, ")
                sql.Append("    COALESCE(um.KOSU, 0) AS KOSU, ")
                sql.Append("    COALESCE(um.DKINS, 0) AS DKINS, ")
                sql.Append("    COALESCE(um.UKINS, 0) AS UKINS, ")
                sql.Append("    COALESCE(um.NEBKS, 0) AS NEBKS, ")
                sql.Append("    COALESCE(um.URKEIS, 0) AS URKEIS, ")
                sql.Append("    COALESCE(um.URKEI, 0) AS URKEI, ")
                sql.Append("    COALESCE(um.DKEI, 0) AS DKEI, ")

                '----------
                '★URTZT(仕入)
                '----------
                sql.Append("    COALESCE(ut.KYKSO, 0) AS KYKSO, ")

                sql.Append("    COALESCE(sn.NM, '') AS KYKSO_NM ")
                sql.Append("FROM ")
                sql.Append("    URTZM um ")

                'TENPO(店舗)
                sql.Append("LEFT OUTER JOIN TENPO tp ")
                sql.Append("ON (  tp.KAISYA = um.KAISYA ")
                sql.Append("AND   tp.CD = um.TENPO ) ")

                'EOSCD
                sql.Append("LEFT OUTER JOIN ( SELECT ")
                sql.Append("        KAISYA,TENPO,JAN,EOSCD ")
                sql.Append("    FROM ")
                sql.Append("        EOSCD ")
                sql.Append("    GROUP BY ")
                sql.Append("        KAISYA,TENPO,JAN,EOSCD ")
                sql.Append("    ) ec ")
                sql.Append("ON (  ec.KAISYA = um.KAISYA ")
                sql.Append("AND   ec.TENPO = um.TENPO ")
                sql.Append("AND   ec.JAN = um.JAN ) ")

                'BUMON(部門)
                sql.Append("LEFT OUTER JOIN BUMON bm ")
                sql.Append("ON ( bm.KAISYA = um.KAISYA ")
                sql.Append("AND  bm.CD = um.BUMON )  ")

                'SYOHN(商品)
                sql.Append("LEFT OUTER JOIN SYOHN sh ")
                sql.Append("ON ( sh.KAISYA = um.KAISYA ")
                sql.Append("AND  sh.TENPO = um.TENPO ")
                sql.Append("AND  sh.CD = um.JAN ) ")

                'URTZT (仕入(Tmp))
                sql.Append("INNER JOIN URTZT ut ")
                ' This inner join to URTZT limits the result in the same way as in the other two
                ' dialects.
                sql.Append("ON ( ut.KAISYA = um.KAISYA  ")
                sql.Append("AND  ut.S_DATE = um.S_DATE  ")
                sql.Append("AND  ut.TENPO = um.TENPO  ")
                sql.Append("AND  ut.REGNO = um.REGNO  ")
                sql.Append("AND  ut.KUBN = um.KUBN  ")
                sql.Append("AND  ut.KYAKU = um.KYAKU  ")
                sql.Append("AND  ut.DDATE = um.DDATE  ")
                sql.Append("AND  ut.DENP = um.DENP  ")
                sql.Append("AND  ut.GYO = 1  ")
                sql.Append("AND  ut.DKUBN = 0 )  ")

                '仕入区分(仮)
                sql.Append("LEFT OUTER JOIN SNAME sn ")
                sql.Append("ON ( sn.KAISYA = ut.KAISYA ")
                sql.Append("AND  sn.MAIN = 20 ")
                sql.Append("AND  sn.SUB = ut.KYKSO ")
                sql.Append("AND  sn.SUB <> 0 ) ")

                sql.Append("WHERE ")

                ' The filter values are pasted into the SQL text as numbers, so the query has the
                ' same shape in every dialect.
                If uriCriteria.type = CriteriaType.Key Then
                    sql.Append("    um.KAISYA=" & gintNowKaisya & " AND ")
                    sql.Append("    um.S_DATE=" & uriCriteria.urtzKey.intS_DATE & " AND ")
                    sql.Append("    um.TENPO=" & uriCriteria.urtzKey.intTENPO & " AND ")
                    sql.Append("    um.REGNO=" & uriCriteria.urtzKey.intREGNO & " AND ")
                    sql.Append("    um.KUBN=" & uriCriteria.urtzKey.intKUBN & " AND ")
                    sql.Append("    um.KYAKU=" & uriCriteria.urtzKey.lngKYAKU & " AND ")
                    sql.Append("    um.DDATE=" & uriCriteria.urtzKey.intDDATE & " AND ")
                    sql.Append("    um.DENP=" & uriCriteria.urtzKey.intDENP & " AND ")
                Else
                    sql.Append("    ((um.SETDATE=" & uriCriteria.ymd & " AND um.KOSTIME>=" & uriCriteria.hms & ") OR ")
                    sql.Append("    um.SETDATE>" & uriCriteria.ymd & ") AND ")
                End If
                sql.Append("    um.DELDATE = 0 AND ")

                sql.Append("    um.KUBN  IN ( 1 , 11 , 2 , 12 ) AND ")
                sql.Append("    um.MKUBN IN ( 0 , 1 ) ")


                sql.Append("ORDER BY ")
                sql.Append("    um.SETDATE, ")
                sql.Append("    um.KOSTIME, ")
                sql.Append("    um.S_DATE, ")
                sql.Append("    um.UTIME, ")
                sql.Append("    um.TENPO, ")
                sql.Append("    um.REGNO, ")
                sql.Append("    um.DENP, ")
                sql.Append("    um.GYO ")

        End Select

        ' A -1 from the execution helper is turned into Nothing; callers treat Nothing as failure
        ' and an empty table as no rows.
        If gobjURTZ.FncSQL_DataTable_EXEC(sql.ToString, dt) = -1 Then
            Return Nothing
        End If

        Return dt
    End Function

    ''' <summary>
    ''' Returns one row per tender code for a slip, with its SNAME name and the summed DATA1,
    ''' ordered by code. It returns Nothing when the query fails. Write reads only the first row's
    ''' code and name.
    ''' </summary>
    Private Function SelectTenderData(urtzKey As clsURTZ.ClsURTZ.Data_Key) As DataTable

        Dim dt As New DataTable
        Dim sql As New StringBuilder

        ' Same three-way dialect split as SelectUriData, with the same column names in each
        ' branch.
        Select Case gobjCommDB.Xml初期設定.XmlDB接続設定
            Case clsCommDB.DBSetting.Oracle,
            clsCommDB.DBSetting.OracleManaged
                sql.Append("SELECT ")
                ' TENDER_CD is the URTZT row type DKUBN; only values 1 through 20 pass the WHERE
                ' clause.
                sql.Append("    NVL(ut.DKUBN, 0) AS TENDER_CD, ")
                sql.Append("    NVL(sn.NM, '') AS TENDER_NM, ")
                ' DATA1 is summed over all rows with the same DKUBN. For example, two rows with
                ' DKUBN 3 and DATA1 values 500 and 300 give one row with KINGAKU 800.
                sql.Append("    SUM(NVL(ut.DATA1, 0)) AS KINGAKU ")
                sql.Append("FROM ")
                sql.Append("    URTZT ut, ")
                sql.Append("    SNAME sn ")
                sql.Append("WHERE ")
                sql.Append("    ut.KAISYA=" & urtzKey.intKAISYA & " AND ")
                sql.Append("    ut.S_DATE=" & urtzKey.intS_DATE & " AND ")
                sql.Append("    ut.TENPO=" & urtzKey.intTENPO & " AND ")
                sql.Append("    ut.REGNO=" & urtzKey.intREGNO & " AND ")
                sql.Append("    ut.KUBN=" & urtzKey.intKUBN & " AND ")
                sql.Append("    ut.DENP=" & urtzKey.intDENP & " AND ")
                ' Only DKUBN 1 to 20 counts as tender here, while SelectUriData's URTZT join uses
                ' the DKUBN 0 row, so the two queries read different URTZT rows.
                sql.Append("    ut.DKUBN BETWEEN 1 AND 20 AND ")
                sql.Append("    ut.DELDATE = 0 AND ")
                sql.Append("    sn.KAISYA(+)=ut.KAISYA AND ")
                ' Tender names come from SNAME under MAIN 7, and the outer join keeps a tender
                ' even when it has no name.
                sql.Append("    sn.MAIN(+)=7 AND ")
                sql.Append("    sn.SUB(+)=ut.DKUBN ")
                ' Grouping by the name as well as the code is needed because the name is selected;
                ' each DKUBN still matches at most one name per company.
                sql.Append("GROUP BY ")
                sql.Append("    ut.DKUBN, sn.NM ")
                ' Ascending order is what lets Write pick the lowest tender code by taking the
                ' first row.
                sql.Append("ORDER BY ")
                sql.Append("    TENDER_CD ")
            Case clsCommDB.DBSetting.SQLServer
                sql.Append("SELECT ")
                sql.Append("    ISNULL(ut.DKUBN, 0) AS TENDER_CD, ")
                sql.Append("    ISNULL(sn.NM, '') AS TENDER_NM, ")
                sql.Append("    SUM(ISNULL(ut.DATA1, 0)) AS KINGAKU ")
                sql.Append("FROM ")
                sql.Append("    URTZT ut ")

                'SNAME
                sql.Append("LEFT OUTER JOIN SNAME sn ")
                ' Same SNAME lookup as the Oracle branch, written as an explicit LEFT OUTER JOIN.
                sql.Append("ON (  sn.KAISYA =ut.KAISYA ")
                sql.Append("AND   sn.MAIN =7 ")
                sql.Append("AND   sn.SUB =ut.DKUBN ) ")

                sql.Append("WHERE ")
                sql.Append("    ut.KAISYA=" & urtzKey.intKAISYA & " AND ")
                sql.Append("    ut.S_DATE=" & urtzKey.intS_DATE & " AND ")
                sql.Append("    ut.TENPO=" & urtzKey.intTENPO & " AND ")
                sql.Append("    ut.REGNO=" & urtzKey.intREGNO & " AND ")
                sql.Append("    ut.KUBN=" & urtzKey.intKUBN & " AND ")
                sql.Append("    ut.DENP=" & urtzKey.intDENP & " AND ")
                sql.Append("    ut.DKUBN BETWEEN 1 AND 20 AND ")
                sql.Append("    ut.DELDATE = 0 ")

                sql.Append("GROUP BY ")
                sql.Append("    ut.DKUBN, sn.NM ")
                sql.Append("ORDER BY ")
                sql.Append("    TENDER_CD ")
            ' PostgreSQL form with COALESCE, otherwise the same as the SQL Server branch.
            Case clsCommDB.DBSetting.PostgreSQL
                sql.Append("SELECT ")
                sql.Append("    COALESCE(ut.DKUBN, 0) AS TENDER_CD, ")
                sql.Append("    COALESCE(sn.NM, '') AS TENDER_NM, ")
                sql.Append("    SUM(COALESCE(ut.DATA1, 0)) AS KINGAKU ")
                sql.Append("FROM ")
                sql.Append("    URTZT ut ")

                'SNAME
                sql.Append("LEFT OUTER JOIN SNAME sn ")
                sql.Append("ON (  sn.KAISYA =ut.KAISYA ")
                sql.Append("AND   sn.MAIN =7 ")
                sql.Append("AND   sn.SUB =ut.DKUBN ) ")

                sql.Append("WHERE ")
                sql.Append("    ut.KAISYA=" & urtzKey.intKAISYA & " AND ")
                sql.Append("    ut.S_DATE=" & urtzKey.intS_DATE & " AND ")
                sql.Append("    ut.TENPO=" & urtzKey.intTENPO & " AND ")
                sql.Append("    ut.REGNO=" & urtzKey.intREGNO & " AND ")
                sql.Append("    ut.KUBN=" & urtzKey.intKUBN & " AND ")
                sql.Append("    ut.DENP=" & urtzKey.intDENP & " AND ")
                sql.Append("    ut.DKUBN BETWEEN 1 AND 20 AND ")
                sql.Append("    ut.DELDATE = 0 ")

                sql.Append("GROUP BY ")
                sql.Append("    ut.DKUBN, sn.NM ")
                sql.Append("ORDER BY ")
                sql.Append("    TENDER_CD ")
        End Select

        ' The same -1 check as SelectUriData; Write answers Nothing by adding three empty tender
        ' fields.
        If gobjURTZ.FncSQL_DataTable_EXEC(sql.ToString, dt) = -1 Then
            Return Nothing
        End If

        Return dt
    End Function
End Class
