Imports System.IO
Imports System.Text
Imports CRLib80

Public Class ImportacaoTests
    Inherits Banco

    ''' <summary>Writes a rule file as the payroll program's Windows writes it: Windows-1252.</summary>
    Private Shared Function Arquivo(ByVal texto As String) As String
        Dim caminho As String = Path.GetTempFileName()
        ' Windows-1252 stores á, é and ê as single bytes, which the import has to read back as the
        ' same letters.
        File.WriteAllText(caminho, texto, Encoding.GetEncoding(1252))
        Return caminho
    End Function

    ''' <summary>
    ''' The first rule has a lower-case marker, a long code and a name over two lines, and "FIM"
    ''' appears inside one of its lines. The second rule has its name and header on the marker line.
    ''' </summary>
    Private Const DUAS_REGRAS As String =
        "regra: folha_base_01 [Cálculo de férias com um nome" & vbCrLf &
        " muito longo]" & vbCrLf &
        "{VAR %A, }" & vbCrLf &
        "A = 1 / FIM do mês" & vbCrLf &
        "FIM_" & vbCrLf &
        vbCrLf &
        "REGRA: R2 [Segunda]{VAR %B, }" & vbCrLf &
        "B = 2" & vbCrLf &
        "FIM_" & vbCrLf

    <Fact>
    Public Sub ImportaSalvaELeCadaRegraDoArquivo()
        Inicializa()
        Dim caminho As String = Arquivo(DUAS_REGRAS)
        Dim modo As crEnumModoImportRegra = crEnumModoImportRegra.MODO_IMPORT_REGRA_UNICA
        While Editor.CR_ExtraiRegra(caminho, modo) = 0
            Editor.CR_Salva(-1)
            modo = crEnumModoImportRegra.MODO_IMPORT_REGRA_MULTIPLA
        End While
        ' The code is cut to eight characters in upper case: folha_base_01 becomes FOLHA_BA. The
        ' name drops the line break, keeps the next line's leading space and is cut to 32
        ' characters.
        Editor.CR_aCodRegra = "FOLHA_BA"
        Editor.CR_MontaSet(crEnumModoMontaSet.REGRA_ATUAL)
        Assert.Equal("Cálculo de férias com um nome mu", Editor.CR_aDescricao)
        Assert.Equal("{VAR %A, }", Editor.CR_aHeader)
        ' "FIM do mês" does not end the rule; only the FIM_ line does.
        Assert.Equal("A = 1 / FIM do mês" & vbCrLf, Editor.CR_aFonte)
        Assert.Equal(2, Editor.CR_CalcNroRegs())
    End Sub

    <Fact>
    Public Sub LeAsRegrasAteOFimDoArquivo()
        Dim caminho As String = Arquivo(DUAS_REGRAS)
        Assert.Equal(0S, Editor.CR_ExtraiRegra(caminho, crEnumModoImportRegra.MODO_IMPORT_REGRA_UNICA))
        Assert.Equal("FOLHA_BA", Editor.CR_aCodRegra)
        Assert.Equal("Cálculo de férias com um nome mu", Editor.CR_aDescricao)
        ' Without a save, CR_aFonte holds the header line and the source together.
        Assert.Equal("{VAR %A, }" & vbCrLf & "A = 1 / FIM do mês" & vbCrLf, Editor.CR_aFonte)

        ' The same file again, while the first import still holds it open.
        Assert.Equal(0S, Editor.CR_ExtraiRegra(caminho, crEnumModoImportRegra.MODO_IMPORT_REGRA_UNICA))
        ' Single mode restarts at the first rule even though the file is still open.
        Assert.Equal("FOLHA_BA", Editor.CR_aCodRegra)

        Assert.Equal(0S, Editor.CR_ExtraiRegra(caminho, crEnumModoImportRegra.MODO_IMPORT_REGRA_MULTIPLA))
        Assert.Equal("R2", Editor.CR_aCodRegra)
        Assert.Equal("Segunda", Editor.CR_aDescricao)
        Assert.Equal("{VAR %B, }" & vbCrLf & "B = 2" & vbCrLf, Editor.CR_aFonte)

        ' At the end of the file the call gives 1 and the properties keep R2. Asking again still
        ' gives 1.
        Assert.Equal(1S, Editor.CR_ExtraiRegra(caminho, crEnumModoImportRegra.MODO_IMPORT_REGRA_MULTIPLA))
        Assert.Equal("R2", Editor.CR_aCodRegra)
        Assert.Equal("Segunda", Editor.CR_aDescricao)
        Assert.Equal(1S, Editor.CR_ExtraiRegra(caminho, crEnumModoImportRegra.MODO_IMPORT_REGRA_MULTIPLA))
    End Sub

    <Fact>
    Public Sub ArquivoInexistenteDa1006()
        ' A missing file gives -1 and warning 1006.
        Assert.Equal(-1S, Editor.CR_ExtraiRegra(Path.Combine(Path.GetTempPath(), "nao-existe.txt"), crEnumModoImportRegra.MODO_IMPORT_REGRA_UNICA))
        Assert.Equal(1006, Editor.CR_oCodErro)
        Assert.Equal(crEnumTipoErro.ERRO_AVISO, Editor.CR_oTipoErro)
    End Sub

    <Theory>
    <InlineData("NORMA: R1 [Nome]" & vbCrLf & "A = 1" & vbCrLf & "FIM_", 307)>
    <InlineData("REGRA: R1 Nome" & vbCrLf & "A = 1" & vbCrLf & "FIM_", 308)>
    <InlineData("REGRA: R1 [  ]" & vbCrLf & "A = 1" & vbCrLf & "FIM_", 86)>
    <InlineData("REGRA: R1 []" & vbCrLf & "A = 1" & vbCrLf & "FIM_", 86)>
    <InlineData("REGRA: R1 [Nome]" & vbCrLf & "A = 1" & vbCrLf, 0)>
    Public Sub RegraMalFormadaDaMenosUm(ByVal texto As String, ByVal codigo As Integer)
        ' Each case gives -1. The codes are 307 for a marker other than REGRA, 308 for a name
        ' without brackets, and 86 for an empty or blank name. A rule without FIM_ gives code 0.
        Assert.Equal(-1S, Editor.CR_ExtraiRegra(Arquivo(texto), crEnumModoImportRegra.MODO_IMPORT_REGRA_UNICA))
        Assert.Equal(codigo, Editor.CR_oCodErro)
    End Sub

End Class
