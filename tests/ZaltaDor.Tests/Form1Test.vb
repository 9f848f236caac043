' Form1's jobs on a real, shown Form1, against the PostgreSQL database of the tests' App.config.
Public Class Form1Test
    Implements IDisposable

    Private ReadOnly Sorgente As String = Configuration.ConfigurationManager.AppSettings("CartellaSorgenteXML_CSV")
    Private ReadOnly Locale As String = Configuration.ConfigurationManager.AppSettings("CartellaLocaleXML_CSV")
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own Form1, which Dispose
    ''' closes.
    ''' </summary>
    Private ReadOnly Form As New Form1

    Public Sub New()
        ' Relative paths, such as Cassaedile.xml in Importa and in the File.Copy calls, are then
        ' read from the test output folder.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        ' Both folders are deleted and recreated, so no file left by an earlier test can be found
        ' or block a copy.
        For Each Cartella In {Sorgente, Locale}
            If Directory.Exists(Cartella) Then Directory.Delete(Cartella, True)
            Directory.CreateDirectory(Cartella)
        Next
        ' Every table the tests fill is emptied before each test; tables that are only read, such
        ' as ateco_istat, keep their rows.
        For Each Tabella In {"ce_import_filtro", "anagrafica_imprese", "a_imprese_a_istat", "contatti_imprese", "cassa_edile",
                             "a_imprese_a_territoriali", "date_imprese", "pe_persone", "a_imprese_persone"}
            Valori("delete from " & Tabella)
        Next
        Form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
    End Sub

    ''' <summary>
    ''' Opens a new connection for each call and returns the first column of every row. Parameters
    ''' are named p0, p1 and so on, in the order given, to match :p0, :p1 in the SQL. A delete or an
    ''' update gives an empty list.
    ''' </summary>
    Private Function Valori(ByVal Sql As String, ByVal ParamArray Parametri() As Object) As List(Of Object)
        Dim Risultato As New List(Of Object)
        Using Connessione As New NpgsqlConnection(Configuration.ConfigurationManager.AppSettings("dbConn.ConnectionString"))
            Connessione.Open()
            Dim Comando As New NpgsqlCommand(Sql, Connessione)
            For i As Integer = 0 To Parametri.Length - 1
                Comando.Parameters.AddWithValue("p" & i, Parametri(i))
            Next
            Using Lettore = Comando.ExecuteReader()
                While Lettore.Read()
                    Risultato.Add(Lettore(0))
                End While
            End Using
        End Using
        Return Risultato
    End Function

    Private Function Log() As String
        ' The log is read as ISO-8859-1 rather than with File's default UTF-8.
        Return File.ReadAllText(Locale & "log.txt", Text.Encoding.GetEncoding("iso-8859-1"))
    End Function

    ' Presses the button, closing each message box it opens; returns how many it opened.
    Private Function Premi(ByVal Pulsante As Button) As Integer
        Dim Chiusi As Integer = 0
        ' The Timer ticks on the UI thread only while messages are pumped, that is, inside the
        ' modal loop of a box the click opens. Each tick closes every open form except Form.
        ' ToArray copies the list first, because closing a form removes it from
        ' Application.OpenForms during the loop.
        Dim Chiudi As New Timer With {.Interval = 100}
        AddHandler Chiudi.Tick, Sub()
                                    For Each Finestra In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Form).ToArray()
                                        Finestra.Close()
                                        Chiusi += 1
                                    Next
                                End Sub
        Chiudi.Start()
        Pulsante.PerformClick()
        ' Disposing stops the timer, so it can't close forms that a later call opens.
        Chiudi.Dispose()
        Return Chiusi
    End Function

    ' The two companies of examples/CassaEdile, imported with Button4.
    Private Sub Importa()
        ' File.Copy throws if the target exists, so Importa works only once per test, right after
        ' the constructor has emptied Locale.
        File.Copy("Cassaedile.xml", Locale & "Cassaedile.xml")
        File.Copy("CassaedileSchema.xml", Locale & "CassaedileSchema.xml")
        Form.Button4.PerformClick()
    End Sub

    ' The same, then passed through Button1.
    Private Sub Registra()
        Importa()
        Premi(Form.Button1)
    End Sub

    <Fact>
    Public Sub AvvioApreForm1()
        ' Passes if the program is still running after five seconds rather than having ended or
        ' failed at start; Kill then ends it.
        Using Programma = Diagnostics.Process.Start("mono", """" & GetType(Form1).Assembly.Location & """")
            Assert.False(Programma.WaitForExit(5000))
            Programma.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub Button2ScriveNelLog()
        ' Points the form at Locale, which is where Log reads log.txt.
        Form.CartellaLocaleXML_CSV = Locale
        Form.Button2.PerformClick()
        Assert.Contains("Inizio importazione cassa edile nel db", Log())
    End Sub

    <Fact>
    Public Sub Button3SpostaIFileOSegnalaCheMancano()
        ' Sorgente gets the two XML files, a CSV and its own log.txt, while Locale holds a stale
        ' Cassaedile.xml that must be overwritten.
        File.Copy("Cassaedile.xml", Sorgente & "Cassaedile.xml")
        File.Copy("CassaedileSchema.xml", Sorgente & "CassaedileSchema.xml")
        File.WriteAllText(Sorgente & "CassaEdile.csv", "1001;EDILIZIA ROSSI S.R.L.")
        File.WriteAllText(Sorgente & "log.txt", "log della cartella di origine")
        File.WriteAllText(Locale & "Cassaedile.xml", "importazione precedente")
        Assert.Equal(1, Premi(Form.Button3))
        ' After one box, Sorgente must be empty, the local XML must equal the source copy, and the
        ' local log must contain the source log's text.
        Assert.Empty(Directory.GetFiles(Sorgente))
        Assert.Equal(File.ReadAllText("Cassaedile.xml"), File.ReadAllText(Locale & "Cassaedile.xml"))
        Assert.Contains("log della cartella di origine", Log())
        Assert.True(File.Exists(Locale & "Cassaedile.xml") AndAlso File.Exists(Locale & "CassaedileSchema.xml") AndAlso File.Exists(Locale & "CassaEdile.csv"))
        Assert.Contains(" - inizio copia : ", Log())
        Assert.Contains(" - fine copia : ", Log())

        ' A second click finds Sorgente empty, so the missing-file line must be logged with the
        ' full source path.
        Premi(Form.Button3)
        Assert.Contains(" - Fil non trovato : " & Sorgente & "Cassaedile.xml", Log())
    End Sub

    <Fact>
    Public Sub Button4SostituisceLImportazionePrecedente()
        Importa()
        Assert.Equal({"1001", "1002"}, Valori("select imc_codiceditta from ce_import_filtro order by 1"))
        Assert.Equal({"EDILIZIA ROSSI S.R.L.", "COSTRUZIONI VERDI SNC"}, Valori("select imc_ragionesociale from ce_import_filtro order by imc_codiceditta"))

        ' Renaming 1001 to 1003 and importing again must leave only 1002 and 1003, so the earlier
        ' rows must be deleted rather than kept alongside the new ones.
        File.WriteAllText(Locale & "Cassaedile.xml", File.ReadAllText("Cassaedile.xml").Replace("1001", "1003"))
        Form.Button4.PerformClick()
        Assert.Equal({"1002", "1003"}, Valori("select imc_codiceditta from ce_import_filtro order by 1"))
    End Sub

    <Fact>
    Public Sub Button1RegistraLeNuoveImpreseEConfrontaLeRegistrate()
        Registra()
        ' After the first Button1 pass, both rows are marked A and their data reach the registry
        ' tables checked below.
        Assert.Equal({"A", "A"}, Valori("select imc_impresa_accettata from ce_import_filtro order by imc_codiceditta"))
        Assert.Equal({"COSTRUZIONI VERDI SNC", "EDILIZIA ROSSI S.R.L."}, Valori("select ani_ragione_sociale from anagrafica_imprese order by 1"))
        Assert.Equal({"06123456", "06123457", "06654321", "info@edrossi.it"}, Valori("select coi_valore_contatto from contatti_imprese order by 1"))
        Assert.Equal({"41.20.00"}, Valori("select ais_codice from a_imprese_a_istat, ateco_istat where aiai_ais_id=ais_id"))
        Assert.Equal({"MARIO ROSSI"}, Valori("select per_nome from pe_persone, a_imprese_persone where aniper_per_id=per_id and aniper_qua_id=:p0", 1))
        Assert.Equal({"1002"}, Valori("select ce_num_cassa_edile from cassa_edile where ce_data_sospensione is not null"))
        ' PostgreSQL returns count(*) as a 64-bit integer, hence 2L.
        Assert.Equal({2L, 2L}, {Valori("select count(*) from a_imprese_a_territoriali")(0), Valori("select count(*) from date_imprese where date_data=current_date")(0)})

        Premi(Form.Button1)
        ' A second pass over the same, already registered rows must mark both S.
        Assert.Equal({"S", "S"}, Valori("select imc_impresa_accettata from ce_import_filtro order by imc_codiceditta"))
        ' The distinct concatenation gives the single row NNN only when all three flags are N on
        ' every row.
        Assert.Equal({"NNN"}, Valori("select distinct imc_flg_ultima_denunciainviata || imc_flg_dataiscrizione_ce || imc_flg_sedelegale_tel from ce_import_filtro"))

        ' Changing only the city of 1001 must make the next pass mark it N with its city flag S,
        ' while 1002 stays S and the cap flag stays N on both.
        Valori("update ce_import_filtro set imc_sedelegale_citta=:p0 where imc_codiceditta=:p1", "MILANO", "1001")
        Premi(Form.Button1)
        Assert.Equal({"N", "S"}, Valori("select imc_impresa_accettata from ce_import_filtro order by imc_codiceditta"))
        Assert.Equal({"S", "N"}, Valori("select imc_flg_sedelegale_citta from ce_import_filtro order by imc_codiceditta"))
        Assert.Equal({"N", "N"}, Valori("select imc_flg_sedelegale_cap from ce_import_filtro order by imc_codiceditta"))
    End Sub

    <Fact>
    Public Sub Button1SegnaEQuandoLInserimentoFallisce()
        Importa()
        ' A non-numeric worker count for 1002 makes its insert fail. The pass must show one box,
        ' mark that row E, leave 1001 at A and register only 1001.
        Valori("update ce_import_filtro set imc_operai=:p0 where imc_codiceditta=:p1", "molti", "1002")
        Assert.Equal(1, Premi(Form.Button1))
        Assert.Equal({"A", "E"}, Valori("select imc_impresa_accettata from ce_import_filtro order by imc_codiceditta"))
        Assert.Equal({"EDILIZIA ROSSI S.R.L."}, Valori("select ani_ragione_sociale from anagrafica_imprese"))

        ' Corrected, with a legal form missing from forma_giuridica_impresa: registered once, with no legal form.
        Valori("update ce_import_filtro set imc_operai=:p0, imc_naturagiuridica=:p1 where imc_codiceditta=:p2", "2", "COOPERATIVA", "1002")
        Premi(Form.Button1)
        ' Descending name order puts EDILIZIA ROSSI first, with legal form id 1, and COSTRUZIONI
        ' VERDI second, with none. Valori bypasses the stub's rewriting, so the literal '' stays
        ' an empty string instead of turning into NULL.
        Assert.Equal({"1", ""}, Valori("select coalesce(ani_fgi_id::text, '') from anagrafica_imprese order by ani_ragione_sociale desc"))
    End Sub

    <Fact>
    Public Sub VerificaCassaEdileUnisceContattiERappresentanteSePresenti()
        Registra()
        ' Single fails unless exactly one row comes back for the code.
        Dim Rossi As DataRow = Form.VerificaCassaEdile("1001").Tables(0).Rows.Cast(Of DataRow).Single()
        ' Each field goes through PulisciCampo before comparison, so a DBNull would show as an
        ' empty string.
        Assert.Equal({"EDILIZIA ROSSI S.R.L.", "S.R.L.", "41.20.00", "06123456", "06123457", "info@edrossi.it", "06654321", "MARIO ROSSI", "5"},
                     {"ani_ragione_sociale", "fgi_descrizione", "ais_codice", "S_Legale_Tel", "S_Legale_fax", "S_Legale_email", "S_operativa_Tel", "Legale_Rappresentante", "ce_num_operai"}.Select(Function(c) Form.PulisciCampo(Rossi(c))))
        ' S_operativa_fax is read raw, so the absent contact must be DBNull, not an empty string.
        Assert.Equal(DBNull.Value, Rossi("S_operativa_fax"))

        Dim Verdi As DataRow = Form.VerificaCassaEdile("1002").Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("COSTRUZIONI VERDI SNC", Verdi("ani_ragione_sociale"))
        ' All passes only if every listed column is DBNull for Verdi.
        Assert.True({"ais_codice", "S_Legale_Tel", "S_operativa_email", "Legale_Rappresentante"}.All(Function(c) Verdi(c) Is DBNull.Value))
        Assert.Equal("01/06/2019", Form.PulisciCampo(Verdi("ce_data_sospensione")))
    End Sub

    <Fact>
    Public Sub PulisciCampoEdEliminaRagionesociale()
        Assert.Equal("", Form.PulisciCampo(DBNull.Value))
        Assert.Equal("D´ANGELO", Form.PulisciCampo("D'ANGELO"))
        Assert.Equal("", Form.EliminaRagionesociale(DBNull.Value))
        ' Each legal-form suffix is removed and the space before it kept, so NERI SRL S.P.A. loses
        ' both suffixes and ends in two spaces.
        Assert.Equal({"D´ANGELO ", "VERDI ", "BIANCHI ", "NERI  ", "GIALLI "},
                     {"D'ANGELO S.R.L.", "VERDI SNC", "BIANCHI S.A.S.", "NERI SRL S.P.A.", "GIALLI S.C. A R.L."}.Select(Function(v) Form.EliminaRagionesociale(v)))
    End Sub

End Class
