' Turns the text of a rule held in R_sBufFonte into tokens, one per call to R_fLexico, which
' leaves each token in the shared TOKEN structure and returns only a success flag.
' R_sLoadPalReservadas fills the reserved-word table and R_sMontaTabSimb fills TSIMB and TRUB from
' a declaration header. R_fLexico resolves every identifier and rubric against these three tables
' and reports a name found in none of them as error 65. R_fProximo advances the shared position
' R_iPosTexto one character at a time, and the lexer steps that position back whenever it has read
' one character past a token. Errors and the line count are written to R_Ldr.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports VBLibrary
Imports CRLib80
Module R_RotLex
    ''' <summary>
    ''' Variable table built by R_sMontaTabSimb. R_fExisteVar returns an index into it, and the
    ''' lexer copies that entry's Tipo into TOKEN.Tipo.
    ''' </summary>
    Public TSIMB() As TD_TabSimbVar
    ''' <summary>
    ''' Rubric names exactly as written in the header, such as "#123V". R_fExisteRub compares
    ''' against these full strings, prefix and suffix included.
    ''' </summary>
    Public TRUB() As String

    ''' <summary>
    ''' The one token produced by the latest R_fLexico call. It is overwritten on every call, so a
    ''' caller must read it before asking for the next token.
    ''' </summary>
    Public TOKEN As TD_Token
    Public R_iTbVarPtr As Short
    ''' <summary>
    ''' Index of the last character read, not the next one, because R_fProximo increments before
    ''' reading. A value of 0 makes the next read return the first character.
    ''' </summary>
    Public R_iPosTexto As Integer
    Public R_sBufFonte As String = ""
    ''' <summary>
    ''' Upper bound used by R_fProximo. It is only read here, so it must match the length of
    ''' R_sBufFonte, or text will be cut short or read past its end as empty.
    ''' </summary>
    Public R_iTamTexto As Integer
    ''' <summary>
    ''' Reserved-word table. The position of a word is the token code R_fLexico returns for it.
    ''' </summary>
    Public R_vPalReservada() As TD_PalRes

    ''' <summary>
    ''' Fills the reserved-word table with each word's text and the Tipo the lexer gives its token.
    ''' The index of each entry becomes TOKEN.Codigo, so moving an entry changes the code that word
    ''' produces.
    ''' </summary>
    Public Sub R_sLoadPalReservadas()
        '--------------------------------------------------------------------
        Dim lMax As Short

        ' lMax is the upper bound, so the array has slots 0 to 102 and only 0 to 101 are filled
        ' below. A new word at 102 fits; anything beyond that needs lMax raised first.
        lMax = 102
        ReDim R_vPalReservada(lMax)
        'Idents
        R_vPalReservada(0).ident = "CASO"
        ' All idents are upper case because R_fProximo upper-cases every source character and
        ' R_fGetPalRes compares strings exactly.
        R_vPalReservada(1).ident = "EE"
        R_vPalReservada(2).ident = "EXEC"
        R_vPalReservada(3).ident = "FIM"
        R_vPalReservada(4).ident = "OU"
        R_vPalReservada(5).ident = "PARE"
        R_vPalReservada(6).ident = "MULT"
        R_vPalReservada(7).ident = "SOMA"
        R_vPalReservada(8).ident = "SE"
        R_vPalReservada(9).ident = "SEJA"
        R_vPalReservada(10).ident = "SENAO"
        R_vPalReservada(11).ident = "SUBTRAI"
        R_vPalReservada(12).ident = "DIVIDE"
        R_vPalReservada(13).ident = "DATA"
        R_vPalReservada(14).ident = "BUSCA"
        R_vPalReservada(15).ident = "BUSCAACM"
        R_vPalReservada(16).ident = "DESVIE"
        R_vPalReservada(17).ident = "PARA"
        R_vPalReservada(18).ident = "ENQUADRA"
        R_vPalReservada(19).ident = "SETGRAVA"
        R_vPalReservada(20).ident = "TOTALIZA"
        R_vPalReservada(21).ident = "BUSCAULT"
        R_vPalReservada(22).ident = "ARREDONDA"
        R_vPalReservada(23).ident = "DIFDATA"
        R_vPalReservada(24).ident = "CALCDATA"
        R_vPalReservada(25).ident = "TEMDATA"
        R_vPalReservada(26).ident = "PARTEDATA"
        R_vPalReservada(27).ident = "ULTDIAMES"
        R_vPalReservada(28).ident = "EM"
        R_vPalReservada(29).ident = "CALCMEDIA"
        R_vPalReservada(30).ident = "MONTADATA"
        R_vPalReservada(31).ident = "NROBENEFICIARIOS"
        R_vPalReservada(32).ident = "TEMMOVIMENTO"
        R_vPalReservada(33).ident = "BUSCAVT"
        R_vPalReservada(34).ident = "SETDECIMAIS"
        R_vPalReservada(35).ident = "INDECONOMICO"
        R_vPalReservada(36).ident = "SETPROCRFIXA"
        R_vPalReservada(37).ident = "VALORFOLHAORIGEM"
        R_vPalReservada(38).ident = "CAMPODEUSUARIO"
        R_vPalReservada(39).ident = "DIASLICMATANO"
        R_vPalReservada(40).ident = "MENSAGEM"
        R_vPalReservada(41).ident = "CALCBENEFICIO"
        R_vPalReservada(42).ident = "DIASCALENDARIO"
        R_vPalReservada(43).ident = "DATATRANSFERENCIA"
        R_vPalReservada(44).ident = "DIADASEMANA"
        R_vPalReservada(45).ident = "INTERROMPE"
        R_vPalReservada(46).ident = "BUSCAMOVIMENTO"
        R_vPalReservada(47).ident = "DIASAFASTADOS"
        R_vPalReservada(48).ident = "GRAVASTATUS"
        R_vPalReservada(49).ident = "BUSCASTATUS"
        R_vPalReservada(50).ident = "DATAULTIMODISSIDIO"
        R_vPalReservada(51).ident = "NROPONTOSBENEFICIO"
        R_vPalReservada(52).ident = "DATAULTIMOAFASTAMENTO"
        R_vPalReservada(53).ident = "DATAULTIMAALTSALARIAL"
        R_vPalReservada(54).ident = "DIASAFASTADOSESPECIAIS"
        R_vPalReservada(55).ident = "SALVADADOS"
        R_vPalReservada(56).ident = "BUSCADADOS"
        R_vPalReservada(57).ident = "EXECUTE"
        R_vPalReservada(58).ident = "BUSCAGRADE"
        R_vPalReservada(59).ident = "MOTIVOULTIMAALTSALARIAL"
        R_vPalReservada(60).ident = "ENQUADRABENEF"
        R_vPalReservada(61).ident = "PARTECAMPO"
        R_vPalReservada(62).ident = "ESTSERVMILITAR"
        R_vPalReservada(63).ident = "ESTGESTANTE"
        R_vPalReservada(64).ident = "ESTACIDTRABPREV"
        R_vPalReservada(65).ident = "ESTAPOSENTADORIA"
        R_vPalReservada(66).ident = "ESTELEICOESDIRETORIA"
        R_vPalReservada(67).ident = "ESTRETORNOFERIAS"
        R_vPalReservada(68).ident = "ESTLICCASAMENTO"
        R_vPalReservada(69).ident = "INDFALECIMENTO"
        R_vPalReservada(70).ident = "APOSENTSALARIO"
        R_vPalReservada(71).ident = "INDADICSALARIO"
        R_vPalReservada(72).ident = "ESTCIPA"
        R_vPalReservada(73).ident = "SALMATADOCAO"
        R_vPalReservada(74).ident = "BUSCAPARAMETRO"
        R_vPalReservada(75).ident = "DIASAFASTADOSCOMVT"
        R_vPalReservada(76).ident = "CONVERTETEXTONUMERO"
        R_vPalReservada(77).ident = "PARTECAMPODEFINIDO"
        R_vPalReservada(78).ident = "FALTASDSR"
        R_vPalReservada(79).ident = "CALCBENEFICIOTITDEP"
        R_vPalReservada(80).ident = "BUSCAVTFORNECEDOR"
        R_vPalReservada(81).ident = "NRODIASFALTAS"
        R_vPalReservada(82).ident = "BUSCADIASESCALA"
        R_vPalReservada(83).ident = "BUSCAFUNCAOCONFIANCA"
        R_vPalReservada(84).ident = "BUSCADESCONTOADTOFERIAS"
        R_vPalReservada(85).ident = "TEMADTOFERIAS"
        R_vPalReservada(86).ident = "BUSCALICENCAPREMIO"
        R_vPalReservada(87).ident = "BUSCAOCORRENCIASPONTO"
        R_vPalReservada(88).ident = "TEMDESCONTOADTOFERIAS"
        R_vPalReservada(89).ident = "BUSCAPARAMETROSINDICATO"
        R_vPalReservada(90).ident = "TOTALIZAOCORRENCIASPONTO"
        R_vPalReservada(91).ident = "BUSCAAVOSLICENCAPREMIO"
        R_vPalReservada(92).ident = "ENQUADRAPERC"
        R_vPalReservada(93).ident = "TOTALIZAPEQUENASAUSENCIAS"
        R_vPalReservada(94).ident = "BUSCALICENCAPREMIOCASO11MENSAL"
        R_vPalReservada(95).ident = "BUSCANOTAAVALIACAO"
        R_vPalReservada(96).ident = "CALCRATBENEF"
        R_vPalReservada(97).ident = "NRODIASEXTRAS"
        R_vPalReservada(98).ident = "BUSCATOTALPARCELASCONSIGALINX"
        R_vPalReservada(99).ident = "ATUALIZASTATUSPARCELASCONSIGALINX"
        R_vPalReservada(100).ident = "DATAULTIMOFINALFERIAS"
        R_vPalReservada(101).ident = "DATARETORNOULTIMOAFASTAMENTO"

        'types
        R_vPalReservada(0).Tipo = -1
        ' Each Tipo here is copied into TOKEN.Tipo when the word is recognised (see R_fLexico,
        ' Letras). It must be set for the same index as the ident above.
        R_vPalReservada(1).Tipo = -1
        R_vPalReservada(2).Tipo = -1
        R_vPalReservada(3).Tipo = -1
        R_vPalReservada(4).Tipo = -1
        R_vPalReservada(5).Tipo = -1
        R_vPalReservada(6).Tipo = 1
        R_vPalReservada(7).Tipo = 1
        R_vPalReservada(8).Tipo = -1
        R_vPalReservada(9).Tipo = -1
        R_vPalReservada(10).Tipo = -1
        R_vPalReservada(11).Tipo = 1
        R_vPalReservada(12).Tipo = 1
        R_vPalReservada(13).Tipo = 0
        R_vPalReservada(14).Tipo = 1
        R_vPalReservada(15).Tipo = 1
        R_vPalReservada(16).Tipo = -1
        R_vPalReservada(17).Tipo = -1
        R_vPalReservada(18).Tipo = 1
        R_vPalReservada(19).Tipo = -1
        R_vPalReservada(20).Tipo = 1
        R_vPalReservada(21).Tipo = 1
        R_vPalReservada(22).Tipo = 1
        R_vPalReservada(23).Tipo = 1
        R_vPalReservada(24).Tipo = 0
        R_vPalReservada(25).Tipo = 1
        R_vPalReservada(26).Tipo = 1
        R_vPalReservada(27).Tipo = 1
        R_vPalReservada(28).Tipo = -1
        R_vPalReservada(29).Tipo = 1
        R_vPalReservada(30).Tipo = 0
        R_vPalReservada(31).Tipo = 1
        R_vPalReservada(32).Tipo = 1
        R_vPalReservada(33).Tipo = 1
        R_vPalReservada(34).Tipo = -1
        R_vPalReservada(35).Tipo = 1
        R_vPalReservada(36).Tipo = -1
        R_vPalReservada(37).Tipo = 1
        R_vPalReservada(38).Tipo = 3
        R_vPalReservada(39).Tipo = 1
        R_vPalReservada(40).Tipo = -1
        R_vPalReservada(41).Tipo = -1
        R_vPalReservada(42).Tipo = 1
        R_vPalReservada(43).Tipo = 0
        R_vPalReservada(44).Tipo = 1
        R_vPalReservada(45).Tipo = -1
        R_vPalReservada(46).Tipo = -1
        R_vPalReservada(47).Tipo = 1
        R_vPalReservada(48).Tipo = -1
        R_vPalReservada(49).Tipo = 3
        R_vPalReservada(50).Tipo = 0
        R_vPalReservada(51).Tipo = 1
        R_vPalReservada(52).Tipo = 0
        R_vPalReservada(53).Tipo = 0
        R_vPalReservada(54).Tipo = 1
        R_vPalReservada(55).Tipo = -1
        R_vPalReservada(56).Tipo = -1
        R_vPalReservada(57).Tipo = -1
        R_vPalReservada(58).Tipo = -1
        R_vPalReservada(59).Tipo = -1
        R_vPalReservada(60).Tipo = -1
        R_vPalReservada(61).Tipo = -1
        R_vPalReservada(62).Tipo = -1
        R_vPalReservada(63).Tipo = -1
        R_vPalReservada(64).Tipo = -1
        R_vPalReservada(65).Tipo = -1
        R_vPalReservada(66).Tipo = -1
        R_vPalReservada(67).Tipo = -1
        R_vPalReservada(68).Tipo = -1
        R_vPalReservada(69).Tipo = -1
        R_vPalReservada(70).Tipo = -1
        R_vPalReservada(71).Tipo = -1
        R_vPalReservada(72).Tipo = -1
        R_vPalReservada(73).Tipo = -1
        R_vPalReservada(74).Tipo = -1
        R_vPalReservada(75).Tipo = -1
        R_vPalReservada(76).Tipo = -1
        R_vPalReservada(77).Tipo = -1
        R_vPalReservada(78).Tipo = -1
        R_vPalReservada(79).Tipo = -1
        R_vPalReservada(80).Tipo = 1
        R_vPalReservada(81).Tipo = -1
        R_vPalReservada(82).Tipo = 1
        R_vPalReservada(83).Tipo = -1
        R_vPalReservada(84).Tipo = 1
        R_vPalReservada(85).Tipo = 1
        R_vPalReservada(86).Tipo = -1
        R_vPalReservada(87).Tipo = -1
        R_vPalReservada(88).Tipo = -1
        R_vPalReservada(89).Tipo = 2
        R_vPalReservada(90).Tipo = -1
        R_vPalReservada(91).Tipo = -1
        R_vPalReservada(92).Tipo = 1
        R_vPalReservada(93).Tipo = 1
        R_vPalReservada(94).Tipo = -1
        R_vPalReservada(95).Tipo = -1
        R_vPalReservada(96).Tipo = -1
        R_vPalReservada(97).Tipo = -1
        R_vPalReservada(98).Tipo = -1
        R_vPalReservada(99).Tipo = 1
        R_vPalReservada(100).Tipo = 0
        R_vPalReservada(101).Tipo = 0

    End Sub

    ''' <summary>
    ''' Returns the next character upper-cased, or "" once past R_iTamTexto. The position still
    ''' advances at the end, so a caller that steps back one after getting "" stays consistent.
    ''' </summary>
    Public Function R_fProximo() As String
        '---------------------------------------------------------
        R_iPosTexto = R_iPosTexto + 1
        ' The check is on the incremented position. With R_iTamTexto = 5, the call that moves to 6
        ' returns "", and so does every later call.
        If R_iPosTexto > R_iTamTexto Then
            R_fProximo = ""
        Else
            R_fProximo = VB.UCase(VB.Mid(R_sBufFonte, R_iPosTexto, 1))
        End If
    End Function

    ''' <summary>
    ''' Scans the whole table, not only up to the first match. With duplicate idents the highest
    ''' index would be returned. The match is case-sensitive, which works because lexemes arrive
    ''' already upper-cased.
    ''' </summary>
    Public Function R_fGetPalRes(ByVal pLex As String) As Short
        '---------------------------------------------------------------
        'retorna codigo da palavra reservada caso seja uma pal res,
        'do contrario retorna -1
        Dim i As Short
        Dim iRet As Short
        iRet = -1
        ' The loop runs over every entry even after a match, so the DoEvents call below happens
        ' once per entry on every identifier lookup.
        For i = 0 To VB6ArrayMethods.UBound6(R_vPalReservada, 1)
            If pLex = R_vPalReservada(i).ident Then
                iRet = i
                'exit for nao funciona no VB 310796
            End If
            VB6Methods.DoEvents6() '07-10-2010 para não congelar o sistema durante o posicionamento de arquivo linear grande, neste caso o ldr 2325 que é enorme
        Next i
        R_fGetPalRes = iRet
    End Function

    ''' <summary>
    ''' Reads one token into TOKEN. Returns True with TOKEN.Codigo 999 once the text is exhausted.
    ''' Returns False on error with R_Ldr.Erro filled: Tipo 1 for lexical errors, Tipo 0 for
    ''' runtime errors caught by trata.
    ''' </summary>
    Public Function R_fLexico() As Boolean
        '--------------------------------------------------------------------
        ' 04/05/2006 -  Ao ocorrerem erros léxicos, os números dos bytes 
        '               estavam sendo alterados em função das pilhas. Criei
        '               uma variável local para ajustar o bug.

        Dim lPilha As New System.Collections.Generic.Stack(Of Integer)
        ' Holds the character just returned by R_fProximo. Several branches leave it one past the
        ' token and undo that with R_iPosTexto - 1.
        Dim lLex As String
        ' Besides splitting a rubric reference, this is reused in the number path to hold a comma
        ' until it is known whether a digit follows.
        Dim rubricaLexema As String = ""

        ' Runtime failures land in trata. These include a CShort overflow on a long digit string
        ' and the Err.Raise(3) at Terminou.
        On Error GoTo trata
        lLex = ""
        R_fLexico = True
        ' Lexeme, Classe, Tipo and Campo are cleared, but Codigo is not. Every successful branch
        ' below assigns Codigo itself.
        TOKEN.Lexeme = ""
        TOKEN.Classe = TipoClasse.NUL
        TOKEN.Tipo = TipoDado.NulTipo
        TOKEN.Campo = TipoDado.NulTipo
