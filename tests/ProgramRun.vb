''' <summary>
''' The program as a user runs it: a copy of the built program in a temp folder with INI\CommDB.xml
''' on the test database and the shipped INI\Handy_B.xml, started under Mono (MONO_IOMAP=all) on the
''' test screen. Its Handy folder is &lt;dir&gt;\Handy.
''' </summary>
Public Module ProgramRun

    ''' <summary>Field widths of an HT line in the shipped Handy_B.xml, in HtFldNum order.</summary>
    Public ReadOnly HtWidths As Integer() = {2, 4, 3, 8, 13, 7, 6, 6, 5, 6, 6, 9, 9, 1, 1, 10, 13, 16}

    Public Function MakeProgramDir() As String
        Dim strBin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim strDir As String = MakeSettingsDir()
        For Each strFile As String In Directory.GetFiles(strBin)
            File.Copy(strFile, Path.Combine(strDir, Path.GetFileName(strFile)))
        Next
        File.Copy(Path.Combine(strBin, "INI", "Handy_B.xml"), Path.Combine(strDir, "INI", "Handy_B.xml"))
        Directory.CreateDirectory(Path.Combine(strDir, "Handy"))
        Return strDir
    End Function

    ''' <summary>Runs FrmHandyGARTERA.exe with the arguments and waits for it to end (2 minutes at most).</summary>
    Public Sub RunProgram(ByVal strDir As String, ByVal ParamArray strArgs() As String)
        Dim psi As New ProcessStartInfo("mono", "FrmHandyGARTERA.exe " & String.Join(" ", strArgs))
        psi.WorkingDirectory = strDir
        psi.UseShellExecute = False
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        psi.EnvironmentVariables("LANG") = "ja_JP.SJIS"
        ' The program is a single instance per temp folder (its pipe lives there): a folder of
        ' its own lets runs of other checkouts go on beside it.
        psi.EnvironmentVariables("TMPDIR") = Directory.CreateDirectory(Path.Combine(strDir, "tmp")).FullName
        Using p As Process = Process.Start(psi)
            If Not p.WaitForExit(120000) Then
                p.Kill()
                Throw New TimeoutException("FrmHandyGARTERA.exe did not end")
            End If
        End Using
    End Sub

    ''' <summary>Sets XmlMATE 2 in the program copy's INI\CommDB.xml.</summary>
    Public Sub UseMate2(ByVal strDir As String)
        Dim strIni As String = Path.Combine(strDir, "INI", "CommDB.xml")
        File.WriteAllText(strIni, File.ReadAllText(strIni).Replace("<XmlMATE>1</XmlMATE>", "<XmlMATE>2</XmlMATE>"))
    End Sub

    ''' <summary>An HT line: each field padded (numbers with leading zeros, text with trailing spaces) to its width.</summary>
    Public Function HtLine(ByVal ParamArray strFields() As String) As String
        Dim sb As New Text.StringBuilder
        For i As Integer = 0 To HtWidths.Length - 1
            Dim strField As String = If(i < strFields.Length, strFields(i), "")
            If strField <> "" AndAlso strField.All(Function(c) Char.IsDigit(c)) Then
                sb.Append(strField.PadLeft(HtWidths(i), "0"c))
            Else
                sb.Append(strField.PadRight(HtWidths(i)))
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Writes a file into the program's Handy folder (Shift_JIS, CR LF).</summary>
    Public Sub PutHandyFile(ByVal strDir As String, ByVal strName As String, ByVal ParamArray strLines() As String)
        File.WriteAllText(Path.Combine(strDir, "Handy", strName), String.Join(vbCrLf, strLines) & vbCrLf, Text.Encoding.GetEncoding("Shift_JIS"))
    End Sub

    ''' <summary>
    ''' Clears company 1 (the company of the program's settings) in every table, keeping only its
    ''' SYSTM row as the schema seeds it, so each program test starts from the shipped database.
    ''' </summary>
    Public Sub ResetCompany1(ByVal objDB As clsCommDB.mclsCommDB)
        Using cmd As Common.DbCommand = objDB.CommConnection.CreateCommand()
            cmd.CommandText = "SELECT table_name FROM information_schema.columns WHERE column_name = 'kaisya' AND table_schema = 'public'"
            Dim lstTables As New List(Of String)
            Using dr As Common.DbDataReader = cmd.ExecuteReader()
                While dr.Read()
                    lstTables.Add(dr.GetString(0))
                End While
            End Using
            For Each strTable As String In lstTables
                Exec(objDB, "DELETE FROM " & strTable & " WHERE KAISYA = 1")
            Next
        End Using
        Exec(objDB, "INSERT INTO SYSTM (KAISYA, HASU, SIDENGYO, IDDENGYO, TADENGYO) VALUES (1, 2, 100, 100, 100)")
    End Sub

End Module
