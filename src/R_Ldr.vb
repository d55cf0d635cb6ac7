' Translates the source text of a business rule by recursive descent, driving the lexer in
' R_RotLex and calling a numbered semantic action through R_fSemantica each time a token is
' accepted. R_fTradutor resets the shared state, reads the first token and calls COMM. COMM loops
' over statements, choosing a branch by the current token code, and descends into COND, EXPR0,
' FUNCAO and the IDNUM/IDSTR/IDDATA argument readers. Every token is consumed through R_sMatch,
' which runs the paired action before advancing, so each action runs while its own token is
' current. Errors fill the module-level Erro and raise error 17, which unwinds the whole descent
' to R_fTradutor's handler.
Imports ADODB
Imports VBLibrary
Imports CRLib80

Module R_Ldr

    Public oDLL As New CRBiblioteca
    Public R_oCnx As Connection
    ''' <summary>
    ''' Store of rule objects keyed by R_sCodRegra: R_fTradutor calls RemoveObjeto for the current
    ''' rule before parsing, and again whenever translation fails or raises.
    ''' </summary>
    Public oCodObj As oCodObjeto

    'VARIAVEIS GLOBAIS CONTROLA REGRA DE SISTEMA
    Public RSD_Ligado As Short

    'VARIAVEIS GLOBAIS CONTROLA REGRA DE NEGOCIO
    Public Erro As TD_RegErro
    Public R_sFonte As String = ""
    Public R_sHeader As String = ""
    ''' <summary>
    ''' Key passed to oCodObj.RemoveObjeto; it must name the rule being translated before
    ''' R_fTradutor is called.
    ''' </summary>
    Public R_sCodRegra As String = ""
    Public R_sNomeRegra As String = ""
    Public R_iTipoRegra As Short
    Public R_wPosErro As Integer
    Public R_fEscpErr As Short
    Public R_iLValue As Short
    Public R_iEndVar As Short
    Public R_iCodRub As Short
    Public R_iCodRI As Short
    Public R_iRITipo As Short
    Public R_iRGIdx As Short
    ''' <summary>
    ''' Reset to 0 at the start of every translation by R_fTradutor; it is not otherwise touched in
    ''' this module.
    ''' </summary>
    Public R_fOpLog As Short
    ''' <summary>
    ''' Reset to 0 by R_fTradutor and not changed elsewhere in this module. COMM raises error 51 on
    ''' tokens 3, 10 or 9 while it is 0, so a nested block can end only when it is nonzero at that
    ''' moment.
    ''' </summary>
    Public R_iNvlCmd As Short
    ''' <summary>
    ''' Read by FUNCAO case 22 to decide whether a third argument is required (only for values 4 and
    ''' 5); it is never assigned in this module.
    ''' </summary>
    Public R_iModoArred As Short
    ''' <summary>
    ''' Read by FUNCAO case 29: only while it is 0 is a 521 token accepted as the fifth argument.
    ''' </summary>
    Public R_iModoBusca As Short
    Public R_sSql As String = ""
    ''' <summary>
    ''' Set to 1 by R_fTradutor before the first token is read; statement branches copy it into
    ''' R_iLinImg.
    ''' </summary>
    Public R_iLinha As Short
    Public R_iContParam As Short
    Public R_iTipoParam As Short
    Public R_iStrNula As Short
    ''' <summary>
    ''' Line recorded for the statement being parsed; COMM copies R_iLinha here before matching a
    ''' statement keyword, and sets it to R_iLinha + 1 on reaching token 999.
    ''' </summary>
    Public R_iLinImg As Short
    ''' <summary>
    ''' Set to 1 whenever R_iLinImg is written and reset to 0 by R_fTradutor; this module never
    ''' clears it otherwise.
    ''' </summary>
    Public R_iSetLinImg As Short
    Public R_sInstMsgTxt As String = ""
    Public R_iInstMsgModo As Short
    ''' <summary>
    ''' Set by the token 49 and token 56 statements while they scan three optional slots; stays
    ''' False only when all three were empty, which raises error 712.
    ''' </summary>
    Public R_fExisteParam As Boolean
    ''' <summary>
    ''' R_iLimMin and R_iLimMax are written immediately before a R_sMatch(522, 213) call and never
    ''' reset, so a later 213 match with no fresh assignment runs with the last pair set.
    ''' </summary>
    Public R_iLimMin As Short
    Public R_iLimMax As Short
    Public R_iArqImp As Short
    Public R_fFimArq As Boolean


    ''' <summary>
    ''' Parses a sequence of statements: each pass dispatches on the current token code, consumes
    ''' one whole statement, then jumps back to Start. It returns by jumping to Fim when token 999
    ''' is current, or by Exit Sub on tokens 3, 10 or 9, which let an enclosing construct (IF body,
    ''' ELSE part, SEJA clause, token 2 block) take over its own closing token. Any other unknown
    ''' code raises error 51.
    ''' </summary>
    Sub COMM()

Start:
        ' Token 999 ends the statement loop at any nesting depth. If that happens inside a nested
        ' block, the caller's next R_sMatch(3, ...) then fails, so the error is raised there with
        ' code 53.
        If R_RotLex.TOKEN.Codigo = 999 Then
            GoTo Fim
            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 0 Then
            ' Token 0 statement: after the opening keyword, whatever token follows is accepted
            ' with action 6015 (matching the current code against itself always succeeds), then
            ' SEJA parses one or more clauses and token 3 closes the construct.
            R_sMatch(0, 6010)
            R_sMatch(R_RotLex.TOKEN.Codigo, 6015)
            SEJA()
            R_sMatch(3, 6035)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 2 Then
            ' Token 2 statement: optional token 8, any single token (action 5015), tokens 28 and
            ' 504, a possibly empty list read by LSTEXEC, token 505, a nested statement block, and
            ' finally token 3.
            R_sMatch(2, 5010)
            If R_RotLex.TOKEN.Codigo = 8 Then
                R_sMatch(8, 0)
            End If

            R_sMatch(R_RotLex.TOKEN.Codigo, 5015)
            R_sMatch(28, 0)
            R_sMatch(504, 0)
            LSTEXEC()
            R_sMatch(505, 5030)
            ' The nested COMM returns on the token 3 matched next; with R_iNvlCmd still 0 it would
            ' raise error 51 instead.
            COMM()
            R_sMatch(3, 5035)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 5 Then
            ' The line is captured before R_sMatch advances to the next token, so R_iLinImg holds
            ' the line that was current when the statement began.
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(5, 9000)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 8 Then
            ' Conditional statement: COND reads the condition, COMM the body up to token 10 or 3,
            ' SENAO the optional second part, and token 3 closes it with action 1035.
            R_sMatch(8, 1000)
            COND()
            COMM()
            SENAO()
            R_sMatch(3, 1035)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 16 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            ' Token 16 may be followed by an optional token 17; a 523 token must come next, and
            ' its action is 3010.
            R_sMatch(16, 0)
            If R_RotLex.TOKEN.Codigo = 17 Then
                R_sMatch(17, 0)
            End If

            R_sMatch(523, 3010)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 523 Then
            ' A bare 523 token forms a statement on its own, with action 7010.
            R_sMatch(523, 7010)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 516 Or _
               R_RotLex.TOKEN.Codigo = 519 Or _
               R_RotLex.TOKEN.Codigo = 520 Or _
               R_RotLex.TOKEN.Codigo = 524 Then
            ' Assignment-like statement: the target must be one of 516, 519, 520 or 524 (action
            ' 2010), followed by token 512 and a value parsed by IDATR.
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 2010)

            R_sMatch(512, 0)
            IDATR()

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 3 Or _
               R_RotLex.TOKEN.Codigo = 10 Or _
               R_RotLex.TOKEN.Codigo = 9 Then
            ' Tokens 3, 10 and 9 close an enclosing construct, so at R_iNvlCmd 0 (top level) they
            ' are a misplaced terminator and raise error 51.
            If R_iNvlCmd = 0 Then
                Erro.Codigo = 51
                Err.Raise(17)
            End If
            ' Leaves without consuming the terminator; the caller that opened the block matches
            ' it.
            Exit Sub
            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 19 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            ' Token 19 takes two 522 arguments with actions 8010 and 8015, bracketed by tokens 500
            ' and 501.
            R_sMatch(19, 0)
            R_sMatch(500, 0)

            R_sMatch(522, 8010)
            R_sMatch(517, 0)
            R_sMatch(522, 8015)
            R_sMatch(501, 0)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 34 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            ' Statement keywords of this form are matched with action 100 and their closing token
            ' 501 with action 101; arguments between 500 and 501 are separated by token 517.
            R_sMatch(34, 100)
            R_sMatch(500, 0)

            R_sMatch(522, 190)
            R_sMatch(517, 0)
            ' The first 213 argument is bounded 0 to 1, the second 2 to 6; each pair is written
            ' just before its own match.
            R_iLimMin = 0
            R_iLimMax = 1
            R_sMatch(522, 213)
            R_sMatch(517, 0)
            R_iLimMin = 2
            R_iLimMax = 6
            R_sMatch(522, 213)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 36 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(36, 100)
            R_sMatch(500, 0)
            ' IDNUM(False) makes the single argument mandatory, raising error 54 if none of its
            ' accepted tokens is current.
            IDNUM(False)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 40 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(40, 0)
            ' Token 40 uses its own action codes for each part (12010 to 12025) instead of the
            ' 100/101 pair used by most statements.
            R_sMatch(500, 12010)
            R_sMatch(521, 12015)
            R_sMatch(517, 0)
            R_sMatch(522, 12020)
            R_sMatch(501, 12025)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 41 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(41, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            ' Token 516 arguments are matched with action 164 here; other positions elsewhere use
            ' 163 or 165 for the same token.
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

        ElseIf R_RotLex.TOKEN.Codigo = 45 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(45, 13010)

        ElseIf R_RotLex.TOKEN.Codigo = 46 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)

            ' Argument readers called with True accept an omitted argument: they run a filler
            ' action without consuming anything, so the following R_sMatch(517, 0) takes the
            ' separator that comes right after the gap.
            IDDATA(False)
            R_sMatch(517, 0)
            IDSTR(False)
            R_sMatch(517, 0)
            IDDATA(True)
            R_sMatch(517, 0)
            R_sMatch(522, 190)
            R_sMatch(517, 0)
            R_iLimMin = 0
            R_iLimMax = 1
            R_sMatch(522, 213)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 48 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            ' The keyword is matched by its current code, which the ElseIf has already fixed to
            ' 48, so the match always succeeds.
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(522, 14010)
            R_sMatch(517, 0)
            IDNUM(True)
            R_sMatch(517, 0)
            IDDATA(True)
            R_sMatch(517, 0)
            IDSTR(True)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 49 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(522, 14010)
            R_sMatch(517, 0)
            ' The three slots that follow are each optional but at least one must be filled. An
            ' empty slot runs action 221 and leaves the separator for the next R_sMatch. For
            ' example, with 517, 517 and then a 516, the first two slots run action 221 each, the
            ' third matches 516 with action 165 and sets the flag.
            R_fExisteParam = False
            If R_RotLex.TOKEN.Codigo = 516 Then
                R_sMatch(516, 164)
                R_fExisteParam = True
            ElseIf R_RotLex.TOKEN.Codigo = 517 Then
                ' An empty slot shows up as the separator itself being current; any token other
                ' than 516 or the separator raises error 54.
                If Not R_fSemantica(221) Then Err.Raise(17)
            Else
                Erro.Codigo = 54
                Err.Raise(17)
            End If

            R_sMatch(517, 0)
            If R_RotLex.TOKEN.Codigo = 516 Then
                R_sMatch(516, 163)
                R_fExisteParam = True
            ElseIf R_RotLex.TOKEN.Codigo = 517 Then
                If Not R_fSemantica(221) Then Err.Raise(17)
            Else
                Erro.Codigo = 54
                Err.Raise(17)
            End If

            ' This is the last slot, so an empty third slot is recognised by the closing token 501
            ' rather than by a separator.
            R_sMatch(517, 0)
            If R_RotLex.TOKEN.Codigo = 516 Then
                R_sMatch(516, 165)
                R_fExisteParam = True
            ElseIf R_RotLex.TOKEN.Codigo = 501 Then
                If Not R_fSemantica(221) Then Err.Raise(17)
            Else
                Erro.Codigo = 54
                Err.Raise(17)
            End If

            ' All three slots empty: the statement carries no argument at all and is rejected with
            ' error 712.
            If Not R_fExisteParam Then
                Erro.Codigo = 712
                Err.Raise(17)
            End If

            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 55 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            IDDATA(False)
            R_sMatch(517, 0)
            IDSTR(True)
            R_sMatch(517, 0)

            ' A 521 token is accepted here only when its lexeme is blank after Trim, and is
            ' matched with action 215. A non-blank 521 raises error 54, and any other token must
            ' be 522, matched with action 218.
            If R_RotLex.TOKEN.Codigo = 521 Then
                If Trim(R_RotLex.TOKEN.Lexeme) <> "" Then
                    Erro.Codigo = 54
                    Err.Raise(17)
                End If
                R_sMatch(521, 215)
            Else
                R_sMatch(522, 218)
            End If

            R_sMatch(517, 0)
            IDDATA(False)
            R_sMatch(517, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            IDNUM(False)
            R_sMatch(517, 0)
            IDDATA(False)
            R_sMatch(517, 0)
            IDSTR(False)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 56 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            IDDATA(False)
            R_sMatch(517, 0)
            IDSTR(True)
            R_sMatch(517, 0)

            If R_RotLex.TOKEN.Codigo = 521 Then
                If Trim(R_RotLex.TOKEN.Lexeme) <> "" Then
                    Erro.Codigo = 54
                    Err.Raise(17)
                End If
                R_sMatch(521, 215)
            Else
                R_sMatch(522, 218)
            End If

            R_sMatch(517, 0)
            IDDATA(False)
            R_sMatch(517, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            ' Same three-optional-slot scheme as token 49, except that empty slots run action 214
            ' instead of 221.
            R_fExisteParam = False
            If R_RotLex.TOKEN.Codigo = 516 Then
                R_sMatch(516, 164)
                R_fExisteParam = True
            ElseIf R_RotLex.TOKEN.Codigo = 517 Then
                If Not R_fSemantica(214) Then Err.Raise(17)
            Else
                Erro.Codigo = 54
                Err.Raise(17)
            End If

            R_sMatch(517, 0)
            If R_RotLex.TOKEN.Codigo = 516 Then
                R_sMatch(516, 163)
                R_fExisteParam = True
            ElseIf R_RotLex.TOKEN.Codigo = 517 Then
                If Not R_fSemantica(214) Then Err.Raise(17)
            Else
                Erro.Codigo = 54
                Err.Raise(17)
            End If

            R_sMatch(517, 0)
            If R_RotLex.TOKEN.Codigo = 516 Then
                R_sMatch(516, 165)
                R_fExisteParam = True
            ElseIf R_RotLex.TOKEN.Codigo = 501 Then
                ' As in token 49, the third empty slot is detected by token 501 because no
                ' separator follows the last argument.
                If Not R_fSemantica(214) Then Err.Raise(17)
            Else
                Erro.Codigo = 54
                Err.Raise(17)
            End If

            If Not R_fExisteParam Then
                Erro.Codigo = 712
                Err.Raise(17)
            End If

            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 57 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(57, 0)
            ' Token 57 is followed directly by a 518 token with action 14005; no argument list is
            ' read.
            R_sMatch(518, 14005)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 58 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            IDDATA(False)
            R_sMatch(517, 0)
            IDDATA(False)
            R_sMatch(517, 0)
            ' Positions are fixed: 164, 165 and 163 are distinct actions for 516 tokens in the
            ' third, fourth and fifth argument slots.
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 165)
            R_sMatch(517, 0)
            R_sMatch(516, 163)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 60 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            IDDATA(False)
            R_sMatch(517, 0)
            ' The 213 argument here is bounded 0 to 1; the two IDNUM arguments that follow are
            ' mandatory.
            R_iLimMin = 0
            R_iLimMax = 1
            R_sMatch(522, 213)
            R_sMatch(517, 0)
            IDNUM(False)
            R_sMatch(517, 0)
            IDNUM(False)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 62 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 165)
            R_sMatch(517, 0)
            R_sMatch(516, 163)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 63 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 165)
            R_sMatch(517, 0)
            R_sMatch(516, 163)
            R_sMatch(517, 0)
            R_sMatch(516, 163)
            R_sMatch(517, 0)
            R_sMatch(516, 165)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 64 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            ' Statements 64 to 67 bound their first 213 argument to 1 to 2 before reading a run of
            ' 516 arguments.
            R_iLimMin = 1
            R_iLimMax = 2
            R_sMatch(522, 213)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 165)
            R_sMatch(517, 0)
            R_sMatch(516, 163)
            R_sMatch(501, 101)

        ElseIf R_RotLex.TOKEN.Codigo = 65 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_iLimMin = 1
            R_iLimMax = 2
            R_sMatch(522, 213)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 163)
            R_sMatch(517, 0)
            R_sMatch(516, 165)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 66 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_iLimMin = 1
            R_iLimMax = 2
            R_sMatch(522, 213)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 165)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 67 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_iLimMin = 1
            R_iLimMax = 2
            R_sMatch(522, 213)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 163)
            R_sMatch(501, 101)

        ElseIf R_RotLex.TOKEN.Codigo = 68 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 163)
            R_sMatch(501, 101)

        ElseIf R_RotLex.TOKEN.Codigo = 69 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

        ElseIf R_RotLex.TOKEN.Codigo = 70 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(516, 165)
            R_sMatch(517, 0)
            R_sMatch(516, 165)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

        ElseIf R_RotLex.TOKEN.Codigo = 71 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(516, 163)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

        ElseIf R_RotLex.TOKEN.Codigo = 72 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 163)
            R_sMatch(501, 101)

        ElseIf R_RotLex.TOKEN.Codigo = 73 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            R_sMatch(516, 163)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 75 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            IDDATA(False)
            R_sMatch(517, 0)
            IDDATA(False)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 78 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            ' Token 78 takes one 521 argument followed by a fixed run of 516 arguments, every one
            ' matched with action 164; adding or removing a position changes the accepted arity.
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 79 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(79, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 81 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 83 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            ' Every statement in this run has a fixed arity: a missing or extra argument makes the
            ' next R_sMatch see the wrong token and raise its mapped error.
            R_sMatch(501, 101)

        ElseIf R_RotLex.TOKEN.Codigo = 84 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 86 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 87 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 90 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 91 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(516, 163)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 94 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 96 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            IDNUM(False)
            ' IDNUM(False): the single argument is mandatory.
            R_sMatch(501, 101)
            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 97 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(521, 212)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(517, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

            '-------------------------------------------------------------------
        ElseIf R_RotLex.TOKEN.Codigo = 98 Then
            R_iLinImg = R_iLinha
            R_iSetLinImg = 1
            R_sMatch(R_RotLex.TOKEN.Codigo, 100)
            R_sMatch(500, 0)
            R_sMatch(516, 164)
            R_sMatch(501, 101)

        Else
            ' No statement starts with the current code, so the text is rejected with error 51.
            Erro.Codigo = 51
            Err.Raise(17)
            '-------------------------------------------------------------------
        End If

        ' Loops back so that any number of statements can follow one another in the same block.
        GoTo Start

Fim:

        ' The end marker has no line of its own, so the recorded line is one past the current line
        ' before action 9000 runs; a false return from that action raises error 17.
        R_iLinImg = R_iLinha + 1
        R_iSetLinImg = 1
        If Not R_fSemantica(9000) Then
            Err.Raise(17)
        End If

    End Sub

    ''' <summary>
    ''' Reads "operand relation operand [logic operand relation operand]": the left operand may be
    ''' any of seven token kinds (action 1010), then OPREL reads the relation and FATOR the right
    ''' side plus an optional logical continuation.
    ''' </summary>
    Sub COND()
        Select Case R_RotLex.TOKEN.Codigo
            Case 516, 519, 520, 521, 522, 524, 525
                R_sMatch(R_RotLex.TOKEN.Codigo, 1010)
            Case Else
                Erro.Codigo = 63
                Err.Raise(17)
        End Select

        OPREL()
        FATOR()
    End Sub

    ''' <summary>
    ''' Second half of a compound condition: the same shape as COND but without token 525 on either
    ''' side and without a further OPLOG. A condition therefore holds at most one logical connector;
    ''' for example a 510 b, then token 1, then c 511 d is accepted, but a third comparison is not.
    ''' </summary>
    Sub COND1()
        Select Case R_RotLex.TOKEN.Codigo
            Case 516, 519, 520, 521, 522, 524
                R_sMatch(R_RotLex.TOKEN.Codigo, 1010)
            Case Else
                Erro.Codigo = 63
                Err.Raise(17)
        End Select

        OPREL()
        ' The right operand is matched with action 1020, the same action FATOR uses for the right
        ' side of the first comparison.
        Select Case R_RotLex.TOKEN.Codigo
            Case 516, 519, 520, 521, 522, 524
                R_sMatch(R_RotLex.TOKEN.Codigo, 1020)
            Case Else
                Erro.Codigo = 63
                Err.Raise(17)
        End Select

    End Sub

    ''' <summary>
    ''' Parses a flat arithmetic expression from token 530 to token 531: operand, then any number of
    ''' operator/operand pairs, where operators are codes 506 to 509 and operands are 516, 519, 520,
    ''' 522 or 524. A nested 530 is not an operand, so expressions cannot be nested.
    ''' </summary>
    Sub EXPR0()

        ' Markers record what has been read: 1 for the opening, 2 for the first operand, 3 for
        ' each operator and 4 for each following operand.
        Dim lStk As New Stack(Of Integer)

        ' Class 7 is written into the current token before the opening is matched, so action 300
        ' runs with that class set.
        R_RotLex.TOKEN.Classe = 7
        R_sMatch(530, 300)
        lStk.Push(1)
        GoTo OPERANDO

FECHA:
        R_sMatch(531, 304)
        Exit Sub

OPERANDO:
        Select Case R_RotLex.TOKEN.Codigo
            Case 516, 519, 520, 522, 524
                R_sMatch(R_RotLex.TOKEN.Codigo, 301)
                lStk.Push(2)
            Case Else
                Erro.Codigo = 54
                Err.Raise(17)
                Exit Sub
        End Select

        ' After each operand only an operator or the closing 531 may follow; anything else raises
        ' error 84. An operator with no operand after it raises error 54.
        Do While True
            Select Case R_RotLex.TOKEN.Codigo
                Case 506 To 509
                    R_sMatch(R_RotLex.TOKEN.Codigo, 302)
                    lStk.Push(3)
                Case 531
                    GoTo RETORNO
                Case Else
                    Erro.Codigo = 84
                    Err.Raise(17)
                    Exit Sub
            End Select

            Select Case R_RotLex.TOKEN.Codigo
                Case 516, 519, 520, 522, 524
                    R_sMatch(R_RotLex.TOKEN.Codigo, 303)
                    lStk.Push(4)
                Case Else
                    Erro.Codigo = 54
                    Err.Raise(17)
                    Exit Sub
            End Select
        Loop

' Pops markers until the 1 pushed at entry, then jumps to FECHA to match the closing with action
' 304. For the tokens 530 a 506 b 531, the stack holds 1, 2, 3, 4 and is popped 4, 3, 2, 1.
RETORNO:
        Do While True
            If lStk.Count = 0 Then
                Err.Raise(3)
            End If
            Select Case lStk.Pop()
                Case 1
                    GoTo FECHA
                Case 2, 3, 4
                Case Else
                    Exit Do
            End Select
        Loop

    End Sub

    ''' <summary>
    ''' Right-hand operand of the first comparison (action 1020), then OPLOG for an optional logical
    ''' continuation.
    ''' </summary>
    Sub FATOR()
        Select Case R_RotLex.TOKEN.Codigo
            Case 516, 519, 520, 521, 522, 524, 525
                R_sMatch(R_RotLex.TOKEN.Codigo, 1020)
            Case Else
                Erro.Codigo = 63
                Err.Raise(17)
        End Select

        OPLOG()

    End Sub

    ''' <summary>
    ''' Parses a built-in call, dispatching on its keyword code. Most calls match the keyword with
    ''' action 102, 103 or 104 and the closing 501 with action 105; the arguments in between follow
    ''' a fixed per-keyword layout built from direct matches and the IDNUM/IDSTR/IDDATA readers. An
    ''' unknown keyword raises error 54.
    ''' </summary>
    Sub FUNCAO()

        ' Class 70 is written into the current token before the keyword is matched, so the
        ' keyword's action runs with that class.
        R_RotLex.TOKEN.Classe = 70
        Select Case R_RotLex.TOKEN.Codigo
            Case 6, 7, 11, 12
                R_sMatch(R_RotLex.TOKEN.Codigo, 20001)
                R_sMatch(500, 0)
                ' Both arguments are matched by whatever code is current, so any token is accepted
                ' in these two positions; the closing uses action 0 instead of 105.
                R_sMatch(R_RotLex.TOKEN.Codigo, 20002)
                R_sMatch(517, 0)
                R_sMatch(R_RotLex.TOKEN.Codigo, 20003)
                R_sMatch(501, 0)
            Case 13
                R_sMatch(R_RotLex.TOKEN.Codigo, 20005)
                R_sMatch(500, 0)
                ' The single 521 argument is optional; if neither 521 nor 501 follows, nothing
                ' more is consumed here and the next match in the caller sees that token.
                If R_RotLex.TOKEN.Codigo = 521 Then
                    R_sMatch(521, 20006)
                    R_sMatch(501, 0)
                ElseIf R_RotLex.TOKEN.Codigo = 501 Then
                    R_sMatch(501, 20007)
                End If
            Case 14
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDSTR(False)
                R_sMatch(517, 0)
                ' A blank 521 lexeme is accepted as an empty argument (action 220 here), a
                ' non-blank one raises error 54; otherwise the argument must be a 522 token with
                ' action 218.
                If R_RotLex.TOKEN.Codigo = 521 Then
                    If Trim(R_RotLex.TOKEN.Lexeme) <> "" Then
                        Erro.Codigo = 54
                        Err.Raise(17)
                    End If
                    R_sMatch(521, 220)
                Else
                    R_sMatch(522, 218)
                End If
                R_sMatch(517, 0)
                IDDATA(True)
                R_sMatch(517, 0)
                ' The lexeme is saved before R_sMatch advances, because after the match TOKEN
                ' already holds the next token.
                R_sRubTot = R_RotLex.TOKEN.Lexeme
                R_sMatch(522, 190)
                R_sMatch(517, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(501, 105)
            Case 15
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDSTR(False)
                R_sMatch(517, 0)
                If R_RotLex.TOKEN.Codigo = 521 Then
                    If Trim(R_RotLex.TOKEN.Lexeme) <> "" Then
                        Erro.Codigo = 54
                        Err.Raise(17)
                    End If
                    R_sMatch(521, 214)
                Else
                    R_sMatch(522, 218)
                End If
                R_sMatch(517, 0)
                R_sRubTot = R_RotLex.TOKEN.Lexeme
                R_sMatch(522, 190)
                R_sMatch(517, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(517, 0)
                R_sMatch(522, 211)
                R_sMatch(501, 105)

            Case 18
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                R_sMatch(521, 219)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(501, 105)

            Case 20
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                ' Val converts the leading numeric part of the lexeme before the token is consumed
                ' by the following match.
                R_sRubTot = Val(R_RotLex.TOKEN.Lexeme)
                R_sMatch(522, 190)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(517, 0)
                ' This second 213 match has no fresh bounds, so it still runs with the 0 to 1 pair
                ' written just above.
                R_sMatch(522, 213)
                ' The last two arguments are optional as a pair: either both are given after a
                ' separator, or action 215 runs twice, once for each missing argument.
                If R_RotLex.TOKEN.Codigo = 517 Then
                    R_sMatch(517, 0)
                    IDNUM(False)
                    R_sMatch(517, 0)
                    R_iLimMin = 1
                    R_iLimMax = 2
                    R_sMatch(522, 213)
                Else
                    If Not R_fSemantica(215) Then Err.Raise(17)
                    If Not R_fSemantica(215) Then Err.Raise(17)
                End If
                R_sMatch(501, 105)

            Case 21
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                R_sMatch(522, 190)
                R_sMatch(517, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                ' The date argument is optional; when the separator is absent, action 214 stands
                ' in for it.
                If R_RotLex.TOKEN.Codigo = 517 Then
                    R_sMatch(517, 0)
                    IDDATA(False)
                ElseIf Not R_fSemantica(214) Then
                    Err.Raise(17)
                End If
                R_sMatch(501, 105)

            Case 22
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                R_sMatch(522, 20010)
                R_sMatch(517, 0)
                IDNUM(False)
                ' The rounding mode value decides the arity: for 4 or 5 a third argument (action
                ' 20011) is required, otherwise action 20012 runs and no third argument is read.
                If R_iModoArred = 4 Or R_iModoArred = 5 Then
                    R_sMatch(517, 0)
                    R_sMatch(522, 20011)
                ElseIf Not R_fSemantica(20012) Then
                    Err.Raise(17)
                End If
                R_sMatch(501, 105)

            Case 23
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                R_sMatch(521, 216)
                R_sMatch(501, 105)

            Case 24
                R_sMatch(R_RotLex.TOKEN.Codigo, 104)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                R_sMatch(521, 216)
                R_sMatch(501, 105)

            Case 25
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(501, 105)

            Case 26
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                R_sMatch(521, 216)
                R_sMatch(501, 105)

            Case 27
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(501, 105)

            Case 29
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                R_sRubTot = Val(R_RotLex.TOKEN.Lexeme)
                R_sMatch(522, 190)
                R_sMatch(517, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(517, 0)
                R_sMatch(521, 212)
                R_sMatch(517, 0)
                R_sMatch(522, 217)
                R_sMatch(517, 0)
                ' The fifth argument may be 516, 520 or 524 with the same actions IDDATA uses, or
                ' a 521 token only while R_iModoBusca is 0; anything else raises error 54.
                If R_RotLex.TOKEN.Codigo = 516 Then
                    R_sMatch(516, 160)
                ElseIf R_RotLex.TOKEN.Codigo = 520 Then
                    R_sMatch(520, 200)
                ElseIf R_RotLex.TOKEN.Codigo = 524 Then
                    R_sMatch(524, 240)
                ElseIf R_RotLex.TOKEN.Codigo = 521 And R_iModoBusca = 0 Then
                    R_sMatch(521, 212)
                Else
                    Erro.Codigo = 54
                    Err.Raise(17)
                End If
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(517, 0)
                R_sMatch(522, 213)
                ' Two trailing optional arguments, each filled by action 215 when its separator is
                ' absent; the second one is bounded 1 to 2.
                If R_RotLex.TOKEN.Codigo = 517 Then
                    R_sMatch(517, 0)
                    R_sMatch(522, 213)
                ElseIf Not R_fSemantica(215) Then
                    Err.Raise(17)
                End If
                If R_RotLex.TOKEN.Codigo = 517 Then
                    R_sMatch(517, 0)
                    R_iLimMin = 1
                    R_iLimMax = 2
                    R_sMatch(522, 213)
                ElseIf Not R_fSemantica(215) Then
                    Err.Raise(17)
                End If
                R_sMatch(501, 105)

            Case 30
                R_sMatch(R_RotLex.TOKEN.Codigo, 104)
                R_sMatch(500, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(501, 105)

            Case 31
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                ' Both arguments must be 521 tokens; the explicit checks raise error 54 instead of
                ' the 225 that R_sMatch would set for a missing 521.
                If R_RotLex.TOKEN.Codigo = 521 Then
                    R_sMatch(521, 212)
                Else
                    Erro.Codigo = 54
                    Err.Raise(17)
                End If
                R_sMatch(517, 0)
                If R_RotLex.TOKEN.Codigo = 521 Then
                    R_sMatch(521, 212)
                Else
                    Erro.Codigo = 54
                    Err.Raise(17)
                End If
                R_sMatch(501, 105)

            Case 32
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                R_sMatch(522, 190)
                R_sMatch(501, 105)

            Case 33
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(517, 0)
                IDSTR(False)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(501, 105)

            Case 35
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                R_sMatch(521, 212)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(501, 105)

            Case 37
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                R_sMatch(522, 190)
                R_sMatch(517, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(501, 105)

            Case 38
                ' Keyword 38 uses its own actions, 20020 for the keyword and 20021 for its one 522
                ' argument.
                R_sMatch(R_RotLex.TOKEN.Codigo, 20020)
                R_sMatch(500, 0)
                R_sMatch(522, 20021)
                R_sMatch(501, 105)

            Case 39
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(501, 105)

            Case 42
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                R_sMatch(522, 211)
                R_sMatch(501, 105)

            Case 43
                R_sMatch(R_RotLex.TOKEN.Codigo, 104)
                R_sMatch(500, 0)
                R_sMatch(521, 212)
                R_sMatch(501, 105)

            Case 44
                R_sMatch(R_RotLex.TOKEN.Codigo, 103)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(501, 105)

            Case 47
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                R_sMatch(522, 211)
                R_sMatch(501, 105)

            Case 50
                R_sMatch(R_RotLex.TOKEN.Codigo, 104)
                R_sMatch(500, 0)
                R_sMatch(501, 105)

            Case 51
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDSTR(False)
                R_sMatch(501, 105)

            Case 52
                R_sMatch(R_RotLex.TOKEN.Codigo, 104)
                R_sMatch(500, 0)
                IDSTR(True)
                R_sMatch(501, 105)

            Case 53
                R_sMatch(R_RotLex.TOKEN.Codigo, 104)
                R_sMatch(500, 0)
                R_sMatch(501, 105)

            Case 54
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                R_sMatch(521, 212)
                R_sMatch(501, 105)

            Case 59
                R_sMatch(R_RotLex.TOKEN.Codigo, 103)
                R_sMatch(500, 0)
                R_sMatch(501, 105)

            Case 61
                R_sMatch(R_RotLex.TOKEN.Codigo, 103)
                R_sMatch(500, 0)
                IDSTR(False)
                R_sMatch(517, 0)
                R_iLimMin = 1
                ' Wide bounds of 1 to 250 are set for this 213 argument.
                R_iLimMax = 250
                R_sMatch(522, 213)
                R_sMatch(501, 105)

            Case 74
                R_sMatch(R_RotLex.TOKEN.Codigo, 103)
                R_sMatch(500, 0)
                R_iLimMin = 0
                ' Bounds 0 to 2 here, unlike the 0 to 1 used for the leading 213 argument of
                ' keywords 33 and 80.
                R_iLimMax = 2
                R_sMatch(522, 213)
                R_sMatch(517, 0)
                IDSTR(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(501, 105)

            Case 76
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                R_sMatch(516, 162)
                R_sMatch(501, 105)

            Case 77
                R_sMatch(R_RotLex.TOKEN.Codigo, 103)
                R_sMatch(500, 0)
                IDSTR(False)
                R_sMatch(517, 0)
                R_iLimMin = 1
                R_iLimMax = 250
                R_sMatch(522, 213)
                R_sMatch(517, 0)
                R_iLimMin = 1
                R_iLimMax = 250
                R_sMatch(522, 213)
                R_sMatch(501, 105)

            Case 80
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(517, 0)
                IDSTR(False)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                IDSTR(False)
                R_sMatch(501, 105)

            Case 82
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(501, 105)

            Case 85
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(501, 105)

            Case 88
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(501, 105)

            Case 89
                R_sMatch(R_RotLex.TOKEN.Codigo, 103)
                R_sMatch(500, 0)
                IDSTR(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(501, 105)

            Case 92
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                R_sMatch(521, 219)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                R_iLimMin = 0
                R_iLimMax = 1
                R_sMatch(522, 213)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(501, 105)

            Case 93
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                IDDATA(False)
                R_sMatch(517, 0)
                R_sMatch(521, 212)
                R_sMatch(501, 105)

            Case 95
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDSTR(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(501, 105)

            Case 99
                R_sMatch(R_RotLex.TOKEN.Codigo, 102)
                R_sMatch(500, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(517, 0)
                IDNUM(False)
                R_sMatch(501, 105)

            Case 100
                R_sMatch(R_RotLex.TOKEN.Codigo, 104)
                R_sMatch(500, 0)
                R_sMatch(501, 105)

            Case 101
                R_sMatch(R_RotLex.TOKEN.Codigo, 104)
                R_sMatch(500, 0)
                IDSTR(True)
                R_sMatch(501, 105)

            ' Unknown keyword: this is also where IDATR ends up for any value that is neither an
            ' expression nor a simple operand.
            Case Else
                Erro.Codigo = 54
                Err.Raise(17)
                '-------------------------------------------------------------------
        End Select

    End Sub

    ''' <summary>
    ''' Right-hand side of an assignment: token 530 starts an expression, a simple operand is
    ''' matched with action 2015, and anything else is treated as a built-in call by FUNCAO.
    ''' </summary>
    Sub IDATR()

        Select Case R_RotLex.TOKEN.Codigo
            Case 530
                EXPR0()
            Case 516, 519, 520, 521, 522, 524, 525
                R_sMatch(R_RotLex.TOKEN.Codigo, 2015)
            Case Else
                FUNCAO()
        End Select

    End Sub

    ''' <summary>
    ''' Reads a numeric argument, choosing an action by token kind (516 gives 161, 519 gives 191,
    ''' 520 gives 201, 522 gives 211, 524 gives 241). When pOpcional is True and no accepted token
    ''' is current, action 215 stands in for it and nothing is consumed; otherwise error 54 is
    ''' raised.
    ''' </summary>
    Sub IDNUM(pOpcional As Boolean)

        If R_RotLex.TOKEN.Codigo = 516 Then
            R_sMatch(516, 161)
        ElseIf R_RotLex.TOKEN.Codigo = 519 Then
            R_sMatch(519, 191)
        ElseIf R_RotLex.TOKEN.Codigo = 520 Then
            R_sMatch(520, 201)
        ElseIf R_RotLex.TOKEN.Codigo = 522 Then
            R_sMatch(522, 211)
        ElseIf R_RotLex.TOKEN.Codigo = 524 Then
            R_sMatch(524, 241)
        ElseIf pOpcional Then
            If Not R_fSemantica(215) Then Err.Raise(17)
        Else
            Erro.Codigo = 54
            Err.Raise(17)
        End If

    End Sub

    ''' <summary>
    ''' Reads a text argument from 516, 520, 524 or 521 tokens; an omitted optional argument runs
    ''' action 214 without consuming a token, a missing mandatory one raises error 54.
    ''' </summary>
    Sub IDSTR(pOpcional As Boolean)

        If R_RotLex.TOKEN.Codigo = 516 Then
            R_sMatch(516, 162)
        ElseIf R_RotLex.TOKEN.Codigo = 520 Then
            R_sMatch(520, 202)
        ElseIf R_RotLex.TOKEN.Codigo = 524 Then
            R_sMatch(524, 242)
        ElseIf R_RotLex.TOKEN.Codigo = 521 Then
            R_sMatch(521, 212)
        ElseIf pOpcional Then
            If Not R_fSemantica(214) Then Err.Raise(17)
        Else
            Erro.Codigo = 54
            Err.Raise(17)
        End If

    End Sub

    'pOpcional define se o campo de entrada pode ou não estar vazio
    Sub IDDATA(pOpcional As Boolean)
        ' Tokens 516, 520 and 524 use the same actions (160, 200, 240) as FUNCAO case 29, so a
        ' change to one mapping may need the other.
        If R_RotLex.TOKEN.Codigo = 516 Then
            R_sMatch(516, 160)
        ElseIf R_RotLex.TOKEN.Codigo = 520 Then
            R_sMatch(520, 200)
        ElseIf R_RotLex.TOKEN.Codigo = 524 Then
            R_sMatch(524, 240)
        ElseIf R_RotLex.TOKEN.Codigo = 525 Then
            R_sMatch(525, 210)
        ElseIf R_RotLex.TOKEN.Codigo = 521 Then
            ' A blank 521 is treated like an omitted argument (action 214) but, unlike an
            ' omission, the token is consumed; a non-blank one goes to action 210, the same as
            ' token 525.
            If Trim(R_RotLex.TOKEN.Lexeme) <> "" Then
                R_sMatch(521, 210)
            Else
                R_sMatch(521, 214)
            End If

        ElseIf pOpcional Then
            If Not R_fSemantica(214) Then Err.Raise(17)
        Else
            Erro.Codigo = 54
            Err.Raise(17)
        End If
    End Sub

    ''' <summary>
    ''' Reads a separator-delimited list of 521, 522 or 525 items, each with action 5020. Items are
    ''' optional: an empty list, a leading separator and two separators in a row are all accepted,
    ''' for example 521, then 517 twice, then 522. The list ends at the first token that is neither
    ''' an item nor a separator.
    ''' </summary>
    Sub LSTEXEC()
Start:
        If R_RotLex.TOKEN.Codigo = 521 Or _
           R_RotLex.TOKEN.Codigo = 522 Or _
           R_RotLex.TOKEN.Codigo = 525 Then
            R_sMatch(R_RotLex.TOKEN.Codigo, 5020)
        End If
        If R_RotLex.TOKEN.Codigo = 517 Then
            R_sMatch(517, 0)
            GoTo Start
        End If
    End Sub

    ''' <summary>
    ''' Optional logical continuation: token 1 (action 0) or token 4 (action 1025) is followed by
    ''' exactly one more comparison through COND1; with neither token present nothing is consumed.
    ''' </summary>
    Sub OPLOG()
        If R_RotLex.TOKEN.Codigo = 1 Then
            R_sMatch(1, 0)
            COND1()
        ElseIf R_RotLex.TOKEN.Codigo = 4 Then
            R_sMatch(4, 1025)
            COND1()
        End If

    End Sub

    Sub OPREL()
        ' Relational operators are the six codes 510 to 515, all matched with action 1015;
        ' anything else raises error 62.
        If R_RotLex.TOKEN.Codigo >= 510 And R_RotLex.TOKEN.Codigo <= 515 Then
            R_sMatch(R_RotLex.TOKEN.Codigo, 1015)
        Else
            Erro.Codigo = 62
            Err.Raise(17)
        End If
    End Sub

    ''' <summary>
    ''' Translates the rule text in R_RotLex.R_sBufFonte. Returns 0 on success and -1 on any
    ''' failure, with the reason left in Erro. On failure the object for R_sCodRegra is removed, so
    ''' no partial result remains under that key.
    ''' </summary>
    Function R_fTradutor() As Short

        On Error GoTo Trata_Erro_Trad

        R_Semant.R_iEndCod = 0
        R_fOpLog = 0
        R_iNvlCmd = 0
        R_iSetLinImg = 0

        With Erro
            .Codigo = 0
            .Descricao = ""
            .Tipo = crEnumTipoErro.ERRO_SISTEMA
            .Onde = ""
        End With

        ' Failure is the default; only a complete parse followed by a successful R_sAjustaRotulos
        ' sets 0.
        R_fTradutor = -1

        With oCodObj
            oCodObj.RemoveObjeto(R_sCodRegra)
            ' If the store reports Retorno after removal, the function returns -1 before any
            ' parser state is touched.
            If .Retorno Then Exit Function
        End With

        ReDim R_Semant.R_vCodExec(0)
        ReDim R_Semant.R_iStack(0)

        ' -1 marks the semantic stack as empty; the arrays were just shrunk to one element.
        R_Semant.R_iSP = -1
        R_Semant.R_iSPTopo = 0
        Erro.Codigo = 0

        R_RotLex.R_iPosTexto = 0
        R_iLinha = 1
        R_RotLex.R_iTamTexto = VB6Methods.Len6(R_RotLex.R_sBufFonte)

        ' Code 0 is written before action 99901 runs, so it does not see the last token of a
        ' previous translation; the lexer call that follows reads the first real token.
        R_RotLex.TOKEN.Codigo = 0

        If Not R_fSemantica(99901) Then
            GoTo L1
        End If

        If Not R_RotLex.R_fLexico() Then
            GoTo L1
        End If

        ' Parses the whole text; any parse error arrives as error 17 in Trata_Erro_Trad rather
        ' than as a return value.
        COMM()

        ' A false result here fails the translation even though parsing succeeded, and the rule's
        ' object is removed.
        If Not R_sAjustaRotulos() Then
            With oCodObj
                .RemoveObjeto(R_sCodRegra)
            End With
            GoTo L1
        End If

        R_fTradutor = 0

L1:
        ' Every path ends here, including the error path through Resume L1, so the semantic stack
        ' array is erased after each translation.
        VB6ArrayMethods.Erase6(R_Semant.R_iStack)

        Exit Function

Trata_Erro_Trad:

        ' Error 17 means the parser or an action has already filled Erro, so it is left as is; any
        ' other positive number is a runtime failure recorded as a system error during
        ' translation.
        If Err.Number > 0 And Err.Number <> 17 Then
            With Erro
                .Codigo = Err.Number
                .Descricao = Err.Description
                .Tipo = crEnumTipoErro.ERRO_SISTEMA
                .Onde = "Tradução"
            End With
        End If

        R_fTradutor = -1
        oCodObj.RemoveObjeto(R_sCodRegra)

        Resume L1

        Resume

    End Function

    ''' <summary>
    ''' Consumes one expected token. On a match, action pRS runs first, while the token is still
    ''' current, then the lexer advances; a false return from either raises error 17 without
    ''' R_sMatch setting Erro.Codigo. On a mismatch, the expected code is mapped to an error number,
    ''' for example an expected 517 gives 55 and an unlisted code gives 57, and error 17 is raised.
    ''' </summary>
    Public Sub R_sMatch(ByRef pToken As Short, ByRef pRS As Short)

        ' These fields are reset on every call, so any later Err.Raise(17) in a statement routine
        ' is reported with this location and the code-error type, even when the routine sets only
        ' Erro.Codigo.
        Erro.Onde = "Analisador Sintático (Match)"
        Erro.Descricao = ""
        Erro.Tipo = crEnumTipoErro.ERRO_CODIGO

        ' Passing the current token code as pToken always matches, which is how callers accept
        ' whatever token is present.
        If pToken = R_RotLex.TOKEN.Codigo Then
            If Not R_fSemantica(pRS) Then Err.Raise(17)
            If Not R_RotLex.R_fLexico() Then
                Err.Raise(17)
            Else
                Exit Sub
            End If
        End If

        Select Case pToken
            Case 3 : Erro.Codigo = 53
            Case 8 : Erro.Codigo = 68
            Case 9 : Erro.Codigo = 56
            Case 28 : Erro.Codigo = 69
            Case 512 : Erro.Codigo = 58
            Case 500 : Erro.Codigo = 59
            Case 501 : Erro.Codigo = 60
            Case 517 : Erro.Codigo = 55
            Case 503 : Erro.Codigo = 61
            Case 516 : Erro.Codigo = 63
            Case 518 : Erro.Codigo = 731
            Case 520 : Erro.Codigo = 226
            Case 521 : Erro.Codigo = 225
            Case 522 : Erro.Codigo = 76
            Case 530 : Erro.Codigo = 98
            Case 531 : Erro.Codigo = 99
            Case Else : Erro.Codigo = 57
        End Select
        Err.Raise(17)

    End Sub

    ''' <summary>
    ''' Parses one or more clauses, each made of token 9 (action 6020), a relation, a 521, 522 or
    ''' 525 value (action 6030, otherwise error 96) and a statement block. COMM returns on the next
    ''' token 9, which starts another pass, or on token 3, which ends the loop for the caller to
    ''' match.
    ''' </summary>
    Sub SEJA()

        Do
            R_sMatch(9, 6020)
            OPREL()
            If R_RotLex.TOKEN.Codigo = 521 Or _
               R_RotLex.TOKEN.Codigo = 522 Or _
               R_RotLex.TOKEN.Codigo = 525 Then
                R_sMatch(R_RotLex.TOKEN.Codigo, 6030)
            Else
                Erro.Codigo = 96
                Err.Raise(17)
            End If
            COMM()
        Loop While R_RotLex.TOKEN.Codigo = 9

    End Sub

    ''' <summary>
    ''' Optional second branch of a conditional: if token 10 is current it is matched with action
    ''' 1030 and a statement block follows; otherwise nothing is consumed and the caller expects
    ''' token 3.
    ''' </summary>
    Sub SENAO()
        If R_RotLex.TOKEN.Codigo = 10 Then  'marcação que identifica que existe uma clausula senao
            R_sMatch(10, 1030)
            COMM()
        End If
    End Sub

End Module