' Restart point used after whitespace, line breaks and comments, so those never produce a token.
ProxDaPilha:
        lLex = R_fProximo()
        ' Empty means R_fProximo ran past R_iTamTexto. Repeated calls keep returning code 999.
        If lLex = "" Then
            TOKEN.Codigo = 999 'COD_EOT
        Else
            Select Case lLex
                Case " "
                    GoTo ProxDaPilha
                ' R_iLinha counts CRs. The character after the CR is read and dropped whatever it
                ' is, which matches CR LF line ends.
                Case vbCr
                    R_Ldr.R_iLinha = R_Ldr.R_iLinha + 1
                    lLex = R_fProximo()
                    GoTo ProxDaPilha
                ' A bare LF is skipped without counting a line.
                Case vbLf
                    GoTo ProxDaPilha
                ' The "#" is kept as the start of the lexeme and the rubric syntax is checked at
                ' the Rubrica label.
                Case "#"
                    TOKEN.Lexeme = lLex
                    GoTo Rubrica
                ' Label token. The colon is not kept, so ":LOOP:" gives lexeme "LOOP".
                Case ":"
                    lLex = R_fProximo()
                    Do While R_Ldr.oDLL.CR_fIsLetra(lLex) Or R_Ldr.oDLL.CR_fIsDigito(lLex)
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        lLex = R_fProximo()
                    Loop
                    ' A closing colon is consumed. Any other terminator, including end of text, is
                    ' given back for the next call.
                    If lLex <> ":" Then R_iPosTexto = R_iPosTexto - 1
                    ' Labels are compared by their first 10 characters only, so two labels that
                    ' share them are the same label.
                    If VB6Methods.Len6(TOKEN.Lexeme) > 10 Then TOKEN.Lexeme = Left(TOKEN.Lexeme, 10)
                    TOKEN.Codigo = 523 'cod_DEP
                    TOKEN.Classe = TipoClasse.R4 'CLI_LABEL
                    Exit Function
                Case """"
                    ' The closing quote is consumed. A CR also ends the text and is consumed with
                    ' it, so that line break is not counted in R_iLinha. The end of the rule ends it
                    ' too.
                    lLex = R_fProximo()
                    Do While lLex <> """" And lLex <> vbCr And lLex <> ""
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        lLex = R_fProximo()
                    Loop
                    ' Text literals are cut to 32 characters and are upper case, since R_fProximo
                    ' upper-cases everything it returns.
                    If VB6Methods.Len6(TOKEN.Lexeme) > 32 Then TOKEN.Lexeme = Left(TOKEN.Lexeme, 32)
                    TOKEN.Codigo = 521
                    TOKEN.Classe = TipoClasse.R6 'sequencia de carateres
                    TOKEN.Tipo = TipoDado.textoTipo
                    Exit Function
                ' A minus sign enters the number path because it may start a negative literal.
                ' Literal decides whether it is an operator instead.
                Case "-", "0", "1", "2", "3", "4", "5", "6", "7", "8", "9"
                    ' The single entry pushed here is popped at Terminou, which every exit from
                    ' the number path passes through.
                    lPilha.Push(1)
                    GoTo Literal
                ' A single slash starts a comment that runs to the end of the line.
                Case "/"
                    lLex = R_fProximo()
                    Do While lLex <> vbCr And lLex <> ""
                        lLex = R_fProximo()
                    Loop
                    ' The line counter is bumped only when the comment ended on a CR, not at end
                    ' of text.
                    If lLex = vbCr Then
                        R_Ldr.R_iLinha = R_Ldr.R_iLinha + 1
                    End If
                    ' This drops the character after the CR, as in the CR branch above.
                    lLex = R_fProximo()
                    GoTo ProxDaPilha
                ' Group token. The "@" is not kept, and the lexeme is the run of letters and
                ' digits that follows.
                Case "@"
                    lLex = R_fProximo()
                    Do While R_Ldr.oDLL.CR_fIsLetra(lLex) Or R_Ldr.oDLL.CR_fIsDigito(lLex)
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        lLex = R_fProximo()
                    Loop
                    ' The terminator is always given back here, unlike the colon branch, which
                    ' consumes a closing colon.
                    R_iPosTexto = R_iPosTexto - 1
                    TOKEN.Codigo = 518 'cod_grupo
                    TOKEN.Classe = TipoClasse.R4 'mesma classe ":"
                    Exit Function
                ' Single-character punctuation and operators return at once with the character as
                ' lexeme. Most use class R2; "{" uses R20.
                Case ","
                    TOKEN.Codigo = 502 'COD_SEPARA
                    TOKEN.Lexeme = lLex
                    TOKEN.Classe = TipoClasse.R2
                    Exit Function
                Case "("
                    TOKEN.Codigo = 500 'cod_abre menor arg
                    TOKEN.Lexeme = lLex
                    TOKEN.Classe = TipoClasse.R2
                    Exit Function
                Case ")"
                    TOKEN.Codigo = 501 'COD_FECHA menor arg
                    TOKEN.Lexeme = lLex
                    TOKEN.Classe = TipoClasse.R2
                    Exit Function
                Case "["
                    TOKEN.Codigo = 504 'cod_idx_abre
                    TOKEN.Lexeme = lLex
                    TOKEN.Classe = TipoClasse.R2
                    Exit Function
                Case "]"
                    TOKEN.Codigo = 505 'cod_idx_fecha
                    TOKEN.Lexeme = lLex
                    TOKEN.Classe = TipoClasse.R2
                    Exit Function
                Case ";"
                    TOKEN.Codigo = 517
                    TOKEN.Classe = TipoClasse.R2
                    TOKEN.Lexeme = lLex
                    Exit Function
                Case "{"
                    TOKEN.Codigo = 530
                    TOKEN.Classe = TipoClasse.R20
                    TOKEN.Lexeme = lLex
                    Exit Function
                Case "}"
                    TOKEN.Codigo = 531
                    TOKEN.Classe = TipoClasse.R2
                    TOKEN.Lexeme = lLex
                    Exit Function
                Case "+"
                    TOKEN.Codigo = 506
                    TOKEN.Classe = TipoClasse.R2
                    TOKEN.Lexeme = lLex
                    Exit Function
                Case "*"
                    TOKEN.Codigo = 508
                    TOKEN.Classe = TipoClasse.R2
                    TOKEN.Lexeme = lLex
                    Exit Function
                Case "\"
                    TOKEN.Codigo = 509
                    TOKEN.Classe = TipoClasse.R2
                    TOKEN.Lexeme = lLex
                    Exit Function
                ' Looks one character ahead. ">=" gives 514; otherwise the lookahead is given back
                ' and ">" gives 510.
                Case ">"
                    TOKEN.Lexeme = lLex
                    TOKEN.Classe = TipoClasse.R3
                    lLex = R_fProximo()
                    If lLex = "=" Then
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        TOKEN.Codigo = 514 'cod_maiorigual
                        Exit Function
                    Else
                        TOKEN.Codigo = 510 'cod_maior
                        R_iPosTexto = R_iPosTexto - 1
                        Exit Function
                    End If
                ' "<=" gives 513 and "<>" gives 515. Anything else is given back and "<" gives
                ' 511.
                Case "<"
                    TOKEN.Lexeme = lLex
                    TOKEN.Classe = TipoClasse.R3
                    lLex = R_fProximo()
                    If lLex = "=" Then
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        TOKEN.Codigo = 513 'cod_menorigual
                        Exit Function
                    ElseIf lLex = ">" Then
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        TOKEN.Codigo = 515 'cod_diferente
                        Exit Function
                    Else
                        TOKEN.Codigo = 511 'cod_menor
                        R_iPosTexto = R_iPosTexto - 1
                        Exit Function
                    End If
                ' The reversed spellings "=>" and "=<" give the same codes as ">=" and "<=". A
                ' lone "=" gives 512.
                Case "="
                    TOKEN.Lexeme = lLex
                    TOKEN.Classe = TipoClasse.R3
                    lLex = R_fProximo()
                    If lLex = ">" Then
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        TOKEN.Codigo = 514 'cod_maiorigual
                        Exit Function
                    ElseIf lLex = "<" Then
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        TOKEN.Codigo = 513 'cod_menorigual
                        Exit Function
                    Else
                        R_iPosTexto = R_iPosTexto - 1
                        TOKEN.Codigo = 512 'cod_igual
                        Exit Function
                    End If
                ' Words starting with R are checked for the RI and RG forms first. Everything
                ' else, including "RI" or "RG" without the required digits, falls through to
                ' Letras with the lexeme read so far.
                Case "R"
                    TOKEN.Lexeme = lLex
                    lLex = R_fProximo()
                    If lLex = "I" Then
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        lLex = R_fProximo()
                        ' If no digit follows "RI", the current character is not yet in the
                        ' lexeme, and Letras continues the identifier from it, so "RISCO" becomes
                        ' a normal word.
                        If Not R_Ldr.oDLL.CR_fIsDigito(lLex) Then
                            GoTo Letras
                        Else
                            TOKEN.Lexeme = TOKEN.Lexeme & lLex
                            lLex = R_fProximo()
                            Do While R_Ldr.oDLL.CR_fIsDigito(lLex)
                                TOKEN.Lexeme = TOKEN.Lexeme & lLex
                                lLex = R_fProximo()
                            Loop
                            ' The whole lexeme, such as "RI12", is looked up. The type then comes
                            ' from R_Ldr.R_iRITipo after the lookup.
                            R_Ldr.R_iCodRI = R_Ldr.oCodObj.BuscaRI(TOKEN.Lexeme)
                            If R_Ldr.R_iCodRI = -1 Then
                                R_Ldr.Erro.Codigo = 66
                                GoTo ErroLex
                            Else
                                TOKEN.Tipo = R_Ldr.R_iRITipo
                                R_iPosTexto = R_iPosTexto - 1
                                TOKEN.Codigo = 520 'cod_indice
                                TOKEN.Classe = TipoClasse.R4 'Classe constante ou var sem indice
                                Exit Function
                            End If
                        End If
                    ElseIf lLex = "G" Then
                        ' RG needs exactly two digits and then a type suffix. "RG05!" gives lexeme
                        ' "RG05", index 5 and RealTipo. "RG5X" goes to Letras as an identifier.
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        lLex = R_fProximo()
                        If Not R_Ldr.oDLL.CR_fIsDigito(lLex) Then
                            GoTo Letras
                        Else
                            TOKEN.Lexeme = TOKEN.Lexeme & lLex
                            lLex = R_fProximo()
                            If Not R_Ldr.oDLL.CR_fIsDigito(lLex) Then
                                GoTo Letras
                            Else
                                TOKEN.Lexeme = TOKEN.Lexeme & lLex
                                ' Mid from position 3 takes the two digits, so "RG07" gives 7 and
                                ' "RG00" gives 0, which the check below rejects.
                                R_Ldr.R_iRGIdx = CShort(Val(Mid(TOKEN.Lexeme, 3)))
                                If R_Ldr.R_iRGIdx < 1 Or R_Ldr.R_iRGIdx > 32 Then

                                    R_Ldr.Erro.Codigo = 707 'Tamanho de variável grande
                                    GoTo ErroLex
                                End If
                                lLex = R_fProximo()
                                ' The suffix is consumed but not added to the lexeme. A third
                                ' digit, as in "RG123", lands in the Else branch and raises error
                                ' 706.
                                If lLex = "%" Then
                                    TOKEN.Tipo = TipoDado.LongaTipo
                                ElseIf lLex = "!" Then
                                    TOKEN.Tipo = TipoDado.RealTipo
                                ElseIf lLex = "$" Then
                                    TOKEN.Tipo = TipoDado.textoTipo
                                Else
                                    R_Ldr.Erro.Codigo = 706 'Tipo do Grupo não definido
                                    GoTo ErroLex
                                End If
                                TOKEN.Codigo = 524 'cod_grupo
                                TOKEN.Classe = TipoClasse.R4 'Classe constante ou var sem indice
                                Exit Function
                            End If
                        End If
                    Else
                        GoTo Letras
                    End If
