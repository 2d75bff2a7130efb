Imports System.IO
Imports System.IO.Compression

''' <summary>
''' Tests the import screen with Excel, XML and OFX files written to a temporary folder. Xlsx builds
''' a small workbook zip, and Arquivo writes plain text files. Dialogos supplies the file-dialog
''' answers and accepts the sheet chooser. Resumo reads the stored counts of each completed import.
''' Repeated content is rejected, and after cancelled or empty choices no history row remains. An
''' imported OFX entry, once classified, is summed into the DRE month of its DTPOSTED date.
''' </summary>
Public Class ImportarDadosTestes

    ''' <summary>
    ''' Created once per test instance under a GUID name, so files with the same name in different
    ''' tests cannot collide.
    ''' </summary>
    Private ReadOnly pasta As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName

    Private Function Arquivo(nome As String, conteudo As String) As String
        Dim caminho = Path.Combine(pasta, nome)
        File.WriteAllText(caminho, conteudo)
        Return caminho
    End Function

    ''' <summary>A workbook of minimal SpreadsheetML parts; each sheet is "Name:a,b;c,d" (rows of text cells).</summary>
    Private Function Xlsx(nome As String, ParamArray abas As String()) As String
        ' Only the workbook, its relationships and the sheets are written. Cell text goes in
        ' without escaping, so it must not contain XML special characters or the separators ':',
        ' ';' and ','.
        Dim caminho = Path.Combine(pasta, nome)
        Using zip = ZipFile.Open(caminho, ZipArchiveMode.Create)
            Dim parte = Sub(n As String, x As String)
                            Using w As New StreamWriter(zip.CreateEntry(n).Open())
                                w.Write(x)
                            End Using
                        End Sub
            Dim ns = "xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"""
            ' The text before the colon is the sheet name. Sheet i is linked to relationship r{i},
            ' which points at worksheets/s{i}.xml.
            Dim nomes = abas.Select(Function(a) a.Split(":"c)(0)).ToList()
            parte("xl/workbook.xml", $"<workbook {ns}><sheets>" & String.Concat(nomes.Select(Function(a, i) $"<sheet name=""{a}"" sheetId=""{i + 1}"" r:id=""r{i}""/>")) & "</sheets></workbook>")
            parte("xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships"">" &
                  String.Concat(nomes.Select(Function(a, i) $"<Relationship Id=""r{i}"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/worksheet"" Target=""worksheets/s{i}.xml""/>")) & "</Relationships>")
            For i = 0 To nomes.Count - 1
                ' Rows are split on ';' and cells on ','. Every cell is an inline string, so ",,"
                ' produces a row of three empty cells.
                parte($"xl/worksheets/s{i}.xml", $"<worksheet {ns}><sheetData>" & String.Concat(abas(i).Split(":"c)(1).Split(";"c).Select(Function(l) "<row>" & String.Concat(l.Split(","c).Select(Function(c) $"<c t=""inlineStr""><is><t>{c}</t></is></c>")) & "</row>")) & "</sheetData></worksheet>")
            Next
        End Using
        Return caminho
    End Function

    ''' <summary>abas/linhas/campos/pendentes/originais of the client's completed import of this tipo.</summary>
    Private Function Resumo(clienteId As Integer, tipo As String) As String
        ' Returns a single value from the completed history row of that type, so each client
        ' should have at most one completed import per type.
        Return CStr(Escalar("SELECT CONCAT(h.total_abas, '/', p.total_linhas, '/', (SELECT COUNT(*) FROM tb_planilha_campos c WHERE c.planilha_id = p.id), '/', " &
            "(SELECT COUNT(*) FROM tb_lancamentos_classificados l WHERE l.planilha_id = p.id AND l.status_classificacao = 'PENDENTE'), '/', " &
            "(SELECT COUNT(*) FROM tb_importacao_arquivos_brutos a WHERE a.planilha_id = p.id)) FROM tb_importacao_historico h " &
            "JOIN tb_planilhas_importadas p ON p.id = h.planilha_id WHERE h.cliente_id = @p0 AND h.tipo_arquivo = @p1 AND h.status = 'CONCLUIDA'", clienteId, tipo))
    End Function

    <Fact>
    Public Sub ImportaExcelXmlEOfxComOriginaisEHistoricoERecusaRepeticaoOuFalha()
        Dim cliente = NovoCliente()
        ' Jan has a header, two data rows and one blank row. Fev has a header with the columns in
        ' a different order and one data row.
        Dim planilha = Xlsx("extrato.xlsx", "Jan:Data,Valor,Historico;05/01/2024,10,Tarifa;,,;06/01/2024,20,Pix", "Fev:Valor,Data;30,01/02/2024")
        Dim xml1 = Arquivo("a.xml", "<L><R><Data>01/03/2024</Data><Valor>5</Valor></R></L>")
        Dim xml2 = Arquivo("b.xml", "<L><R><Data>02/03/2024</Data><Valor>6</Valor></R></L>")
        Dim ofx = Arquivo("extrato.ofx", "OFXHEADER:100" & vbLf & "<OFX><BANKTRANLIST>" & vbLf &
            "<STMTTRN><TRNTYPE>DEBIT" & vbLf & "<TRNAMT>-50.00" & vbLf & "<MEMO>Tarifa" & vbLf & "</STMTTRN>" & vbLf &
            "<STMTTRN><TRNTYPE>CREDIT</TRNTYPE><TRNAMT>200.00</TRNAMT><MEMO>Deposito</MEMO></STMTTRN></BANKTRANLIST></OFX>")

        Using d As New Dialogos(), tela = Abrir(New frmImportarDados With {.ClienteIdPreSelecionado = cliente.Id})
            Assert.Equal(cliente.Id, tela.cboCliente.SelectedValue)
            Assert.False(tela.cboCliente.Enabled)
            ' Each time the sheet chooser opens, its ContinuarClicado handler runs, which accepts
            ' the sheets it offers.
            d.AoAbrir(Of frmSelecionarAbasExcel)(Sub(f) Clicar(f, "ContinuarClicado"))

            ' Queues the paths that the next file dialog will return.
            d.AoEscolherArquivos(planilha)
            tela.btnExcel.PerformClick()
            ' The blank row is dropped, leaving 2 Jan rows + 1 Fev row = 3 lines. Worked example:
            ' 3 lines × 3 columns = 9 fields, all pending, from 1 original file.
            Assert.Contains("3 linhas e 3 colunas", d.UltimaMensagem)
            Assert.Equal("2/3/9/3/1", Resumo(cliente.Id, "EXCEL"))

            d.AoEscolherArquivos(xml1, xml2)
            tela.btnXml.PerformClick()
            ' Each XML file counts as one sheet: 2 sheets, 2 lines, 2 fields each (4 in total), 2
            ' pending entries and 2 originals.
            Assert.Equal("2/2/4/2/2", Resumo(cliente.Id, "XML"))

            d.AoEscolherArquivos(ofx)
            tela.btnOfx.PerformClick()
            ' One sheet with 2 transactions × 3 tags = 6 fields. Unclosed tags and closed tags in
            ' the same file are both read.
            Assert.Equal("1/2/6/2/1", Resumo(cliente.Id, "OFX"))
            ' The amounts are kept as the exact source text, sign and decimals included.
            Assert.Equal(2L, Escalar("SELECT COUNT(*) FROM tb_planilha_campos c JOIN tb_planilhas_importadas p ON p.id = c.planilha_id WHERE p.cliente_id = @p0 AND c.nome_coluna = 'TRNAMT' AND c.valor_coluna IN ('-50.00', '200.00')", cliente.Id))

            ' The same file again (from another folder), and two copies of one file (two originals
            ' with one hash), fail with a FALHA event each and keep nothing.
            Dim copia = Path.Combine(Directory.CreateDirectory(Path.Combine(pasta, "outra")).FullName, "extrato.ofx")
            ' The copy has the same name and content but a different path, so it is recognised as
            ' the same version by its content.
            File.Copy(ofx, copia)
            d.AoEscolherArquivos(copia)
            tela.btnOfx.PerformClick()
            Assert.Contains("Esta versão da tabela já foi importada para este cliente.", d.UltimaMensagem)
            ' c.xml repeats the content of a.xml, so one choice holds two originals with the same
            ' hash.
            d.AoEscolherArquivos(xml1, Arquivo("c.xml", File.ReadAllText(xml1)))
            tela.btnXml.PerformClick()
            Assert.Contains("Importação não realizada", d.UltimaMensagem)
        End Using

        ' Only the three successful imports left a table behind.
        Assert.Equal(3L, Escalar("SELECT COUNT(*) FROM tb_planilhas_importadas WHERE cliente_id = @p0", cliente.Id))
        ' Each failure is logged without a table, with 2 lines and the chosen file names, joined
        ' by ", " when there are several.
        Assert.Equal(2L, Escalar("SELECT COUNT(*) FROM tb_importacao_historico WHERE cliente_id = @p0 AND status = 'FALHA' AND planilha_id IS NULL AND total_linhas = 2 AND " &
            "(nome_arquivo = 'extrato.ofx' AND total_abas = 1 OR nome_arquivo = 'a.xml, c.xml' AND total_abas = 2)", cliente.Id))
    End Sub

    <Fact>
    Public Sub LancamentoDeOfxClassificadoEntraNaDreNoMesDoDtposted()
        Dim cliente = NovoCliente()
        ' One DTPOSTED value carries a time and a bracketed zone suffix; the other is a bare date.
        Dim ofx = Arquivo("datas.ofx", "<OFX><BANKTRANLIST>" & vbLf &
            "<STMTTRN><DTPOSTED>20240405120000[-3:BRT]" & vbLf & "<TRNAMT>-50.00" & vbLf & "</STMTTRN>" & vbLf &
            "<STMTTRN><DTPOSTED>20240510" & vbLf & "<TRNAMT>200.00" & vbLf & "</STMTTRN></BANKTRANLIST></OFX>")
        Using d As New Dialogos(), tela = Abrir(New frmImportarDados With {.ClienteIdPreSelecionado = cliente.Id})
            d.AoEscolherArquivos(ofx)
            tela.btnOfx.PerformClick()
        End Using

        ' This client has exactly one import, so the scalar returns its id.
        Dim planilha = Escalar("SELECT id FROM tb_planilhas_importadas WHERE cliente_id = @p0", cliente.Id)
        Escalar("INSERT INTO tb_planilha_colunas_config(cliente_id, planilha_id, nome_coluna, funcao_campo) VALUES(@p0, @p1, 'DTPOSTED', 'DATA'), (@p0, @p1, 'TRNAMT', 'VALOR')", cliente.Id, planilha)
        Dim conta = Escalar("INSERT INTO tb_plano_contas(cliente_id, classificacao, nome_conta) VALUES(@p0, '3.1', 'Banco'); SELECT CAST(SCOPE_IDENTITY() AS int);", cliente.Id)
        Dim grupo = Escalar("INSERT INTO tb_dre_grupos(cliente_id, nome_grupo) VALUES(@p0, 'Receitas'); SELECT CAST(SCOPE_IDENTITY() AS int);", cliente.Id)
        Escalar("INSERT INTO tb_dre_configuracao_contas(cliente_id, plano_conta_id, dre_grupo_id) VALUES(@p0, @p1, @p2)", cliente.Id, conta, grupo)
        ' Classifies every row of the import directly, bypassing the screens.
        Escalar("UPDATE tb_lancamentos_classificados SET plano_conta_id = @p1, status_classificacao = 'CLASSIFICADO' WHERE planilha_id = @p0", planilha, conta)

        Using d As New Dialogos(), dre = Abrir(New frmDRE With {.ClienteIdPreSelecionado = cliente.Id, .DataInicialPreSelecionada = #4/1/2024#, .DataFinalPreSelecionada = #5/1/2024#})
            dre.btnGerar.PerformClick()
            Dim receitas = dre.dgvDre.Rows(0).Cells.Cast(Of DataGridViewCell)().Select(Function(x) Convert.ToString(x.Value, Globalization.CultureInfo.InvariantCulture).Trim())
            ' Worked example: April −50.00 + May 200.00 = 150.00. Each entry lands in its DTPOSTED
            ' month despite the time and zone suffix.
            Assert.Equal({"Receitas", "-50.00", "200.00", "150.00"}, receitas)
        End Using
    End Sub

    <Fact>
    Public Sub CancelarEscolhaOuArquivoSemLinhasNaoImporta()
        Dim cliente = NovoCliente()
        Dim planilha = Xlsx("planilha.xlsx", "A:Valor;1")

        Using d As New Dialogos(), tela = Abrir(New frmImportarDados With {.ClienteIdPreSelecionado = cliente.Id})
            ' No paths are queued, so the file dialog returns nothing.
            tela.btnExcel.PerformClick()
            Assert.Contains("Nenhum arquivo escolhido", d.UltimaMensagem)
            d.AoEscolherArquivos(planilha)
            ' No AoAbrir handler is registered here, so the sheet chooser closes without
            ' continuing.
            tela.btnExcel.PerformClick()
            Assert.Contains("Nenhuma aba escolhida", d.UltimaMensagem)
            d.AoEscolherArquivos(Arquivo("vazio.ofx", "<OFX></OFX>"))
            tela.btnOfx.PerformClick()
            Assert.Contains("não contêm linhas", d.UltimaMensagem)
        End Using

        Using conn = Conexao.Abrir()
            conn.Open()
            ' The history structure is ensured before the count, so the check does not depend on
            ' one of the attempts above having prepared it.
            HistoricoImportacao.GarantirEstrutura(conn)
        End Using
        ' None of the three refused attempts wrote a history row, whether CONCLUIDA or FALHA.
        Assert.Equal(0L, Escalar("SELECT COUNT(*) FROM tb_importacao_historico WHERE cliente_id = @p0", cliente.Id))
    End Sub

End Class
