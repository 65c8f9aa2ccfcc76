Imports System.Data.Common
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization
Imports Npgsql

Namespace clsCommDB

    ''' <summary>Kind of database in XmlDB接続設定; the shipped settings use PostgreSQL.</summary>
    Public Enum DBSetting As Integer
        ''' <summary>
        ''' XmlDB接続設定 is an Integer that XmlSerializer writes as a number, so these values are what
        ''' settings files store and must keep their numbers.
        ''' </summary>
        Oracle = 0
        OracleManaged = 1
        SQLServer = 2
        PostgreSQL = 3
    End Enum

    ''' <summary>The same setting as seen by clsHTTZM: its MySql branches are the ANSI ones.</summary>
    Public Enum enmXmlDB接続設定 As Integer
        オラクル = 0
        オラクルデバック = 1
        ''' <summary>
        ''' The same stored integer is read through both enums: 2 is SQLServer there and MySql here,
        ''' and the default 3 (PostgreSQL) reads here as MySqlデバック.
        ''' </summary>
        MySql = 2
        MySqlデバック = 3
    End Enum

    ''' <summary>
    ''' The session shared by the program and every table class: settings from INI\, the open
    ''' connection, the system date and the numbering counters, and the error log.
    ''' </summary>
    Public Class mclsCommDB

        Private Const C_SETTING_FILE As String = "CommDB.xml"

        ''' <summary>Settings read from INI\CommDB.xml by pfc共通開始.</summary>
        Public Class XmlInitSetting
            ''' <summary>
            ''' These initial values stay in force for any element the XML file leaves out, and all
            ''' of them remain in Xml初期設定 when pfc共通開始 fails, because it replaces the object only
            ''' after a successful read.
            ''' </summary>
            Public XmlDB接続設定 As Integer = DBSetting.PostgreSQL
            Public XmlDBHost As String = "localhost"
            ''' <summary>
            ''' The port is kept as text and pfcDBOpen converts it with CInt inside its Try, so a
            ''' non-numeric port ends as a logged False rather than an exception.
            ''' </summary>
            Public XmlDBPort As String = "5432"
            Public XmlDBName As String = ""
            Public XmlDBUser As String = ""
            Public XmlDBPassword As String = ""
            ''' <summary>
            ''' Flags and codes are held as strings the way the file carries them, for example "0"
            ''' or "False", so each user converts them itself.
            ''' </summary>
            Public Xml会社 As String = "1"
            Public Xml会社選択 As String = ""
            Public Xml店舗 As String = "0"
            Public Xml名称 As String = ""
            Public Xml端末 As String = "1"
            Public Xml端末名称 As String = ""
            Public Xml担当者 As String = "0"
            Public Xml複数起動 As String = "0"
            Public Xmlオラクル As String = ""
            Public XmlCSV_READ_PATH As String = ""
            Public XmlCSV_READ_PATHLast As String = ""
            Public XmlCSV_READ_Last As String = "0"
            Public XmlCSV_WRITE_PATH As String = ""
            Public XmlCSV_WRITE_PATHLast As String = ""
            Public XmlCSV_WRITE_Last As String = "0"
            Public XmlEXCEL_PATH As String = ""
            Public XmlPDF_PATH As String = ""
            Public XmlLOG_PATH As String = ""
            Public XmlLOG As String = ""
            Public Xml端末Level As String = "0"
            Public Xml担当Level As String = "0"
            Public XmlメンテMode As String = "0"
            Public Xml実行チェック As String = "False"
            Public XmlSuperPassWord As String = "0"
            Public XmlPrintNo As String = "0"
            Public Xml検索 As String = "0"
            Public Xml処理店舗 As String = "0"
            Public Xml週開始曜日 As String = "0"
            Public Xmlプリンター As String = ""
            Public Xml合計検証 As String = "0"
            Public Xml複数実行 As String = "0"
            Public Xml履歴実行 As String = "0"
            Public XmlMATE As String = "1"
            Public Xml発仕分配 As String = "0"
            Public Xml伝票変更Pass As String = "0"
            Public Xml伝票削除Pass As String = "0"
            Public Xml下代表示 As String = "0"
        End Class

        ''' <summary>
        ''' Table classes keep their own reference through SetCommConnection, so they must be given
        ''' this connection after pfcDBOpen has set it; a later pfcDBOpen does not change the
        ''' references they already hold.
        ''' </summary>
        Public CommConnection As DbConnection
        Public Xml初期設定 As New XmlInitSetting
        ''' <summary>
        ''' The program sets this before pfc共通開始: it is the base of INI\ and, until mstrSYSTEM_DIR
        ''' is set, of the Log folder.
        ''' </summary>
        Public mstrPATH As String = ""
        Public mstrSYSTEM_DIR As String = ""
        ''' <summary>
        ''' Here it is only ever reset, by psb共通終了.
        ''' </summary>
        Public mblnMsgBox禁止 As Boolean = False

        ''' <summary>
        ''' Times before 10:00 lose their leading zero, so 09:05:07 is stored as 90507.
        ''' </summary>
        Public mintSYSDATE As Integer
        Public mintSYSDATE_Time As Integer
        ''' <summary>
        ''' Each counter is filled by its pfcGet…SEQ_999 sub and is 0 after a failed fetch, because
        ''' fncNextVal returns 0 on any error.
        ''' </summary>
        Public mintIdotzSEQ_999 As Integer
        Public mintSirtzSEQ_999 As Integer
        Public mintLabelSEQ_999 As Integer

        ''' <summary>
        ''' Reads &lt;mstrPATH&gt;\INI\CommDB.xml into Xml初期設定 and sets mstrSYSTEM_DIR to mstrPATH.
        ''' False when the file is missing or unreadable.
        ''' </summary>
        Public Function pfc共通開始(ByVal blnFlag As Boolean) As Boolean
            Dim strFile As String = Path.Combine(Path.Combine(mstrPATH, "INI"), C_SETTING_FILE)
            Try
                ' Using closes the file even when Deserialize throws on malformed XML.
                Using sr As New StreamReader(strFile, Encoding.UTF8)
                    Xml初期設定 = CType(New XmlSerializer(GetType(XmlInitSetting)).Deserialize(sr), XmlInitSetting)
                End Using
            Catch ex As Exception
                ' Returning here leaves mstrSYSTEM_DIR and the system date untouched.
                Return False
            End Try
            ' It is set only after a good read, so log lines written before this go under mstrPATH
            ' instead.
            mstrSYSTEM_DIR = mstrPATH
            pfcGetSysdate()
            Return True
        End Function

        ''' <summary>Opens CommConnection on the PostgreSQL server of the settings. False when it can't.</summary>
        Public Function pfcDBOpen() As Boolean
            Try
                ' The builder quotes values, so a password or name containing ';' or '=' cannot
                ' split the connection string.
                Dim csb As New NpgsqlConnectionStringBuilder
                csb.Host = Xml初期設定.XmlDBHost
                csb.Port = CInt(Xml初期設定.XmlDBPort)
                csb.Database = Xml初期設定.XmlDBName
                csb.Username = Xml初期設定.XmlDBUser
                csb.Password = Xml初期設定.XmlDBPassword
                ' CommConnection is replaced before Open, so if Open throws it holds the new,
                ' unopened connection.
                CommConnection = New NpgsqlConnection(csb.ConnectionString)
                CommConnection.Open()
            Catch ex As Exception
                psbログ出力ERR("clsCommDB", "pfcDBOpen " & ex.Message, Nothing)
                Return False
            End Try
            ' The date is refreshed again so that it reflects the moment the connection was
            ' opened.
            pfcGetSysdate()
            Return True
        End Function

        ''' <summary>Sets mintSYSDATE (yyyyMMdd) and mintSYSDATE_Time (HHmmss) from the clock.</summary>
        Public Sub pfcGetSysdate()
            ' Date and time come from a single clock read; two reads around midnight could pair
            ' the old date with 000000.
            Dim dtNow As DateTime = DateTime.Now
            mintSYSDATE = CInt(dtNow.ToString("yyyyMMdd"))
            mintSYSDATE_Time = CInt(dtNow.ToString("HHmmss"))
        End Sub

        Public Sub pfcGetIdotzSEQ_999()
            mintIdotzSEQ_999 = fncNextVal("idotz_seq")
        End Sub

        Public Sub pfcGetSirtzSEQ_999()
            mintSirtzSEQ_999 = fncNextVal("sirtz_seq")
        End Sub

        Public Sub pfcGetLabelSEQ_999()
            mintLabelSEQ_999 = fncNextVal("label_seq")
        End Sub

        ''' <summary>Next number of a counter kept in the database; 0 when it can't be had.</summary>
        Private Function fncNextVal(ByVal strSeq As String) As Integer
            Try
                Using cmd As DbCommand = CommConnection.CreateCommand()
                    ' Casting the bound text to regclass lets the sequence name travel as a
                    ' parameter instead of being pasted into the SQL; in PostgreSQL a number taken
                    ' by nextval is not given back on rollback.
                    cmd.CommandText = "SELECT nextval(CAST(@seq AS regclass))"
                    Dim prm As DbParameter = cmd.CreateParameter()
                    prm.ParameterName = "seq"
                    prm.Value = strSeq
                    cmd.Parameters.Add(prm)
                    ' nextval returns a bigint, so a value above Integer.MaxValue makes CInt
                    ' throw, which the Catch turns into 0.
                    Return CInt(cmd.ExecuteScalar())
                End Using
            Catch ex As Exception
                psbログ出力ERR("clsCommDB", "nextval " & strSeq & " " & ex.Message, Nothing)
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' objUnknown is ignored; Err and ErrLog entries differ only in the file-name prefix.
        ''' </summary>
        Public Sub psbログ出力ERR(ByVal strPGMID As String, ByVal strMsg As String, ByVal objUnknown As Object)
            subWriteLog("Err", strPGMID, strMsg)
        End Sub

        Public Sub psbログ出力ERR_LOG(ByVal strPGMID As String, ByVal strMsg As String, ByVal objUnknown As Object)
            subWriteLog("ErrLog", strPGMID, strMsg)
        End Sub

        ''' <summary>Appends one line to Log\&lt;kind&gt;_yyyyMMdd.log; never throws.</summary>
        Private Sub subWriteLog(ByVal strKind As String, ByVal strPGMID As String, ByVal strMsg As String)
            Try
                ' If mstrSYSTEM_DIR and mstrPATH are both empty, Path.Combine gives the relative
                ' "Log", which lands under the process's current directory.
                Dim strDir As String = Path.Combine(If(mstrSYSTEM_DIR = "", mstrPATH, mstrSYSTEM_DIR), "Log")
                Directory.CreateDirectory(strDir)
                ' The file name and the time stamp are read from the clock separately, so a line
                ' written right at midnight can carry the next day's stamp in the previous day's
                ' file.
                File.AppendAllText(Path.Combine(strDir, strKind & "_" & DateTime.Now.ToString("yyyyMMdd") & ".log"), _
                                   DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss") & vbTab & strPGMID & vbTab & strMsg & vbCrLf, Encoding.UTF8)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>Ends what pfc共通開始 began: the connection is closed by the program itself.</summary>
        Public Sub psb共通終了()
            mblnMsgBox禁止 = False
        End Sub

    End Class

End Namespace