' Reached only by the GoTo from the "#" case. Every route through the R case above leaves by GoTo
' or Exit before this point.
Rubrica:
                    ' lLex still holds "#" here, so the lexeme restarts as "#".
                    TOKEN.Lexeme = lLex
                    TOKEN.Tipo = TipoDado.LongaTipo
                    lLex = R_fProximo()
                    ' At least one digit must follow "#", or error 72 is raised.
                    If R_Ldr.oDLL.CR_fIsDigito(lLex) Then
                        Do While R_Ldr.oDLL.CR_fIsDigito(lLex)
                            TOKEN.Lexeme = TOKEN.Lexeme & lLex
                            lLex = R_fProximo()
                        Loop
                        ' The V or R suffix is consumed and kept in the lexeme. It sets Campo to
                        ' LongaTipo or RealTipo, while Tipo stays LongaTipo.
                        If lLex = "V" Then
                            TOKEN.Lexeme = TOKEN.Lexeme & lLex
                            TOKEN.Campo = TipoDado.LongaTipo
                        ElseIf lLex = "R" Then
                            TOKEN.Lexeme = TOKEN.Lexeme & lLex
                            TOKEN.Campo = TipoDado.RealTipo
                        Else
                            R_Ldr.Erro.Codigo = 71 'Tipo(Loc) de variável não especificada
                            GoTo ErroLex
                        End If
                    Else
                        R_Ldr.Erro.Codigo = 72 'codigo de rubrica nao especificado
                        GoTo ErroLex
                    End If
                    TOKEN.Classe = TipoClasse.R5 'RUBRICA
                    ' Strips the "#" and then the suffix. For "#123V" this leaves "123", and the
                    ' lookup below checks "#123V" against TRUB.
                    rubricaLexema = Mid(TOKEN.Lexeme, 2)
                    rubricaLexema = Left(rubricaLexema, VB6Methods.Len6(rubricaLexema) - 1)
                    If R_fExisteRub(rubricaLexema, VB.Right(TOKEN.Lexeme, 1)) <> -1 Then
                        ' Only declared rubrics reach this point. A digit string too large for
                        ' Short makes CShort fail, and that failure is handled by trata.
                        R_Ldr.R_iCodRub = CShort(Val(rubricaLexema))
                        TOKEN.Codigo = 519 'cod_rubrica
                        Exit Function
                    Else
                        R_Ldr.Erro.Codigo = 65
                        GoTo ErroLex
                    End If
                ' Starts an identifier with its first letter. Any other character that no case
                ' above handles is error 77.
                Case Else
                    If R_Ldr.oDLL.CR_fIsLetra(lLex) Then
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        lLex = R_fProximo()
                    Else
                        R_Ldr.Erro.Codigo = 77 'Conteudo nao esta de acordo com o Finalidade
                        GoTo ErroLex
                    End If
