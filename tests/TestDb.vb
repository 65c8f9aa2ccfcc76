Imports System.Data.Common

''' <summary>
''' The test database: the cluster that scripts/check.sh starts on FRMHANDY_PGPORT, reached through
''' a settings folder of the program's own kind (INI\CommDB.xml) made in a temp folder.
''' </summary>
Public Module TestDb

    Public ReadOnly Property Port As String
        Get
            Return If(Environment.GetEnvironmentVariable("FRMHANDY_PGPORT"), "55432")
        End Get
    End Property

    ''' <summary>A new temp folder holding INI\CommDB.xml for the test database.</summary>
    Public Function MakeSettingsDir() As String
        Dim strDir As String = Path.Combine(Path.GetTempPath(), "frmhandy_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(strDir, "INI"))
        File.WriteAllText(Path.Combine(strDir, "INI", "CommDB.xml"), _
            "<?xml version=""1.0"" encoding=""utf-8""?><XmlInitSetting>" & _
            "<XmlDB接続設定>3</XmlDB接続設定><XmlDBHost>localhost</XmlDBHost><XmlDBPort>" & Port & "</XmlDBPort>" & _
            "<XmlDBName>frmhandy</XmlDBName><XmlDBUser>postgres</XmlDBUser><Xml会社>1</Xml会社><Xml店舗>1</Xml店舗>" & _
            "<Xml端末>1</Xml端末><XmlMATE>1</XmlMATE></XmlInitSetting>")
        Return strDir
    End Function

    ''' <summary>A started and opened session on the test database.</summary>
    Public Function OpenCommDB() As clsCommDB.mclsCommDB
        Dim objDB As New clsCommDB.mclsCommDB
        objDB.mstrPATH = MakeSettingsDir()
        If Not objDB.pfc共通開始(True) OrElse Not objDB.pfcDBOpen() Then Throw New Exception("test database not reachable on port " & Port)
        Return objDB
    End Function

    ''' <summary>Runs SQL text on the session's connection (test setup and read-back only).</summary>
    Public Sub Exec(ByVal objDB As clsCommDB.mclsCommDB, ByVal strSQL As String)
        Using cmd As DbCommand = objDB.CommConnection.CreateCommand()
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(ByVal objDB As clsCommDB.mclsCommDB, ByVal strSQL As String) As Object
        Using cmd As DbCommand = objDB.CommConnection.CreateCommand()
            cmd.CommandText = strSQL
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Module
