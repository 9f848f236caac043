Imports System.IO
Imports System.Text
Imports System.Configuration
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' Holds the writer most recently created by ApriLog; ApriLog closes it before returning, so it
    ''' is never left open between calls.
    ''' </summary>
    Public objwrite As StreamWriter
    ''' <summary>
    ''' Source folder read from AppSettings in Button3_Click; file names are appended to it by plain
    ''' concatenation, so the configured value must end with a path separator.
    ''' </summary>
    Public CartellaSorgenteXML_CSV As String
    ''' <summary>
    ''' Local folder that receives the moved files and log.txt; it is only assigned in
    ''' Button3_Click, and before that it is Nothing, which VB concatenation treats as no text, so a
    ''' log path built from it becomes a bare relative "log.txt".
    ''' </summary>
    Public CartellaLocaleXML_CSV As String

    ''' <summary>
    ''' Assigned from the dbConn.ConnectionString key in Button3_Click; the database handlers read
    ''' that same key again on their own rather than using this field.
    ''' </summary>
    Public strConn As String
    ''' <summary>
    ''' Reloaded from AppSettings on every Button3_Click; the value it held before the reload is
    ''' first copied into a local there.
    ''' </summary>
    Public ORAPARTENZA As String
    Public DatasetCassaedile As DataSet
    ''' <summary>
    ''' Id for the company being created, drawn from SEQ_ANAG_IMPRESE by CalcolaAnagraficaImprese
    ''' and then used as the key in every insert of Button1_Click's new-company branch; each call
    ''' overwrites it, so it belongs to the row currently being processed.
    ''' </summary>
    Public AI_ANI_ID As String
    ''' <summary>
    ''' Id of the ISTAT activity that CalcolaAnagraficaImprese matched by description; it is cleared
    ''' when there is no description or no match, and in that case Button1_Click does not write the
    ''' A_IMPRESE_A_ISTAT link.
    ''' </summary>
    Public AIAI_AIS_ID As String
    ''' <summary>
    ''' ISTAT code from the same lookup; it is assigned only on a match, so after a failed lookup it
    ''' still holds the code from an earlier row.
    ''' </summary>
    Public AIAI_AIS_COD As String
    Public A_IMPRESE_A_ISTAT As String
    ''' <summary>
    ''' First column of the forma_giuridica_impresa row whose description equals the import's
    ''' legal-form text, as set by CalcolaAnagraficaImprese; it is written unchanged into
    ''' ani_fgi_id.
    ''' </summary>
    Public IMC_NATURAGIURIDICA_ID As String

    'Sede Legale
    Public IMC_INDIRIZZO As String
    Public IMC_CITTA As String
    Public IMC_PROVINCIA As String
    Public IMC_CAP As String

    'Sede Operativa
    Public IMC_O_INDIRIZZO As String
    Public IMC_O_CITTA As String
    Public IMC_O_PROVINCIA As String
    Public IMC_O_CAP As String
    Public Appo_IMC_INDIRIZZO As String

    'Richiesto da Progettazione Windows Form
    Public Sub New()
        MyBase.New()

        'Chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' For every row of ce_import_filtro, looks for a cassa_edile record with the same number. If
    ''' one exists, it compares the import row with the stored company field by field and writes S/N
    ''' difference flags plus a status. If none exists, it creates the company, its contacts, its
    ''' cassa_edile record and its links in one transaction. Each row's outcome is kept in
    ''' imc_impresa_accettata: 'S' when every field matched, 'N' when any differed, 'A' when newly
    ''' created, 'E' when an exception was caught.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Declared as Object, so Open, Close and BeginTransaction are late-bound calls; this one
        ' connection stays open for the whole loop and is also handed to CalcolaAnagraficaImprese.
        Dim dbconnection As Object
        ' Roles: 32 loads the import table, 31 checks existence, 34 runs the comparison update,
        ' and 33 runs every insert and every 'E' status update. Only 33 is ever attached to the
        ' transaction.
        Dim dbcommand31, dbcommand32, dbcommand33, dbcommand34 As OracleClient.OracleCommand
        Dim ds As New DataSet
        Dim strmsgErrore As String = ""
        Dim Sql As String
        Dim Conn As String = System.Configuration.ConfigurationSettings.AppSettings("dbConn.ConnectionString")
        dbconnection = New OracleClient.OracleConnection(Conn)

        Dim filtro As New DataSet
        dbcommand31 = New OracleClient.OracleCommand
        dbcommand32 = New OracleClient.OracleCommand
        dbcommand33 = New OracleClient.OracleCommand
        dbcommand34 = New OracleClient.OracleCommand

        dbcommand32.CommandType = CommandType.Text
        dbcommand32.Connection = dbconnection

        ' The Oracle (+) makes this a left outer join, so every import row is kept even when its
        ' legal-form text matches no description; the fo columns are then null. A description
        ' present twice in forma_giuridica_impresa would return the import row twice.
        dbcommand32.CommandText = "select * from ce_import_filtro t, forma_giuridica_impresa fo where t.imc_naturagiuridica=fo.fgi_descrizione(+)"
        'riempie DataSet con i dati dell'Azienda 
        Try
            ' On a load failure the message is shown, the connection is closed and the handler
            ' returns before any row is touched.
            dbconnection.Open()
            Dim dbadapter32 = New OracleClient.OracleDataAdapter(dbcommand32)
            dbadapter32.Fill(filtro)
        Catch ex As Exception
            strmsgErrore = strmsgErrore & ex.Message() & "<br>" & ex.StackTrace()
            MsgBox(strmsgErrore)
            dbconnection.Close()
            Exit Sub
        End Try
        'Verifica esistenza Azienda in Anagrafica EDIL1
        Dim i As Integer = 0
        ' Rows are handled in table order. A failure inside either branch is caught within the
        ' loop and only marks that row, so the loop continues with the next one.
        For i = 0 To filtro.Tables(0).Rows.Count - 1
            ' Shows the index of the current row. In the existing-company branch it is then
            ' increased by one, so there the box reads i+1 (row 0 shows 1).
            TextBox1.Text = i
            ' Fill appends to the table already in ds. Without this clear, rows from earlier
            ' companies would accumulate, and Rows.Count > 0 would stay true for every row after
            ' the first match.
            ds.Clear()
            dbcommand31.CommandType = CommandType.Text
            dbcommand31.Connection = dbconnection

            ' Existence is decided only by IMC_CODICEDITTA equalling ce_num_cassa_edile. The value
            ' passes through PulisciCampo, so an apostrophe becomes an acute accent and does not
            ' end the quoted literal.
            dbcommand31.CommandText = "SELECT * FROM cassa_edile where cassa_edile.Ce_num_cassa_edile='" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_CODICEDITTA")) & "'"

            Dim dbadapter = New OracleClient.OracleDataAdapter(dbcommand31)
            ' This Fill runs outside both Try blocks below, so a database error raised here leaves
            ' the handler instead of marking the row 'E'.
            dbadapter.Fill(ds)
            If ds.Tables(0).Rows.Count > 0 Then
                Try
                    TextBox1.Text = CDbl(TextBox1.Text) + 1
                    ' VerificaCassaEdile opens and closes its own connection, so this read does
                    ' not use the loop connection; any exception it raises lands in the Catch
                    ' below, and the row is marked 'E'.
                    Dim ImpCassaEdile As DataSet = VerificaCassaEdile(filtro.Tables(0).Rows(i).Item("IMC_CODICEDITTA"))
                    ' Turns true as soon as any one field differs and stays true; a single
                    ' difference is enough for the final status 'N'.
                    Dim flgcalcola As Boolean = False
                    ' The lookup inner-joins anagrafica_imprese and forma_giuridica_impresa, so a
                    ' cassa_edile record found above can still return no rows here; then no update
                    ' runs and the row keeps its previous status. Only Rows(0) is compared,
                    ' although joined contacts can yield several rows.
                    If ImpCassaEdile.Tables(0).Rows.Count > 0 Then
                        ' The statement is assembled from "column='X', " pieces. The trailing
                        ' comma of the last flag is closed by the imc_impresa_accettata assignment
                        ' appended at the end, so that assignment must remain the last item before
                        ' the WHERE.
                        Sql = "Update ce_import_filtro set "
                        'flg_ragionesociale
                        If Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_ragionesociale"))) = Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ani_ragione_sociale"))) Then
                            ' The first five comparisons (name, ISTAT code, company type, tax
                            ' code, VAT number) use Trim only, so letter case counts: "Rossi"
                            ' against "ROSSI" goes to the Else and sets 'S'.
                            Sql = Sql & "imc_flg_ragionesociale='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_ragionesociale='S', "
                        End If
                        'flg_attivitaistat
                        If Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_cod_attivitaistat"))) = Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ais_codice"))) Then
                            Sql = Sql & "imc_flg_attivitaistat='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_attivitaistat='S', "
                        End If

                        'flg_tipoimpresa
                        If Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_tipoimpresa"))) = Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ce_tipo_impresa_cassa_edile"))) Then
                            Sql = Sql & "imc_flg_tipoimpresa='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_tipoimpresa='S', "
                        End If

                        'flg_codicefiscale
                        If Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_codicefiscale"))) = Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ani_c_fiscale"))) Then
                            Sql = Sql & "imc_flg_codicefiscale='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_codicefiscale='S', "
                        End If

                        'flg_partitaiva
                        If Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_partitaiva"))) = Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ani_p_iva"))) Then
                            Sql = Sql & "imc_flg_partitaiva='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_partitaiva='S', "

                        End If

                        'flg_IMC_SEDELEGALE_INDIRIZZO
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_INDIRIZZO")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ani_indirizzo_s_legale")))) Then
                            ' From the registered address onward, both sides also pass through
                            ' UCase, so "via Roma 1 " and "VIA ROMA 1" compare equal and set 'N'.
                            ' A DBNull on both sides also compares equal, because PulisciCampo
                            ' maps DBNull to the same text every time.
                            Sql = Sql & "imc_flg_sedelegale_indirizzo='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedelegale_indirizzo='S', "
                        End If

                        'flg_IMC_SEDELEGALE_CITTA
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_CITTA")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ani_citta_s_legale")))) Then
                            Sql = Sql & "imc_flg_sedelegale_citta='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedelegale_citta='S', "
                        End If

                        'flg_IMC_SEDELEGALE_PROV
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_PROV")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ani_prov_s_legale")))) Then
                            Sql = Sql & "imc_flg_sedelegale_prov='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedelegale_prov='S', "
                        End If

                        'flg_IMC_SEDELEGALE_CAP
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_CAP")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ani_cap_s_legale")))) Then
                            Sql = Sql & "imc_flg_sedelegale_cap='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedelegale_cap='S', "
                        End If

                        'flg_IMC_SEDELEGALE_TEL
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_TEL")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("S_Legale_Tel")))) Then
                            ' S_Legale_Tel and the similar names are column aliases from
                            ' VerificaCassaEdile; DataRow lookup by name falls back to a
                            ' case-insensitive match, so "S_Legale_fax" finds the alias
                            ' S_Legale_FAX.
                            Sql = Sql & "imc_flg_sedelegale_tel='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedelegale_tel='S', "
                        End If

                        'flg_IMC_SEDELEGALE_FAX
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_FAX")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("S_Legale_fax")))) Then
                            Sql = Sql & "imc_flg_sedelegale_fax='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedelegale_fax='S', "
                        End If

                        'flg_IMC_SEDELEGALE_EMAIL
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_EMAIL")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("S_Legale_email")))) Then
                            Sql = Sql & "imc_flg_sedelegale_Email='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedelegale_Email='S', "
                        End If

                        'flg_IMC_SEDEAMM_INDIRIZZO
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_INDIRIZZO")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ani_indirizzo_s_operativa")))) Then
                            Sql = Sql & "imc_flg_sedeamm_indirizzo='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedeamm_indirizzo='S', "
                        End If

                        'flg_IMC_SEDEAMM_CITTA
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_CITTA")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ani_citta_s_operativa")))) Then
                            Sql = Sql & "imc_flg_sedeamm_citta='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedeamm_citta='S', "
                        End If

                        'flg_IMC_SEDEAMM_PROV
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_PROV")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ani_prov_s_operativa")))) Then
                            Sql = Sql & "imc_flg_sedeamm_prov='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedeamm_prov='S', "
                        End If

                        'flg_IMC_SEDEAMM_CAP
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_CAP")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ani_cap_s_operativa")))) Then
                            Sql = Sql & "imc_flg_sedeamm_cap='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedeamm_cap='S', "
                        End If

                        'flg_IMC_SEDEAMM_TEL
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_TEL")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("S_operativa_Tel")))) Then
                            Sql = Sql & "imc_flg_sedeAmm_Tel='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedeAmm_Tel='S', "
                        End If

                        'flg_IMC_SEDEAMM_FAX
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_FAX")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("S_operativa_fax")))) Then
                            Sql = Sql & "imc_flg_sedeAmm_fax='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedeAmm_fax='S', "
                        End If

                        'flg_IMC_SEDEAMM_EMAIL
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_EMAIL")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("S_operativa_email")))) Then
                            Sql = Sql & "imc_flg_sedeAmm_email='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_sedeAmm_email='S', "
                        End If

                        'flg_inail
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_inail")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ce_inail")))) Then
                            Sql = Sql & "imc_flg_inail='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_inail='S', "

                        End If

                        'flg_inps
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_inps")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ce_inps")))) Then
                            Sql = Sql & "imc_flg_inps='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_inps='S', "
                        End If

                        'flg_dataiscrizione_ce
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_dataiscrizione_ce")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ce_data_iscrizione")))) Then
                            ' Dates are compared as text. The stored Oracle date is converted to a
                            ' string by the implicit conversion inside PulisciCampo, so equality
                            ' depends on the import value having exactly the same text form.
                            Sql = Sql & "imc_flg_dataiscrizione_ce='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_dataiscrizione_ce='S', "
                        End If

                        'flg_datasospensione_ce
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_datasospensione_ce")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ce_data_sospensione")))) Then
                            Sql = Sql & "imc_flg_datasospensione_ce='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_datasospensione_ce='S', "
                        End If

                        'flg_dataripresa_ce
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_dataripresa_ce")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ce_data_ripresa")))) Then
                            Sql = Sql & "imc_flg_dataripresa_ce='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_dataripresa_ce='S', "
                        End If

                        'flg_datacessazione_ce
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_datacessazione_ce")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ce_data_cessazione")))) Then
                            Sql = Sql & "imc_flg_datacessazione_ce='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_datacessazione_ce='S', "
                        End If

                        'flg_imc_consulente
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_consulente")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ce_consulente")))) Then
                            Sql = Sql & "imc_flg_consulente='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_consulente='S', "
                        End If

                        'imc_rappr_legale
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_rappr_legale")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("Legale_Rappresentante")))) Then
                            Sql = Sql & "imc_flg_rappr_legale='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_rappr_legale='S', "
                        End If

                        'flg_imc_ultima_denunciainviata
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_ultima_denunciainviata")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ce_data_ultima_denuncia")))) Then
                            Sql = Sql & "imc_flg_ultima_denunciainviata='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_ultima_denunciainviata='S', "
                        End If

                        'flg_imc_operai
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_operai")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("ce_num_operai")))) Then
                            Sql = Sql & "imc_flg_operai='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_operai='S', "
                        End If

                        'imc_flg_naturagiuridica
                        If UCase(Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_naturagiuridica")))) = UCase(Trim(PulisciCampo(ImpCassaEdile.Tables(0).Rows(0).Item("fgi_descrizione")))) Then
                            ' Compares the import's legal-form text with the description stored
                            ' for the company, the same pairing that the import query used for its
                            ' outer join.
                            Sql = Sql & "imc_flg_naturagiuridica='N', "
                        Else
                            flgcalcola = True
                            Sql = Sql & "imc_flg_naturagiuridica='S', "
                        End If
                        ' The two branches differ only in the final status letter, 'N' or 'S';
                        ' both write every flag built above.
                        If flgcalcola = True Then
                            Sql = Sql & "imc_impresa_accettata='N'"
                            ' The WHERE uses the trimmed code, so every import row carrying that
                            ' code receives the same flags and status.
                            Sql = Sql & " where imc_codiceditta='" & Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_CODICEDITTA"))) & "'"
                            dbcommand34.CommandType = CommandType.Text
                            dbcommand34.Connection = dbconnection
                            dbcommand34.CommandText = Sql
                            ' dbcommand34 has no transaction, so each comparison update takes
                            ' effect on its own under the provider's default auto-commit.
                            dbcommand34.ExecuteNonQuery()
                        Else
                            Sql = Sql & "imc_impresa_accettata='S'"
                            Sql = Sql & " where imc_codiceditta='" & Trim(PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_CODICEDITTA"))) & "'"
                            dbcommand34.CommandType = CommandType.Text
                            dbcommand34.Connection = dbconnection
                            dbcommand34.CommandText = Sql
                            dbcommand34.ExecuteNonQuery()
                        End If
                    End If
                Catch Ex As Exception
                    ' Any error in the lookup or in the comparison update shows a message box,
                    ' which halts the loop until it is dismissed; the row is then marked 'E'.
                    MsgBox(" update :  " & Ex.Message)
                    Sql = "update ce_import_filtro set "
                    Sql = Sql & "imc_impresa_accettata='E'"
                    Sql = Sql & " where "
                    Sql = Sql & "imc_codiceditta = '" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_CODICEDITTA")) & "'"
                    dbcommand33.CommandType = CommandType.Text
                    dbcommand33.Connection = dbconnection
                    dbcommand33.CommandText = Sql
                    ' dbcommand33 carries no transaction at this point, because the other branch
                    ' sets it back to Nothing after every commit or rollback.
                    dbcommand33.ExecuteNonQuery()

                End Try
            Else
                ' Starts as Nothing so that the Catch can tell whether the failure happened before
                ' BeginTransaction was reached.
                Dim dbtransaction As OracleClient.OracleTransaction = Nothing
                Try
                    ' A null activity is passed on as no description, and CalcolaAnagraficaImprese
                    ' then leaves AIAI_AIS_ID cleared.
                    If filtro.Tables(0).Rows(i).Item("imc_attivitaistat") Is DBNull.Value Then
                        ' Runs before the transaction starts and draws the new id from
                        ' SEQ_ANAG_IMPRESE. Oracle does not give sequence values back on rollback,
                        ' so a row that fails later has still used up an id.
                        CalcolaAnagraficaImprese(dbconnection, PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_NATURAGIURIDICA")), "")
                    Else
                        CalcolaAnagraficaImprese(dbconnection, PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_NATURAGIURIDICA")), PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_attivitaistat")))
                    End If
                    'i dati della nuova impresa si registrano tutti o nessuno
                    dbtransaction = dbconnection.BeginTransaction()
                    ' Every statement from here to the commit goes through dbcommand33 so that all
                    ' of them belong to this transaction; OracleClient rejects a command on this
                    ' connection that lacks the open transaction.
                    dbcommand33.Transaction = dbtransaction

                    ' Main company record keyed by AI_ANI_ID. Every value is sent as quoted text,
                    ' so non-text columns depend on Oracle's implicit conversion.
                    Sql = "Insert into Anagrafica_Imprese ("
                    Sql = Sql & "ani_id,"
                    Sql = Sql & "ani_ragione_sociale,"
                    Sql = Sql & "ani_p_iva,"
                    Sql = Sql & "ani_c_fiscale,"
                    Sql = Sql & "ani_tia_id,"
                    Sql = Sql & "ani_fgi_id,"
                    Sql = Sql & "ani_indirizzo_s_legale,"
                    Sql = Sql & "ani_citta_s_legale,"
                    Sql = Sql & "ani_prov_s_legale,"
                    Sql = Sql & "ani_cap_s_legale,"
                    Sql = Sql & "ani_indirizzo_s_operativa,"
                    Sql = Sql & "ani_citta_s_operativa,"
                    Sql = Sql & "ani_prov_s_operativa,"
                    Sql = Sql & "ani_cap_s_operativa"
                    Sql = Sql & ") values("
                    Sql = Sql & "'" & AI_ANI_ID & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_RAGIONESOCIALE")) & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_PARTITAIVA")) & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_CODICEFISCALE")) & "',"
                    ' ani_tia_id is written as the constant '4' for every company created by this
                    ' branch.
                    Sql = Sql & "'" & "4" & "',"
                    ' Carries whatever CalcolaAnagraficaImprese found for the legal form,
                    ' including the cleared value when no description matched.
                    Sql = Sql & "'" & IMC_NATURAGIURIDICA_ID & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_INDIRIZZO")) & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_CITTA")) & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_PROV")) & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_CAP")) & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_INDIRIZZO")) & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_CITTA")) & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_PROV")) & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_CAP")) & "'"
                    Sql = Sql & ")"
                    dbcommand33.CommandType = CommandType.Text
                    dbcommand33.Connection = dbconnection
                    dbcommand33.CommandText = Sql
                    dbcommand33.ExecuteNonQuery()

                    ' The statement text is always built, but it is executed only when
                    ' CalcolaAnagraficaImprese found an ISTAT id.
                    Sql = "Insert into A_IMPRESE_A_ISTAT ("
                    Sql = Sql & "aiai_ani_id,"
                    Sql = Sql & "aiai_ais_id"
                    Sql = Sql & ") values("
                    Sql = Sql & "'" & AI_ANI_ID & "',"
                    Sql = Sql & "'" & AIAI_AIS_ID & "'"
                    Sql = Sql & ")"
                    If AIAI_AIS_ID = "" Then
                    Else
                        dbcommand33.CommandType = CommandType.Text
                        dbcommand33.Connection = dbconnection
                        dbcommand33.CommandText = Sql
                        dbcommand33.ExecuteNonQuery()
                    End If

                    ' Six contact inserts follow this pattern. Type is TEL, FAX or EMAIL;
                    ' reference is SL for the IMC_SEDELEGALE columns and SO for the IMC_SEDEAMM
                    ' columns; provenance is 'CE'. These type and reference codes are exactly the
                    ' ones VerificaCassaEdile filters on, so a later run reads these contacts back
                    ' for comparison.
                    Sql = "Insert into contatti_imprese ("
                    Sql = Sql & "COI_ID,"
                    Sql = Sql & "COI_ANI_ID,"
                    Sql = Sql & "COI_TIPO_CONTATTO,"
                    Sql = Sql & "COI_RIFERIMENTO_CONTATTO,"
                    Sql = Sql & "COI_PROVENIENZA_CONTATTO,"
                    Sql = Sql & "COI_VALORE_CONTATTO"
                    Sql = Sql & ") values("
                    ' The contact id is taken from SEQ_CONTATTI inside the statement itself, so no
                    ' separate query is needed.
                    Sql = Sql & "SEQ_CONTATTI.nextval,"
                    Sql = Sql & "'" & AI_ANI_ID & "',"
                    Sql = Sql & "'" & "TEL" & "',"
                    Sql = Sql & "'" & "SL" & "',"
                    Sql = Sql & "'" & "CE" & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_TEL")) & "'"
                    Sql = Sql & ")"
                    ' The insert is skipped only when the source column is DBNull; a non-null but
                    ' blank value is still written as a contact.
                    If filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_TEL") Is DBNull.Value Then

                    Else
                        dbcommand33.CommandType = CommandType.Text
                        dbcommand33.Connection = dbconnection
                        dbcommand33.CommandText = Sql
                        dbcommand33.ExecuteNonQuery()
                    End If

                    Sql = "Insert into contatti_imprese ("
                    Sql = Sql & "COI_ID,"
                    Sql = Sql & "COI_ANI_ID,"
                    Sql = Sql & "COI_TIPO_CONTATTO,"
                    Sql = Sql & "COI_RIFERIMENTO_CONTATTO,"
                    Sql = Sql & "COI_PROVENIENZA_CONTATTO,"
                    Sql = Sql & "COI_VALORE_CONTATTO"
                    Sql = Sql & ") values("
                    Sql = Sql & "SEQ_CONTATTI.nextval,"
                    Sql = Sql & "'" & AI_ANI_ID & "',"
                    Sql = Sql & "'" & "FAX" & "',"
                    Sql = Sql & "'" & "SL" & "',"
                    Sql = Sql & "'" & "CE" & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_FAX")) & "'"
                    Sql = Sql & ")"
                    If filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_FAX") Is DBNull.Value Then

                    Else
                        dbcommand33.CommandType = CommandType.Text
                        dbcommand33.Connection = dbconnection
                        dbcommand33.CommandText = Sql
                        dbcommand33.ExecuteNonQuery()
                    End If

                    Sql = "Insert into contatti_imprese ("
                    Sql = Sql & "COI_ID,"
                    Sql = Sql & "COI_ANI_ID,"
                    Sql = Sql & "COI_TIPO_CONTATTO,"
                    Sql = Sql & "COI_RIFERIMENTO_CONTATTO,"
                    Sql = Sql & "COI_PROVENIENZA_CONTATTO,"
                    Sql = Sql & "COI_VALORE_CONTATTO"
                    Sql = Sql & ") values("
                    Sql = Sql & "SEQ_CONTATTI.nextval,"
                    Sql = Sql & "'" & AI_ANI_ID & "',"
                    Sql = Sql & "'" & "EMAIL" & "',"
                    Sql = Sql & "'" & "SL" & "',"
                    Sql = Sql & "'" & "CE" & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_EMAIL")) & "'"
                    Sql = Sql & ")"

                    If filtro.Tables(0).Rows(i).Item("IMC_SEDELEGALE_EMAIL") Is DBNull.Value Then

                    Else
                        dbcommand33.CommandType = CommandType.Text
                        dbcommand33.Connection = dbconnection
                        dbcommand33.CommandText = Sql
                        dbcommand33.ExecuteNonQuery()
                    End If

                    Sql = "Insert into contatti_imprese ("
                    Sql = Sql & "COI_ID,"
                    Sql = Sql & "COI_ANI_ID,"
                    Sql = Sql & "COI_TIPO_CONTATTO,"
                    Sql = Sql & "COI_RIFERIMENTO_CONTATTO,"
                    Sql = Sql & "COI_PROVENIENZA_CONTATTO,"
                    Sql = Sql & "COI_VALORE_CONTATTO"
                    Sql = Sql & ") values("
                    Sql = Sql & "SEQ_CONTATTI.nextval,"
                    Sql = Sql & "'" & AI_ANI_ID & "',"
                    Sql = Sql & "'" & "TEL" & "',"
                    Sql = Sql & "'" & "SO" & "',"
                    Sql = Sql & "'" & "CE" & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_TEL")) & "'"
                    Sql = Sql & ")"
                    If filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_TEL") Is DBNull.Value Then

                    Else
                        dbcommand33.CommandType = CommandType.Text
                        dbcommand33.Connection = dbconnection
                        dbcommand33.CommandText = Sql
                        dbcommand33.ExecuteNonQuery()
                    End If

                    Sql = "Insert into contatti_imprese ("
                    Sql = Sql & "COI_ID,"
                    Sql = Sql & "COI_ANI_ID,"
                    Sql = Sql & "COI_TIPO_CONTATTO,"
                    Sql = Sql & "COI_RIFERIMENTO_CONTATTO,"
                    Sql = Sql & "COI_PROVENIENZA_CONTATTO,"
                    Sql = Sql & "COI_VALORE_CONTATTO"
                    Sql = Sql & ") values("
                    Sql = Sql & "SEQ_CONTATTI.nextval,"
                    Sql = Sql & "'" & AI_ANI_ID & "',"
                    Sql = Sql & "'" & "FAX" & "',"
                    Sql = Sql & "'" & "SO" & "',"
                    Sql = Sql & "'" & "CE" & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_FAX")) & "'"
                    Sql = Sql & ")"

                    If filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_FAX") Is DBNull.Value Then

                    Else
                        dbcommand33.CommandType = CommandType.Text
                        dbcommand33.Connection = dbconnection
                        dbcommand33.CommandText = Sql
                        dbcommand33.ExecuteNonQuery()
                    End If

                    Sql = "Insert into contatti_imprese ("
                    Sql = Sql & "COI_ID,"
                    Sql = Sql & "COI_ANI_ID,"
                    Sql = Sql & "COI_TIPO_CONTATTO,"
                    Sql = Sql & "COI_RIFERIMENTO_CONTATTO,"
                    Sql = Sql & "COI_PROVENIENZA_CONTATTO,"
                    Sql = Sql & "COI_VALORE_CONTATTO"
                    Sql = Sql & ") values("
                    Sql = Sql & "SEQ_CONTATTI.nextval,"
                    Sql = Sql & "'" & AI_ANI_ID & "',"
                    Sql = Sql & "'" & "EMAIL" & "',"
                    Sql = Sql & "'" & "SO" & "',"
                    Sql = Sql & "'" & "CE" & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_EMAIL")) & "'"
                    Sql = Sql & ")"

                    If filtro.Tables(0).Rows(i).Item("IMC_SEDEAMM_EMAIL") Is DBNull.Value Then

                    Else
                        dbcommand33.CommandType = CommandType.Text
                        dbcommand33.Connection = dbconnection
                        dbcommand33.CommandText = Sql
                        dbcommand33.ExecuteNonQuery()
                    End If

                    ' CE_NUM_CASSA_EDILE receives IMC_CODICEDITTA, the same value the existence
                    ' check at the top of the loop searches for, so on a later run this company
                    ' takes the comparison branch.
                    Sql = "Insert into cassa_edile ("
                    Sql = Sql & "CE_ID,"
                    Sql = Sql & "CE_NUM_CASSA_EDILE,"
                    Sql = Sql & "CE_ANI_ID,"
                    Sql = Sql & "CE_TIPO_IMPRESA_CASSA_EDILE,"
                    Sql = Sql & "CE_INAIL,"
                    Sql = Sql & "CE_INPS,"
                    Sql = Sql & "CE_DATA_ISCRIZIONE,"
                    Sql = Sql & "CE_DATA_SOSPENSIONE,"
                    Sql = Sql & "CE_DATA_RIPRESA,"
                    Sql = Sql & "CE_DATA_CESSAZIONE,"
                    Sql = Sql & "CE_CONSULENTE,"
                    Sql = Sql & "CE_DATA_ULTIMA_DENUNCIA,"
                    Sql = Sql & "CE_NUM_OPERAI"
                    Sql = Sql & ") values("
                    Sql = Sql & "SEQ_CASSAEDILE.NEXTVAL,"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_CODICEDITTA")) & "',"
                    Sql = Sql & "'" & AI_ANI_ID & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_TIPOIMPRESA")) & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_INAIL")) & "',"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_INPS")) & "',"
                    ' to_date with 'DD/MM/YYYY' needs the converted value as day/month/year text.
                    ' Any other form makes the insert throw, which rolls back the whole company
                    ' and marks the row 'E'.
                    Sql = Sql & "to_date('" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_DATAISCRIZIONE_CE")) & "','DD/MM/YYYY'),"
                    Sql = Sql & "to_date('" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_DATASOSPENSIONE_CE")) & "','DD/MM/YYYY'),"
                    Sql = Sql & "to_date('" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_DATARIPRESA_CE")) & "','DD/MM/YYYY'),"
                    Sql = Sql & "to_date('" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_DATACESSAZIONE_CE")) & "','DD/MM/YYYY'),"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_CONSULENTE")) & "',"
                    Sql = Sql & "to_date('" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_ULTIMA_DENUNCIAINVIATA")) & "','DD/MM/YYYY'),"
                    Sql = Sql & "'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_OPERAI")) & "'"
                    Sql = Sql & ")"
                    dbcommand33.CommandType = CommandType.Text
                    dbcommand33.Connection = dbconnection
                    dbcommand33.CommandText = Sql
                    dbcommand33.ExecuteNonQuery()

                    ' Territorial link written with the constants '104' and 'A' and today's date.
                    Sql = "Insert into a_imprese_a_territoriali ("
                    Sql = Sql & "AIAT_ANI_ID,"
                    Sql = Sql & "AIAT_ATT_ID,"
                    Sql = Sql & "AIAT_PRIMARIA_SECONDARIA,"
                    Sql = Sql & "AIAT_DATA_ISCRIZIONE"
                    Sql = Sql & ") values("
                    Sql = Sql & "'" & AI_ANI_ID & "',"
                    Sql = Sql & "'" & "104" & "',"
                    Sql = Sql & "'" & "A" & "',"
                    ' Format(Now, "short date") follows the machine's regional short-date pattern,
                    ' which is then parsed as DD/MM/YYYY. A day-first pattern with four-digit
                    ' years parses correctly; a month-first pattern swaps day and month or fails.
                    Sql = Sql & "to_date('" & Format(Now, "short date") & "','DD/MM/YYYY')"
                    Sql = Sql & ")"
                    dbcommand33.CommandType = CommandType.Text
                    dbcommand33.Connection = dbconnection
                    dbcommand33.CommandText = Sql
                    dbcommand33.ExecuteNonQuery()

                    ' One date_imprese row of type '1' stamped with today's date, taken from the
                    ' same regional format as above.
                    Sql = "Insert into date_imprese ("
                    Sql = Sql & "DATE_ID,"
                    Sql = Sql & "DATE_TID_ID,"
                    Sql = Sql & "DATE_DATA,"
                    Sql = Sql & "DATE_ANI_ID"
                    Sql = Sql & ") values("
                    Sql = Sql & "SEQ_DATE_IMPRESE.nextval,"
                    Sql = Sql & "'" & "1" & "',"
                    Sql = Sql & "to_date('" & Format(Now, "short date") & "','DD/MM/YYYY'),"
                    Sql = Sql & "'" & AI_ANI_ID & "'"
                    Sql = Sql & ")"
                    dbcommand33.CommandType = CommandType.Text
                    dbcommand33.Connection = dbconnection
                    dbcommand33.CommandText = Sql
                    dbcommand33.ExecuteNonQuery()

                    ' The 'A' status is written inside the transaction, so it is committed
                    ' together with the company data or rolled back with it.
                    Sql = "update ce_import_filtro set "
                    Sql = Sql & "imc_impresa_accettata='A'"
                    Sql = Sql & " where "
                    Sql = Sql & "imc_codiceditta = '" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_CODICEDITTA")) & "'"
                    dbcommand33.CommandType = CommandType.Text
                    dbcommand33.Connection = dbconnection
                    dbcommand33.CommandText = Sql
                    dbcommand33.ExecuteNonQuery()

                    ' The legal representative is written only when imc_rappr_legale is not null.
                    If filtro.Tables(0).Rows(i).Item("imc_rappr_legale") Is DBNull.Value Then

                    Else
                        dbcommand33.CommandType = CommandType.Text
                        dbcommand33.Connection = dbconnection
                        Dim dsPersone As New DataSet
                        ' The person id is fetched first so that the same value can be used both
                        ' in pe_persone and in a_imprese_persone.
                        dbcommand33.CommandText = "select seq_persone.nextval Per_ID from dual"
                        Dim dbadapter31 = New OracleClient.OracleDataAdapter(dbcommand33)
                        dbadapter31.Fill(dsPersone)

                        ' There is no column list, so values are matched by position: the id, then
                        ' the name, then six blanks. The insert therefore depends on pe_persone
                        ' having eight columns in that order.
                        dbcommand33.CommandText = "insert into pe_persone values(" & dsPersone.Tables(0).Rows(0).Item("Per_ID") & ",'" & PulisciCampo(filtro.Tables(0).Rows(i).Item("imc_rappr_legale")) & "','','','','','','')"
                        dbcommand33.ExecuteNonQuery()

                        ' Also positional: company id, person id, then 1. VerificaCassaEdile reads
                        ' the representative from a_imprese_persone rows with aniper_qua_id=1.
                        dbcommand33.CommandText = "Insert into a_imprese_persone Values(" & Me.AI_ANI_ID & "," & dsPersone.Tables(0).Rows(0).Item("Per_ID") & ",1)"
                        dbcommand33.ExecuteNonQuery()
                    End If
                    ' After the commit the command is detached, so later uses of dbcommand33
                    ' (status updates and the next rows) run outside any transaction.
                    dbtransaction.Commit()
                    dbcommand33.Transaction = Nothing

                Catch Ex As Exception
                    MsgBox(" Insert :  " & Ex.Message)
                    ' The rollback undoes every insert, including the 'A' status. The 'E' update
                    ' below then runs without a transaction, so it stays in place while the
                    ' company data is gone.
                    If Not dbtransaction Is Nothing Then dbtransaction.Rollback()
                    dbcommand33.Transaction = Nothing
                    Sql = "update ce_import_filtro set "
                    Sql = Sql & "imc_impresa_accettata='E'"
                    Sql = Sql & " where "
                    Sql = Sql & "imc_codiceditta = '" & PulisciCampo(filtro.Tables(0).Rows(i).Item("IMC_CODICEDITTA")) & "'"
                    dbcommand33.CommandType = CommandType.Text
                    dbcommand33.Connection = dbconnection
                    dbcommand33.CommandText = Sql
                    dbcommand33.ExecuteNonQuery()

                End Try

            End If
            ' Lets the form repaint TextBox1 during the long loop; it also processes pending
            ' clicks, so another button's handler can run while rows are still being handled.
            Application.DoEvents()
        Next
        ' Reached only when the loop completes; the connection is closed here.
        dbconnection.Close()
    End Sub

    ''' <summary>
    ''' Reads one company's stored data for a cassa_edile number as flattened rows whose column
    ''' names match what Button1_Click compares against. It uses its own connection and closes it in
    ''' Finally. Errors are rethrown as a new Exception that carries only the original message.
    ''' </summary>
    Function VerificaCassaEdile(ByVal NumCassaEdile As String) As DataSet
        Dim Dbconnection As Object
        Dim Dbcommand As New OracleClient.OracleCommand
        Dim Conn As String = System.Configuration.ConfigurationSettings.AppSettings("dbConn.ConnectionString")
        Dbconnection = New OracleClient.OracleConnection(Conn)
        Dim OraAdapter As OracleClient.OracleDataAdapter
        Dim DsTemp As New DataSet
        Dbcommand.CommandType = CommandType.Text
        Dbcommand.Connection = Dbconnection
        Dim strsql As String
        strsql = "select ai.ani_ragione_sociale,"
        strsql = strsql & " ai.ani_c_fiscale, "
        strsql = strsql & " ai.ani_p_iva, "
        strsql = strsql & " t.ce_tipo_impresa_cassa_edile, "
        strsql = strsql & " fg.fgi_descrizione, "
        strsql = strsql & " t.ce_inail, "
        strsql = strsql & " t.ce_inps, "
        strsql = strsql & " Istat.ais_codice , "
        strsql = strsql & " Istat.ais_descrizione , "
        strsql = strsql & " ai.ani_indirizzo_s_legale, "
        strsql = strsql & " ai.ani_citta_s_legale, "
        strsql = strsql & " ai.ani_prov_s_legale, "
        strsql = strsql & " ai.ani_cap_s_legale, "
        strsql = strsql & " SL_Tel.coi_valore_contatto S_Legale_Tel,"
        strsql = strsql & " SL_Fax.coi_valore_contatto S_Legale_FAX,"
        strsql = strsql & " SL_Email.coi_valore_contatto S_Legale_Email,"
        strsql = strsql & " ai.ani_indirizzo_s_operativa, "
        strsql = strsql & " ai.ani_citta_s_operativa, "
        strsql = strsql & " ai.ani_prov_s_operativa, "
        strsql = strsql & " ai.ani_cap_s_operativa, "
        strsql = strsql & " SO_Tel.coi_valore_contatto S_operativa_Tel,"
        strsql = strsql & " SO_Fax.coi_valore_contatto S_operativa_FAX,"
        strsql = strsql & " SO_Email.coi_valore_contatto S_operativa_Email, "
        strsql = strsql & " t.ce_data_iscrizione,"
        strsql = strsql & " t.ce_data_sospensione,"
        strsql = strsql & " t.ce_data_ripresa,"
        strsql = strsql & " t.ce_data_cessazione,"
        strsql = strsql & " t.ce_consulente,"
        strsql = strsql & " LegRappr.Per_Nome Legale_Rappresentante, "
        strsql = strsql & " t.ce_data_ultima_denuncia,"
        strsql = strsql & " t.ce_num_operai"
        ' The base tables are inner-joined (cassa_edile to anagrafica_imprese to
        ' forma_giuridica_impresa), so a company whose ani_fgi_id has no matching legal form
        ' returns no rows at all.
        strsql = strsql & " from cassa_edile t, "
        strsql = strsql & " anagrafica_imprese ai, "
        strsql = strsql & " forma_giuridica_impresa fg, "
        ' Each contact kind is an inline view filtered on reference and type, then outer-joined by
        ' company id. A missing contact therefore yields nulls rather than dropping the company;
        ' two contacts of the same kind multiply the rows.
        strsql = strsql & " (select * from contatti_imprese t where  t.coi_riferimento_contatto='SO' and t.coi_tipo_contatto='TEL')  SO_Tel, "
        strsql = strsql & " (select * from contatti_imprese t where  t.coi_riferimento_contatto='SO' and t.coi_tipo_contatto='FAX')  SO_Fax, "
        strsql = strsql & " (select * from contatti_imprese t where  t.coi_riferimento_contatto='SO' and t.coi_tipo_contatto='EMAIL')  SO_EMAIL, "
        strsql = strsql & " (select * from contatti_imprese t where  t.coi_riferimento_contatto='SL' and t.coi_tipo_contatto='TEL')  SL_Tel, "
        strsql = strsql & " (select * from contatti_imprese t where  t.coi_riferimento_contatto='SL' and t.coi_tipo_contatto='FAX')  SL_Fax, "
        strsql = strsql & " (select * from contatti_imprese t where  t.coi_riferimento_contatto='SL' and t.coi_tipo_contatto='EMAIL')  SL_EMAIL, "
        ' Persons linked with aniper_qua_id=1; their per_nome is exposed as Legale_Rappresentante
        ' and outer-joined, so a company without one still returns a row.
        strsql = strsql & " (select * from a_imprese_persone t, pe_persone pe where t.aniper_per_id=pe.per_id and t.aniper_qua_id=1 ) LegRappr, "
        ' ISTAT activity reached through the link table, exposing ais_codice; it is outer-joined,
        ' so a company without an activity gets a null code.
        strsql = strsql & " (select t.aiai_ani_id,ai.ais_id,ai.ais_codice,ai.ais_descrizione from a_imprese_a_istat t,ateco_istat ai where  t.aiai_ais_id=ai.ais_id) Istat"
        strsql = strsql & " where ai.ani_id= t.ce_ani_id "
        strsql = strsql & " and ai.ani_fgi_id=fg.fgi_id "
        strsql = strsql & " and SO_Tel.coi_ani_id(+)=ai.ani_id "
        strsql = strsql & " and SO_Fax.coi_ani_id(+)=ai.ani_id "
        strsql = strsql & " and SO_EMAIL.coi_ani_id(+)=ai.ani_id "
        strsql = strsql & " and SL_Tel.coi_ani_id(+)=ai.ani_id "
        strsql = strsql & " and SL_Fax.coi_ani_id(+)=ai.ani_id "
        strsql = strsql & " and SL_EMAIL.coi_ani_id(+)=ai.ani_id "
        strsql = strsql & " and LegRappr.aniper_ani_id(+)=ai.ani_id "
        strsql = strsql & " and istat.aiai_ani_id(+)=ai.ani_id "
        ' This is the only condition that narrows the result to one company number; the value is
        ' cleaned with PulisciCampo like every other literal.
        strsql = strsql & " and t.ce_num_cassa_edile='" & PulisciCampo(NumCassaEdile) & "'"

        Dbcommand.CommandText = strsql
        'riempie DataSet con i dati dell'Azienda 
        Try
            Dbconnection.Open()
            OraAdapter = New OracleClient.OracleDataAdapter(Dbcommand)
            OraAdapter.Fill(DsTemp)
            Return DsTemp
        Catch ex As Exception
            ' Only the message is kept: the original exception type and stack trace are not passed
            ' to the caller.
            Throw New Exception(ex.Message)
        Finally
            ' Finally also runs after the Return, so the connection is closed on both success and
            ' failure; the returned DataSet holds disconnected data and stays usable.
            If Dbconnection.State = ConnectionState.Open Then
                Dbconnection.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Appends a start line to the local log, then creates an impuser object and calls Impersonate
    ''' on it with a network location and account; no import or database work follows in this
    ''' handler.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim Conn As String = System.Configuration.ConfigurationSettings.AppSettings("dbConn.ConnectionString")
        Dim dbconnection As Object
        Dim NumCassaEdile As String = ""
        Dim ds As New DataSet
        Dim nomeazienda As String = ""
        dbconnection = New OracleClient.OracleConnection(Conn)
        ' Uses CartellaLocaleXML_CSV, which only Button3_Click assigns; if Button3 has not been
        ' clicked yet, the log goes to log.txt in the working directory.
        ApriLog(Me.CartellaLocaleXML_CSV & "log.txt", Format(Now, "Long date") & " " & Format(Now, "Long time") & " - Inizio importazione cassa edile nel db ")
        Dim objuser As New impuser()
        objuser.Impersonate("\\192.168.255.2", "utente_servizio", "PASSWORD_PLACEHOLDER")

    End Sub

    'Elimina eventuali apici dal campo in ingresso
    Public Function PulisciCampo(ByVal valore) As String
        ' Converts a database value to text for use in SQL literals and comparisons: DBNull gives
        ' no text, and any other value has each apostrophe replaced by an acute accent, so
        ' "D'Angelo" becomes "D´Angelo". Button1_Click applies it to both sides of every
        ' comparison, so values with apostrophes still compare equal.
        If valore Is DBNull.Value Then Return ""
        ' Replace takes strings, so dates and numbers arriving here as objects are first converted
        ' to text with the current culture.
        Return Replace(valore, "'", "´")
    End Function

    'Per le ricerche di anagrafica eliminiamo la ragione sociale del campo relativo
    Public Function EliminaRagionesociale(ByVal valore) As String

        ' Applies the same apostrophe substitution as PulisciCampo, then strips legal-form
        ' abbreviations from a company name; DBNull gives no text.
        If valore Is DBNull.Value Then Return ""
        Dim Appoggio As String
        Appoggio = Replace(valore, "'", "´")

        ' Order matters where forms overlap: "S.N.C." is removed before "S.N.C", so "ROSSI S.N.C."
        ' loses the whole suffix rather than leaving a dot. Matching is case-sensitive and applies
        ' anywhere in the text, so "Srl" stays and "SASSI" becomes "SI"; spaces around a removed
        ' suffix are left in place.
        Appoggio = Replace(Appoggio, "SRL", "")
        Appoggio = Replace(Appoggio, "S.R.L.", "")
        Appoggio = Replace(Appoggio, "S.C.A.R.L.", "")
        Appoggio = Replace(Appoggio, "S.C. A R.L.", "")
        Appoggio = Replace(Appoggio, "SCARL", "")
        Appoggio = Replace(Appoggio, "S.N.C.", "")
        Appoggio = Replace(Appoggio, "S.N.C", "")
        Appoggio = Replace(Appoggio, "SNC", "")
        Appoggio = Replace(Appoggio, "S.P.A.", "")
        Appoggio = Replace(Appoggio, "SAS", "")
        Appoggio = Replace(Appoggio, "S.A.S.", "")

        Return Appoggio

    End Function


    ''' <summary>
    ''' Appends one line per call: the file is opened in append mode (and created if absent),
    ''' written in ISO-8859-1, and closed at once. Button3_Click merges the source log with the same
    ''' encoding, so log.txt stays in a single encoding.
    ''' </summary>
    Public Sub ApriLog(ByVal nomefile As String, ByVal testo As String)
        objwrite = New StreamWriter(nomefile, True, System.Text.Encoding.GetEncoding("iso-8859-1"))
        objwrite.WriteLine(testo)
        objwrite.Close()
    End Sub

    ''' <summary>
    ''' Prepares the ids needed to insert a new company and returns them through the fields
    ''' AI_ANI_ID, IMC_NATURAGIURIDICA_ID, AIAI_AIS_ID and AIAI_AIS_COD; Button1_Click does not use
    ''' the Integer result. It works on the caller's open connection without a transaction, so its
    ''' sequence draw is not undone by a later rollback.
    ''' </summary>
    Public Overloads Function CalcolaAnagraficaImprese(ByVal dbconnection As OracleClient.OracleConnection, ByVal V_IMC_NATURAGIURIDICA As String, ByVal V_AIS_ID As String) As Integer
        Dim dsAni_id As New DataSet
        Dim dsFgi As New DataSet
        Dim dsAis As New DataSet
        Dim sqlcmd1 As New OracleClient.OracleCommand
        Dim sqlcmd2 As New OracleClient.OracleCommand
        'Seq Anagrafica Impresa


        sqlcmd1.CommandType = CommandType.Text
        sqlcmd1.Connection = dbconnection

        ' Selecting from dual returns exactly one row, so Rows(0) always exists, and each call
        ' consumes a fresh sequence value.
        sqlcmd1.CommandText = "SELECT  SEQ_ANAG_IMPRESE.NEXTVAL FROM dual"
        Dim dbadapter = New OracleClient.OracleDataAdapter(sqlcmd1)
        dbadapter.Fill(dsAni_id)
        ' The numeric sequence value is converted to text when assigned to the String field, and
        ' then quoted into every insert.
        AI_ANI_ID = dsAni_id.Tables(0).Rows(0).Item(0)

        'IMC_NATURAGIURIDICA
        sqlcmd1.Connection = dbconnection

        ' An exact match on the description text. Item(0) relies on the id being the first column
        ' returned by SELECT *.
        sqlcmd1.CommandText = "SELECT  * FROM forma_giuridica_impresa where FGI_DESCRIZIONE ='" & PulisciCampo(V_IMC_NATURAGIURIDICA) & "'"
        dbadapter = New OracleClient.OracleDataAdapter(sqlcmd1)
        dbadapter.Fill(dsFgi)
        If dsFgi.Tables(0).Rows.Count > 0 Then
            IMC_NATURAGIURIDICA_ID = dsFgi.Tables(0).Rows(0).Item(0)
        Else
            IMC_NATURAGIURIDICA_ID = ""
        End If

        'ATTIVITA ISTAT
        sqlcmd2.Connection = dbconnection
        ' Matches the activity by its description, not by its code; the query runs even when no
        ' description was given, but that result is discarded below.
        sqlcmd2.CommandText = "SELECT AIS_ID,AIS_CODICE FROM ateco_istat where AIS_DESCRIZIONE ='" & PulisciCampo(V_AIS_ID) & "'"
        dbadapter = New OracleClient.OracleDataAdapter(sqlcmd2)
        dbadapter.Fill(dsAis)

        ' Without a description the ISTAT id is cleared whatever the query returned; AIAI_AIS_COD
        ' is left untouched in that case.
        If V_AIS_ID = "" Then
            AIAI_AIS_ID = ""
        Else
            If dsAis.Tables(0).Rows.Count = 0 Then
                AIAI_AIS_ID = ""
            Else
                AIAI_AIS_ID = dsAis.Tables(0).Rows(0).Item(0)
                AIAI_AIS_COD = dsAis.Tables(0).Rows(0).Item(1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Reloads folder and connection settings into the form fields, then moves Cassaedile.xml,
    ''' CassaedileSchema.xml and CassaEdile.csv from the source folder to the local one, replacing
    ''' local copies. It then merges the source log.txt into the local log and deletes the source
    ''' copy. Only the move of Cassaedile.xml writes log lines.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim Minuti As String
        Dim Ora As String
        Minuti = Now.Minute.ToString()
        ' Builds H:MM by padding the minutes to two digits. For minute 5, Len is 1, Mid("00",1,1)
        ' gives "0", and the result is "05"; for minute 42, Mid("00",1,0) gives nothing and the
        ' result stays "42". Hours are not padded, so nine o'clock gives "9:05".
        Ora = Trim(Now.Hour & ":" & Mid("00", 1, 2 - Len(Minuti)) & Minuti)
        ' Keeps the value from before this click, because the field is reloaded from configuration
        ' just below.
        Dim Appoggio As String = ORAPARTENZA
        'Lettura delle cartelle di origine e di destinazione
        CartellaSorgenteXML_CSV = System.Configuration.ConfigurationSettings.AppSettings("CartellaSorgenteXML_CSV")
        CartellaLocaleXML_CSV = System.Configuration.ConfigurationSettings.AppSettings("CartellaLocaleXML_CSV")
        ORAPARTENZA = System.Configuration.ConfigurationSettings.AppSettings("ORAPARTENZA")
        strConn = System.Configuration.ConfigurationSettings.AppSettings("dbConn.ConnectionString")

        ' Each path is the configured folder followed directly by the file name, so the folders
        ' need a trailing separator, for example a folder ending in a backslash plus
        ' "Cassaedile.xml".
        If System.IO.File.Exists(CartellaSorgenteXML_CSV & "Cassaedile.xml") = True Then
            'Appendiamo al file log.txt
            ApriLog(Me.CartellaLocaleXML_CSV & "log.txt", Format(Now, "Long date") & " " & Format(Now, "Long time") & " - inizio copia : ")
            'spostiamo i file nella nuova cartella
            If System.IO.File.Exists(Me.CartellaLocaleXML_CSV & "Cassaedile.xml") Then System.IO.File.Delete(Me.CartellaLocaleXML_CSV & "Cassaedile.xml")
            ' File.Move throws when the destination already exists; the delete on the preceding
            ' line removes the old local copy first.
            System.IO.File.Move(Me.CartellaSorgenteXML_CSV & "Cassaedile.xml", Me.CartellaLocaleXML_CSV & "Cassaedile.xml")
            'Appendiamo al file log.txt
            ApriLog(Me.CartellaLocaleXML_CSV & "log.txt", Format(Now, "Long date") & " " & Format(Now, "Long time") & " - fine copia : ")
        Else
            ' A missing main file is only logged; the schema, CSV and log steps below still run.
            ApriLog(Me.CartellaLocaleXML_CSV & "log.txt", Format(Now, "Long date") & " " & Format(Now, "Long time") & " - Fil non trovato : " & Me.CartellaSorgenteXML_CSV & "Cassaedile.xml")
        End If

        ' The schema and CSV files are moved the same way but without log lines, and a missing
        ' file is skipped silently.
        If System.IO.File.Exists(Me.CartellaSorgenteXML_CSV & "CassaedileSchema.xml") = True Then
            'spostiamo i file nella nuova cartella
            If System.IO.File.Exists(Me.CartellaLocaleXML_CSV & "CassaedileSchema.xml") Then System.IO.File.Delete(Me.CartellaLocaleXML_CSV & "CassaedileSchema.xml")
            System.IO.File.Move(Me.CartellaSorgenteXML_CSV & "CassaedileSchema.xml", Me.CartellaLocaleXML_CSV & "CassaedileSchema.xml")
        End If

        If System.IO.File.Exists(Me.CartellaSorgenteXML_CSV & "CassaEdile.csv") = True Then
            'spostiamo i file nella nuova cartella
            If System.IO.File.Exists(Me.CartellaLocaleXML_CSV & "CassaEdile.csv") Then System.IO.File.Delete(Me.CartellaLocaleXML_CSV & "CassaEdile.csv")
            System.IO.File.Move(Me.CartellaSorgenteXML_CSV & "CassaEdile.csv", Me.CartellaLocaleXML_CSV & "CassaEdile.csv")
        End If

        If System.IO.File.Exists(Me.CartellaSorgenteXML_CSV & "log.txt") = True Then
            'accodiamo il log della cartella di origine a quello locale
            System.IO.File.AppendAllText(Me.CartellaLocaleXML_CSV & "log.txt", System.IO.File.ReadAllText(Me.CartellaSorgenteXML_CSV & "log.txt", System.Text.Encoding.GetEncoding("iso-8859-1")), System.Text.Encoding.GetEncoding("iso-8859-1"))
            ' Deleting after the append means the next click will not merge the same lines again.
            System.IO.File.Delete(Me.CartellaSorgenteXML_CSV & "log.txt")
        End If

        ' Shown whether or not any file was found or moved.
        MsgBox("partito")


    End Sub


    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' Creates a new Service1 on each click and calls ImportaFileXml on it directly within the
        ' click handler.
        Dim objservice As New Service1
        objservice.ImportaFileXml()

    End Sub
End Class