' Also entered from the R case, with part of the lexeme already built and lLex not yet appended.
Letras:
                    Do While R_Ldr.oDLL.CR_fIsLetra(lLex) Or R_Ldr.oDLL.CR_fIsDigito(lLex)
                        TOKEN.Lexeme = TOKEN.Lexeme & lLex
                        lLex = R_fProximo()
                    Loop
                    ' Gives back the character that ended the identifier.
                    R_iPosTexto = R_iPosTexto - 1
                    ' Reserved words are checked before variables, so a variable named like a
                    ' reserved word is never reached.
                    TOKEN.Codigo = R_fGetPalRes(TOKEN.Lexeme)
                    If TOKEN.Codigo <> -1 Then
                        TOKEN.Tipo = R_vPalReservada(TOKEN.Codigo).Tipo
                        TOKEN.Classe = TipoClasse.R1
                        Exit Function
                    Else
                        ' Variable names are matched case-insensitively against TSIMB, and the
                        ' table index is kept in R_Ldr.R_iEndVar.
                        R_Ldr.R_iEndVar = R_fExisteVar(TOKEN.Lexeme)
                        If R_Ldr.R_iEndVar <> -1 Then
                            TOKEN.Tipo = TSIMB(R_Ldr.R_iEndVar).Tipo
                            TOKEN.Codigo = 516 'cod_var
                            TOKEN.Classe = TipoClasse.R4
                            Exit Function
                        Else
                            ' Same code as an undeclared rubric: any name that is neither reserved
                            ' nor declared.
                            R_Ldr.Erro.Codigo = 65
                            GoTo ErroLex
                        End If
                    End If
            End Select
        End If

        Exit Function

' Runtime-error exit. The error number and description are copied into R_Ldr.Erro as a system
' error.
trata:
        With R_Ldr.Erro
            .Codigo = Err.Number
            .Descricao = Err.Description
            .Tipo = crEnumTipoErro.ERRO_SISTEMA
        End With
        R_fLexico = False
        ' Resume clears the error state and ends the function through Saida.
        Resume Saida

' Lexical-error exit. Each GoTo ErroLex sets R_Ldr.Erro.Codigo before jumping, and only the type
' is set here.
ErroLex:

        R_Ldr.Erro.Tipo = crEnumTipoErro.ERRO_CODIGO
        R_fLexico = False

        Exit Function

' Starts as an integer literal, code 522 with LongaTipo. Only the slash form below changes it to
' 525 with RealTipo.
Literal:
        TOKEN.Classe = TipoClasse.R6
        TOKEN.Tipo = TipoDado.LongaTipo
        TOKEN.Codigo = 522
        TOKEN.Lexeme = lLex
        ' A minus sign with no digit after it is the minus operator, code 507. The lookahead is
        ' given back.
        If lLex = "-" Then
            lLex = R_fProximo()
            If Not R_Ldr.oDLL.CR_fIsDigito(lLex) Then
                R_iPosTexto = R_iPosTexto - 1
                TOKEN.Codigo = 507 'COD_REG
                TOKEN.Classe = TipoClasse.R3
                GoTo Terminou
            Else
                TOKEN.Lexeme = TOKEN.Lexeme & lLex
            End If
        End If
' Collects the integer digits one at a time.
LContinua1:
        lLex = R_fProximo()
        If R_Ldr.oDLL.CR_fIsDigito(lLex) Then
            TOKEN.Lexeme = TOKEN.Lexeme & lLex
            GoTo LContinua1
        ElseIf lLex = "," Then
            ' A decimal comma counts only when a digit follows it. "12,5" gives lexeme "12,5" and
            ' keeps code 522.
            rubricaLexema = lLex
            lLex = R_fProximo()
            If R_Ldr.oDLL.CR_fIsDigito(lLex) Then
                TOKEN.Lexeme = TOKEN.Lexeme & rubricaLexema
                TOKEN.Lexeme = TOKEN.Lexeme & lLex
' Collects the digits after the comma, then gives back the terminator.
LContinua3:
                lLex = R_fProximo()
                If R_Ldr.oDLL.CR_fIsDigito(lLex) Then
                    TOKEN.Lexeme = TOKEN.Lexeme & lLex
                    GoTo LContinua3
                Else
                    R_iPosTexto = R_iPosTexto - 1
                    GoTo Terminou
                End If
            Else
                ' Steps back over both the comma and the non-digit. For "3, A" the next call reads
                ' "," and returns separator 502.
                R_iPosTexto = R_iPosTexto - 2
                GoTo Terminou
            End If
        ElseIf lLex = "/" Then
            ' A slash after the first digits starts the slash form, such as "01/02/2003", which
            ' needs a second slash.
            TOKEN.Lexeme = TOKEN.Lexeme & lLex
            GoTo Barra
        Else
            R_iPosTexto = R_iPosTexto - 1
            GoTo Terminou
        End If
' Digits between the two slashes. The segment may be empty, so "1//2" is accepted.
Barra:
        lLex = R_fProximo()
        If R_Ldr.oDLL.CR_fIsDigito(lLex) Then
            TOKEN.Lexeme = TOKEN.Lexeme & lLex
            GoTo Barra
        Else
            If lLex = "/" Then
                TOKEN.Lexeme = TOKEN.Lexeme & lLex
            Else
                ' Filled directly rather than through ErroLex, so the flow still passes through
                ' Terminou and balances lPilha.
                R_Ldr.Erro.Codigo = 22 'nro real mal formado
                R_Ldr.Erro.Descricao = ""
                R_Ldr.Erro.Tipo = crEnumTipoErro.ERRO_CODIGO
                R_fLexico = False
                GoTo Terminou
            End If
        End If
' Digits after the second slash, then the terminator is given back.
LContinua2:
        lLex = R_fProximo()
        If R_Ldr.oDLL.CR_fIsDigito(lLex) Then
            TOKEN.Lexeme = TOKEN.Lexeme & lLex
            GoTo LContinua2
        End If
        TOKEN.Codigo = 525 'cod_nro
        TOKEN.Tipo = TipoDado.RealTipo
        R_iPosTexto = R_iPosTexto - 1
' Every route from Literal ends here. The stack always holds the one entry pushed before GoTo
' Literal, so the Err.Raise guard only fires if that pairing is broken.
Terminou:
        If lPilha.Count = 0 Then Err.Raise(3)
        lPilha.Pop()
        GoTo Saida

Saida:
    End Function

    ''' <summary>
    ''' Returns the index of the first TRUB entry equal to "#" &amp; name &amp; type, or -1. With
    ''' ("123", "V") it looks for "#123V".
    ''' </summary>
    Function R_fExisteRub(ByVal pNomeRub As String, ByVal pTipo As String) As Short
        '---------------------------------------------------------------
        'retorna codigo da variavel caso tenha sido jah definida anteriormente
        '31mar94
        Dim i As Short
        Dim iRet As Short
        On Error Resume Next
        iRet = -1
        For i = 0 To VB6ArrayMethods.UBound6(TRUB, 1)
            If "#" & pNomeRub & pTipo = TRUB(i) Then
                iRet = i
                Exit For
            End If
        Next i
        R_fExisteRub = iRet
    End Function

    ''' <summary>
    ''' Returns the index of the first TSIMB entry whose name matches ignoring case, or -1.
    ''' </summary>
    Public Function R_fExisteVar(ByVal pNomeVar As String) As Short
        '---------------------------------------------------------------
        'retorna codigo da variavel caso tenha sido jah definida anteriormente
        Dim i As Short
        Dim iRet As Short

        iRet = -1
        For i = 0 To VB6ArrayMethods.UBound6(TSIMB, 1)
            If VB.UCase(pNomeVar) = VB.UCase(TSIMB(i).Nome) Then
                iRet = i
                Exit For
            End If
        Next i
        R_fExisteVar = iRet
    End Function

    ''' <summary>
    ''' Builds TSIMB and TRUB from a header such as "{VAR !TOTAL, %N, RUB #100V, #200R,}". That
    ''' example gives TOTAL as Real and N as Longa, and the rubrics "#100V" and "#200R". Characters
    ''' are upper-cased as they are read.
    ''' </summary>
    Public Sub R_sMontaTabSimb(ByVal pHeader As String)
        '--------------------------------------------------------------------
        Dim lTam As Integer
        Dim i As Integer
        Dim iSecao As Short
        Dim lLex As String
        Dim iVar As Short
        Dim iRub As Short
        Dim lName As String
        On Error Resume Next
        ' A blank header returns before the tables are reset, so any tables from an earlier call
        ' stay in place.
        If Trim(pHeader) = "" Then Exit Sub
        ' Resets both tables to a single slot. The first entry added reuses index 0 because the
        ' counters start at -1.
        ReDim TSIMB(0)
        ReDim TRUB(0)
        lTam = VB6Methods.Len6(pHeader)
        i = 1
        iSecao = 0
        iVar = -1
        iRub = -1
        ' The loop stops before the last character. A "}" jumps straight to the end.
        Do While i < lTam
            lLex = VB.UCase(VB.Mid(pHeader, i, 1))
            Select Case lLex
                ' These characters are dropped, not treated as separators, so "!A B," yields the
                ' name "AB". Only a comma ends a name.
                Case " ", ";", "{"
                    i = i + 1
                Case vbCr, vbLf
                    i = i + 1
                Case "}"
                    i = lTam
                ' "VAR " followed by a space switches to the variable section. Any other V is part
                ' of a name.
                Case "V"
                    If VB.UCase(VB.Mid(pHeader, i, 4)) = "VAR " Then
                        i = i + 4
                        lName = ""
                        iSecao = 1
                    Else
                        lName = lName & lLex
                        i = i + 1
                    End If
                ' Names are stored only at a comma, so each one needs a trailing comma. A name
                ' pending when "RUB " or "}" is met is discarded, as is any name before the first
                ' section keyword.
                Case ","
                    If iSecao = 1 Then
                        iVar = iVar + 1
                        ReDim Preserve TSIMB(iVar)
                        ' The first character sets the type and is removed from the stored name.
                        ' Any other first character leaves Tipo at its default and still strips
                        ' that character.
                        Select Case VB.Left(lName, 1)
                            Case "!"
                                TSIMB(iVar).Tipo = TipoDado.RealTipo
                            Case "%"
                                TSIMB(iVar).Tipo = TipoDado.LongaTipo
                            Case "$"
                                TSIMB(iVar).Tipo = TipoDado.textoTipo 'ajustado em 140398
                        End Select
                        TSIMB(iVar).Nome = VB.Mid(lName, 2)
                        TSIMB(iVar).Referida = False
                    ElseIf iSecao = 2 Then
                        ' Rubric names are stored whole, with "#" and suffix, in the form
                        ' R_fExisteRub rebuilds.
                        iRub = iRub + 1
                        ReDim Preserve TRUB(iRub)
                        TRUB(iRub) = lName
                    End If
                    lName = ""
                    i = i + 1
                ' "RUB " switches to the rubric section. Any other R is part of a name, such as
                ' the suffix in "#200R".
                Case "R"
                    If VB.UCase(VB.Mid(pHeader, i, 4)) = "RUB " Then
                        i = i + 4
                        lName = ""
                        iSecao = 2
                    Else
                        lName = lName & lLex
                        i = i + 1
                    End If
                Case Else
                    lName = lName & lLex
                    i = i + 1
            End Select
        Loop
    End Sub

End Module
