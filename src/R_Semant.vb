' Builds the executable instruction list for a rule language. R_fSemantica receives a numbered
' semantic action, checks the current token in R_RotLex.TOKEN against state held in R_Ldr, and
' appends instructions to R_vCodExec through R_sGeraCod. Actions pass data to each other through
' the module fields and a small Short stack (R_sPush and R_fPop), so an action that pops expects
' an earlier action to have pushed in a fixed order. Jumps are first emitted with symbolic targets
' such as FIMSE1 or SEJA12 in Desvio, then renamed or replaced by numeric addresses with
' R_sSubstRotulo. R_sAjustaRotulos then rejects any target that is still symbolic and hands each
' instruction to R_Ldr.oCodObj.GeraCodigo, while R_fDesmonta renders one opcode and its operands
' as readable text.
Imports CRLib80
Imports VBLibrary.VB6Methods
Imports VBLibrary.VB6ArrayMethods

Module R_Semant

    'Definições de variaveis globais para análise semantica

    Public R_iStack() As Short
    ''' <summary>
    ''' R_fPop treats any value below zero as an empty stack, and R_sPush increments it before
    ''' storing.
    ''' </summary>
    Public R_iSP As Short                           'top of stack (stack pointer)
    ''' <summary>
    ''' Highest index allocated in R_iStack so far; R_sPush reallocates only when R_iSP moves past
    ''' it.
    ''' </summary>
    Public R_iSPTopo As Short                       'posição do topo de pilha (no array de pilha)
    Public R_vCodExec() As TD_CodExec               'Array Codigo Executavel
    ''' <summary>
    ''' R_sGeraCod increments it before storing, so an instruction's address is its index. A label
    ''' target written as R_iEndCod + 1 therefore means the next instruction still to be emitted.
    ''' </summary>
    Public R_iEndCod As Short                       'endereco corrente no array R_vCodExec()
    ''' <summary>
    ''' Action 6010 resets it and 6020 increments it, so it numbers the clauses of the innermost
    ''' SEJA statement. The count is appended to the SEJA labels that link each clause's comparison
    ''' to the next clause.
    ''' </summary>
    Public R_iSCont As Short                        'no. de casos de uma expr. SEJA
    Public R_iTipoDado As Short                     'tipo dado R_RotLex.TOKEN.Tipo
    ''' <summary>
    ''' Carries an opcode base from one action to the next. Action 1015 sets a comparison base such
    ''' as 2100, which 1020 and 6030 extend. Actions 303 and 20001 set an arithmetic base such as
    ''' 3100, which is then offset by operand kind.
    ''' </summary>
    Public R_iCodOp As Short                        'cod. operação corrente (R_RotLex.TOKEN.Codigo)
    ''' <summary>
    ''' Passed as the constant of the 5010 call that action 105 emits; action 102 sets it to "0",
    ''' and actions 103 and 104 clear it.
    ''' </summary>
    Public R_sRubTot As String = ""                 'nome da Rbr. de Tot.  para o ponto corrente do Codigo
    Public R_sVarNome As String = ""        'nome barra de código
    ''' <summary>
    ''' Set by action 6015. Every case constant checked in 6030 must have this type, and the type is
    ''' added to the comparison opcode.
    ''' </summary>
    Public R_iVarCase As Short                      'tipo da variável de controle da expr.SEJA
    ''' <summary>
    ''' Set by action 2010. Actions 105, 304, 2015, 20003, 20006 and 20007 read it to decide how
    ''' many stack entries to pop and which store opcode to emit.
    ''' </summary>
    Public R_iAtrLType As Short                     'cod. token lido		|Se Lval é a esq.
    Public R_iCndLType As Short                     'tipo do lValue da expr.SEJA
    'se Rval é de uma atribuição

    'Definição de funções para analise semantica

    Public Function R_fDesmonta(ByVal pCodOp As Short, ByVal O1 As Short, ByVal O2 As Short, ByVal A1 As Short, ByVal A2 As Short, ByVal S As String, ByVal L As Short) As String
        ' Renders one instruction as text. The first digit of pCodOp picks the family: 1 move, 2
        ' compare, 3 arithmetic, 4 push, 5 call, 6 jump, 7 declare, 8 message, 9 misc. The last
        ' three digits pick the variant, and their last digit gives the data type. O1, O2, A1 and
        ' A2 are the stored operands, S the constant and L the branch target. Under On Error
        ' Resume Next a failing conversion skips its statement and leaves the value at zero, so an
        ' unknown code gives an empty or partial string instead of an error.
        On Error Resume Next	'tratamento de erro na funçao principal desta

        Dim desc As String = "", aux As String = "", tip As Short, inst As String = "", val1 As Short, val2 As Short
        '*****************************************

        'Defini o que o valor vai representar(veio de uma variavel, pilha, memória buffer, etc)
        val1 = CShort(Microsoft.VisualBasic.Left(CStr(pCodOp), 1))
        ' Example: pCodOp 1231 gives val1 1 and val2 231. For 5010 the last three characters are
        ' "010", so val2 becomes 10.
        val2 = CShort(Microsoft.VisualBasic.Right(CStr(pCodOp), 3))
        '--- Apura campo Tipo de Dado a ser tratado ou manipulado
        tip = CShort(Microsoft.VisualBasic.Right(CStr(val2), 1))
        ' The last digit of val2 maps 0 to Data, 1 to Num and anything else to Str; for 1231 that
        ' digit is 1, so inst is Num. Variants that are always numeric write Num directly instead
        ' of using inst.
        If tip = 0 Then
            inst = "Data"
        ElseIf tip = 1 Then
            inst = "Num"
        Else
            inst = "Str"
        End If

        aux = ""
        'Trata pCodOp que é divido por 1000, onde o valor desta divisão representa a prioridade da operacao
        'Se quosciente(Left(CStr(pCodOp), 1)) for 1 então pCodOp representa uma atribuição, se for 2 representa uma
        'comparação e assim por diante
        'Adicionar demais valores corresponsentes a cada valor de quociente se for o caso
        '********************************************************************************
        Select Case val1
            ' For moves, the hundreds digit of val2 is the source (1 accumulator, 2 variable, 3
            ' rubric, 4 RI, 5 RG, 6 constant, 7 TMP). The tens digit is the destination (0
            ' accumulator, 1 variable, 2 rubric, 3 RI, 4 RG, 5 TMP), and 660 is the system date.
            ' Example: 1231 prints "MOVE VAR(O1).Num -> RI(O2).Num".
            Case 1 'move
                aux = "MOVE "
                Select Case val2
                    Case 110, 111, 112 'move acm
                        desc = "ACM." & inst & " -> VAR(" & CStr(O1) & ")." & inst
                    ' Rubric operands carry no type digit. The operand right after the rubric
                    ' number selects the field: 1 gives Valor and any other value gives Ref. Here
                    ' that operand is O2; in 221 it is A1, and in 321 it is both O2 and A2.
                    Case 121 'move saldo
                        desc = "ACM.Num -> RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 130, 131, 132 'move RI
                        desc = "ACM." & inst & " -> RI(" & CStr(O1) & ")." & inst
                    Case 140, 141, 142 'move rg
                        desc = "ACM." & inst & " -> RG(" & CStr(O1) & ")." & inst
                    ' TMP moves are numeric only. A move from another location puts the TMP index
                    ' in the first operand not used by the source.
                    Case 151
                        desc = "ACM.Num -> TMP(" & CStr(O1) & ")"
                    Case 200, 201, 202 'move var
                        desc = "VAR(" & CStr(O1) & ")." & inst & " -> ACM." & inst
                    Case 210, 211, 212 'var-var
                        desc = "VAR(" & CStr(O1) & ")." & inst & " -> VAR(" & CStr(O2) & ")." & inst
                    Case 221 'var-saldo
                        desc = "VAR(" & CStr(O1) & ")." & inst & " -> RUB(" & CStr(O2) & ")." & IIf(A1 = 1, "Valor", "Ref")
                    Case 230, 231, 232 'var-ri
                        desc = "VAR(" & CStr(O1) & ")." & inst & " -> RI(" & CStr(O2) & ")." & inst
                    Case 240, 241, 242 'var-rg
                        desc = "VAR(" & CStr(O1) & ")." & inst & " -> RG(" & CStr(O2) & ")." & inst
                    Case 251
                        desc = "VAR(" & CStr(O1) & ")." & "Num" & " -> TMP(" & CStr(O2) & ")"
                    Case 301
                        desc = "RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> ACM.Num"
                    Case 311
                        desc = "RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> VAR(" & CStr(A1) & ")." & "Num"
                    Case 321
                        desc = "RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> RUB(" & CStr(A1) & ")." & IIf(A2 = 1, "Valor", "Ref")
                    Case 331
                        desc = "RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> RI(" & CStr(A1) & ")." & "Num"
                    Case 341
                        desc = "RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> RG(" & CStr(A1) & ")." & inst
                    Case 351
                        desc = "RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & " -> TMP(" & CStr(A1) & ")"
                    Case 400, 401, 402 'ri - ???
                        desc = "RI(" & CStr(O1) & ")." & inst & " -> ACM." & inst
                    Case 410, 411, 412 'ri - var
                        desc = "RI(" & CStr(O1) & ")." & inst & " -> VAR(" & CStr(O2) & ")." & inst
                    Case 421 'ri - rub
                        desc = "RI(" & CStr(O1) & ")." & inst & " -> RUB(" & CStr(O2) & ")." & IIf(A1 = 1, "Valor", "Ref")
                    Case 430, 431, 432 'ri - ri
                        desc = "RI(" & CStr(O1) & ")." & inst & " -> RI(" & CStr(O2) & ")." & inst
                    Case 440, 441, 442 'ri - rg
                        desc = "RI(" & CStr(O1) & ")." & inst & " -> RG(" & CStr(O2) & ")." & inst
                    Case 451
                        desc = "RI(" & CStr(O1) & ")." & "Num" & " -> TMP(" & CStr(O2) & ")"
                    Case 500, 501, 502 'rg - ???
                        desc = "RG(" & CStr(O1) & ")." & inst & " -> ACM." & inst
                    Case 510, 511, 512 'rg - var
                        desc = "RG(" & CStr(O1) & ")." & inst & " -> VAR(" & CStr(O2) & ")." & inst
                    Case 521 'rg - rub
                        desc = "RG(" & CStr(O1) & ")." & inst & " -> RUB(" & CStr(O2) & ")." & IIf(A1 = 1, "Valor", "Ref")
                    Case 530, 531, 532 'rg - ri
                        desc = "RG(" & CStr(O1) & ")." & inst & " -> RI(" & CStr(O2) & ")." & inst
                    Case 540, 541, 542 'rg - rg
                        desc = "RG(" & CStr(O1) & ")." & inst & " -> RG(" & CStr(O2) & ")." & inst
                    Case 551 'rg - TMP
                        desc = "RG(" & CStr(O1) & ")." & "Num" & " -> TMP(" & CStr(O2) & ")"
                    ' Constant sources print the S text in place of an operand number, so the
                    ' destination index moves forward to O1.
                    Case 600, 601, 602 'Const - ??? ->
                        desc = "Const." & inst & "(" & S & ") -> ACM." & inst
                    Case 610, 611, 612 'Const - VAR -> VAR
                        desc = "Const. " & inst & "(" & S & ") -> VAR(" & CStr(O1) & ")." & inst
                    Case 621 'Const - RUB -> RUB(
                        desc = "Const. " & inst & "(" & S & ") -> RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 630, 631, 632 'Const - RI
                        desc = "Const. " & inst & "(" & S & ") -> RI(" & CStr(O1) & ")." & inst
                    Case 640, 641, 642 'Const - RG
                        desc = "Const. " & inst & "(" & S & ") -> RG(" & CStr(O1) & ")." & inst
                    Case 651 'COnst Num - TMP
                        desc = "Const. Num(" & S & ") -> TMP(" & CStr(O2) & ")"
                    ' Takes no operands; action 20007 emits it to load the system date before
                    ' storing it into the assignment target.
                    Case 660 'Data Sistema -> ACM.Data
                        desc = "Data Sistema -> ACM.Data"
                    Case 701 'Num Tmp - ACM.Num
                        desc = "TMP(" & CStr(O1) & ").Num -> ACM.Num"
                End Select

            ' For comparisons, the hundreds digit of val2 is the relation (1 EQL, 2 NEQ, 3 LES, 4
            ' GTR, 5 LEQ, 6 GEQ), the tens digit the operand kind (0 variable, 1 rubric, 2 RI, 3
            ' RG, 4 constant) and the units digit the type. L is printed as the branch target.
            ' Example: 2141 prints "EQL  Const.Num(S), L"; there is no prefix because aux stays
            ' empty.
            Case 2
                Select Case val2
                    Case 100, 101, 102 'eql var
                        desc = "EQL  VAR(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 111 'eql saldo
                        desc = "EQL  RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & CStr(L)
                    Case 120, 121, 122 'eql ri
                        desc = "EQL  RI(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 130, 131, 132 'eql rg
                        desc = "EQL  RG(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 140, 141, 142 'eql const
                        desc = "EQL  Const." & inst & "(" & S & "), " & CStr(L)
                    Case 200, 201, 202 'neq var
                        desc = "NEQ  VAR(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 211 'neq saldo
                        desc = "NEQ  RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & CStr(L)
                    Case 220, 221, 222 'neq ri
                        desc = "NEQ  RI(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 230, 231, 232 'neq rg
                        desc = "NEQ  RG(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 240, 241, 242 'neq const
                        desc = "NEQ  Const." & inst & "(" & S & "), " & CStr(L)
                    Case 300, 301, 302 'les var
                        desc = "LES  VAR(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 311 'les saldo
                        desc = "LES  RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & CStr(L)
                    Case 320, 321, 322 'les ri
                        desc = "LES  RI(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 330, 331, 332 'les rg
                        desc = "LES  RG(" & CStr(O1) & ")." & inst & "," & CStr(L)
                    Case 340, 341, 342 'les const
                        desc = "LES  Const." & inst & "(" & S & "), " & CStr(L)
                    Case 400, 401, 402 'gtr var
                        desc = "GTR  VAR(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 411 'gtr saldo
                        desc = "GTR  RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & CStr(L)
                    Case 420, 421, 422 'gtr ri
                        desc = "GTR  RI(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 430, 431, 432 'gtr rg
                        desc = "GTR  RG(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 440, 441, 442 'gtr const
                        desc = "GTR  Const." & inst & "(" & S & "), " & CStr(L)
                    Case 500, 501, 502 'leq var
                        desc = "LEQ  BVR(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 511 'leq saldo
                        desc = "LEQ  RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & CStr(L)
                    Case 520, 521, 522 'leq ri
                        desc = "LEQ  RI(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 530, 531, 532 'leq rg
                        desc = "LEQ  RG(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 540, 541, 542 'leq const
                        desc = "LEQ  Const." & inst & "(" & S & "), " & CStr(L)
                    Case 600, 601, 602 'geq var
                        desc = "GEQ  VAR(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 611 'geq saldo
                        desc = "GEQ  RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref") & ", " & CStr(L)
                    Case 620, 621, 622 'geq ri
                        desc = "GEQ  RI(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 630, 631, 632 'geq rg
                        desc = "GEQ  RG(" & CStr(O1) & ")." & inst & ", " & CStr(L)
                    Case 640, 641, 642 'geq const
                        desc = "GEQ  Const." & inst & "(" & S & "), " & CStr(L)

                End Select

            ' Arithmetic variants are numeric only and always work on the accumulator. The
            ' hundreds digit is the operation (1 ADD, 2 SUB, 3 MUL, 4 DIV), and the units digit
            ' the operand kind (1 variable, 2 rubric, 3 RI, 4 RG, 5 TMP, 6 constant). Example:
            ' 3306 prints "MUL  ACM.Num * Const.Num(S)".
            Case 3
                Select Case val2
                    Case 101
                        desc = "ADD  ACM.Num + VAR(" & CStr(O1) & ").Num "
                    Case 102
                        desc = "ADD  ACM.Num + RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 103
                        desc = "ADD  ACM.Num + RI(" & CStr(O1) & ").Num"
                    Case 104
                        desc = "ADD  ACM.Num + RG(" & CStr(O1) & ").Num"
                    Case 105
                        desc = "ADD  ACM.Num + TMP(" & CStr(O1) & ")"
                    Case 106
                        desc = "ADD  ACM.Num + Cosnt.Num(" & S & ")"
                    Case 201
                        desc = "SUB  ACM.Num - VAR(" & CStr(O1) & ").Num"
                    Case 202
                        desc = "SUB  ACM.Num - RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 203
                        desc = "SUB  ACM.Num - RI(" & CStr(O1) & ").Num"
                    Case 204
                        desc = "SUB  ACM.Num - RG (" & CStr(O1) & ").Num"
                    Case 205
                        desc = "SUB  ACM.Num - TMP(" & CStr(O1) & ")"
                    Case 206
                        desc = "SUB  ACM.Num - Const.Num(" & S & ")"
                    Case 301
                        desc = "MUL  ACM.Num * VAR(" & CStr(O1) & ").Num"
                    Case 302
                        desc = "MUL  ACM.Num * RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 303
                        desc = "MUL  ACM.Num * RI(" & CStr(O1) & ").Num"
                    Case 304
                        desc = "MUL  ACM.Num * BRG(" & CStr(O1) & ").Num"
                    Case 305
                        desc = "MUL  ACM.Num * TMP(" & CStr(O1) & ")"
                    Case 306
                        desc = "MUL  ACM.Num * Const.Num(" & S & ")"
                    Case 401
                        desc = "DIV  ACM.Num / VAR(" & CStr(O1) & ").Num"
                    Case 402
                        desc = "DIV  ACM.Num / RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 403
                        desc = "DIV  ACM.Num / RI(" & CStr(O1) & ").Num"
                    Case 404
                        desc = "DIV  ACM.Num / RG(" & CStr(O1) & ").Num"
                    Case 405
                        desc = "DIV  ACM.Num / TMP(" & CStr(O1) & ")"
                    Case 406
                        desc = "DIV  ACM.Num / Const.Num(" & S & ")"
                End Select

            ' Push variants use the hundreds digit for the kind (1 variable, 2 rubric, 3 RI, 4 RG,
            ' 5 constant). For 4501 the constant text in S is printed, and that is the form many
            ' actions use to pass literal values.
            Case 4
                Select Case val2
                    Case 100, 101, 102 'push var
                        desc = "PUSH VAR(" & CStr(O1) & ")"
                    Case 201 'push saldo
                        desc = "PUSH RUB(" & CStr(O1) & ")." & IIf(O2 = 1, "Valor", "Ref")
                    Case 300, 301, 302 'push ri
                        desc = "PUSH RI(" & CStr(O1) & ")." & inst
                    Case 400, 401, 402 'push rg
                        desc = "PUSH RG(" & CStr(O1) & ")." & inst
                    Case 500, 501, 502 'push const
                        desc = "PUSH Const." & inst & "(" & S & ")"
                End Select

            ' Only 5010 is rendered. An O2 above 99 prints a fixed text, as for the 5010 with O2 =
            ' 100 that action 5030 emits. Smaller values are looked up by index in
            ' R_RotLex.R_vPalReservada, which is how the token code popped by action 101 is shown.
            Case 5
                Select Case val2
                    Case 10 'call
                        If O2 > 99 Then
                            desc = "CALL " & CStr(O2) & "  (fInt@PLISTA)"
                        Else
                            desc = "CALL " & CStr(O2) & "  (" & R_RotLex.R_vPalReservada(O2).ident & ")"
                        End If
                End Select

            ' 6010 prints its target from L, while 6020 prints the constant S, because action
            ' 14005 stores the called name in the constant rather than in the branch field.
            Case 6
                Select Case val2
                    Case 10 'Jump
                        desc = "JUMP " & CStr(L)
                    Case 20 'Gosub
                        desc = "GOSUB " & S
                    Case 30 'ReturN
                        desc = "RETURN"
                End Select

            ' DCLVAR carries the variable name in S and its type in O2, mapped the same way as
            ' inst. Action 99901 emits one for each named symbol-table entry.
            Case 7
                Select Case val2
                    Case 10 'declaração de variavel
                        If O2 = 0 Then
                            inst = "Data"
                        ElseIf O2 = 1 Then
                            inst = "Num"
                        Else
                            inst = "Str"
                        End If
                        desc = "DCLVAR " & S & " Tipo: " & inst
                End Select

            ' SMSG carries the message text in S. An O1 of zero prints Segue and any other value
            ' prints Interrompe, matching the mode stored by action 12020.
            Case 8
                Select Case val2
                    Case 10 'SMSG
                        If O1 = 0 Then
                            desc = "SMSG " & S & ",Segue"
                        Else
                            desc = "SMSG " & S & ",Interrompe"
                        End If
                End Select

            ' Right(..., 3) turns 9020 into val2 20, the variant action 8015 emits. 9000 prints
            ' NOP, 9030 prints STOP and 9040 prints BRAKE.
            Case 9	'Misc
                Select Case val2
                    Case 0 '	NOP
                        desc = "NOP"
                    Case 20 'SETF
                        desc = "SETF BRB(" & CStr(O1) & ").Grava=" & CStr(O2)
                    Case 30 'STOP
                        desc = "STOP"
                    Case 40 '	BRAKE
                        desc = "BRAKE"
                End Select
        End Select

        ' Only moves set aux, so every other family returns desc alone. When no inner case
        ' matches, desc stays empty.
        Return aux & desc
    End Function

    ''' <summary>
    ''' Walks the stack from slot 0 to R_iSP and appends each entry, formatted with Str6 and
    ''' followed by a semicolon, to a local string. With an empty stack the loop body does not run.
    ''' </summary>
    Public Sub poeMsgPilha()
        Dim i As Short, msg As String = ""

        'corresponde a LOAD CRP
        For i = 0 To R_iSP
            msg = msg & Str6(R_iStack(i)) & ";"
        Next i
    End Sub

    ''' <summary>
    ''' Copies the top entry into pRetorno and lowers R_iSP; the slot itself keeps its value. On an
    ''' empty stack it leaves pRetorno unchanged, sets error code 75 in R_Ldr.Erro and returns
    ''' False, which R_fSemantica turns into a jump to RotErro.
    ''' </summary>
    Public Function R_fPop(ByRef pRetorno As Short) As Boolean
        If R_iSP < 0 Then
            R_Ldr.Erro.Codigo = 75
            Return False
        Else
            pRetorno = R_iStack(R_iSP)
            R_iSP = R_iSP - 1
            Return True
        End If
    End Function

    ''' <summary>
    ''' Appends one instruction. pLbl names it so a later branch can point at it, pDsv holds a
    ''' branch target that may still be symbolic, and pCst the constant text. The new address is
    ''' also stored in Linha, so Linha equals the array index for every entry this Sub writes.
    ''' </summary>
    Public Sub R_sGeraCod(ByVal pLbl As String, ByVal pInstr As Short, ByVal pOp1 As Short, ByVal pOp2 As Short, ByVal pAux1 As Short, ByVal pAux2 As Short, ByRef pCst As String, ByVal pDsv As String)
        '--- Gera codigo executavel no array
        R_iEndCod = R_iEndCod + 1
        ' ReDim Preserve grows the array to R_iEndCod + 1 elements on each call and keeps the
        ' instructions already stored.
        ReDim Preserve R_vCodExec(R_iEndCod)
        With R_vCodExec(R_iEndCod)
            .Linha = R_iEndCod
            .Rotulo = pLbl
            .CodOp = pInstr
            .Oper1 = pOp1
            .Oper2 = pOp2
            .Aux1 = pAux1
            .Aux2 = pAux2
            .Const1 = pCst
            .Desvio = pDsv
            ' R_iSetLinImg works as a one-shot flag. Only the first instruction emitted after it
            ' is set gets the source line R_iLinImg. It is cleared here, so the following
            ' instructions get 0.
            If R_Ldr.R_iSetLinImg = 1 Then
                R_Ldr.R_iSetLinImg = 0
                .LinFonte = R_Ldr.R_iLinImg
            Else
                .LinFonte = 0
            End If
        End With
    End Sub

    ''' <summary>
    ''' Back-patches branch targets: every instruction whose Desvio equals pRot gets pEnd instead.
    ''' pEnd may be an address such as "17" or another label name, which is how actions 1025 and
    ''' 1030 hand a pending FIMSE target over to COND or SENAO. The match is on the whole string, so
    ''' FIMSE1 does not match FIMSE10.
    ''' </summary>
    Public Sub R_sSubstRotulo(ByVal pRot As String, ByVal pEnd As String, Optional ByVal pTpCond As Short = 0)
        On Error GoTo RotErro
        Dim i As Short
        ' The whole array is scanned on every call, from index 0 and including entries already
        ' resolved, so a label is patched wherever it appears.
        For i = 0 To UBound6(R_vCodExec, 1)
            If pTpCond = 2 Then
                If R_vCodExec(i).Desvio = pRot Then
                    R_vCodExec(i).Desvio = pEnd
                End If
            Else
                If R_vCodExec(i).Desvio = pRot Then
                    R_vCodExec(i).Desvio = pEnd
                End If
            End If
        Next
        Exit Sub
' As a Sub it cannot report failure; the error is left in R_Ldr.Erro for the caller to inspect.
RotErro:
        With R_Ldr.Erro
            .Codigo = Err.Number
            .Descricao = Err.Description
            .Tipo = crEnumTipoErro.crErrVBLang				'--- Erro da sub-rotina de Lib. de Classe (VBLib)
        End With
    End Sub

    ''' <summary>
    ''' Final pass after the semantic actions. It returns False if any branch target is still a
    ''' label name. Otherwise it sends each instruction in address order to R_Ldr.oCodObj.GeraCodigo
    ''' and stops at the first one rejected. R_Ldr.Erro is reset first, so a True result leaves code
    ''' 0 there.
    ''' </summary>
    Public Function R_sAjustaRotulos() As Boolean
        On Error GoTo RotErro

        Dim i As Short

        'Inicializa Registro de Erros
        '----------------------------
        With R_Ldr.Erro
            .Codigo = 0
            .Descricao = ""
            .Tipo = crEnumTipoErro.crErrVBLang
            .Onde = "Atualiza Rotulos"
        End With

        R_sAjustaRotulos = True

        'Verifica se ha desvio para rotulo inexistente
        'e monta simbolos para geracao de codigo
        '----------------------------------------
        For i = 1 To UBound6(R_vCodExec, 1)
            ' A target that is neither empty nor numeric was never resolved by R_sSubstRotulo, for
            ' example a 3010 jump with no matching 7010 action. This loop covers every entry
            ' before any code is generated, so nothing is sent when one target is missing. The
            ' label name plus "|" goes into Descricao with code 95.
            If R_vCodExec(i).Desvio <> "" And Not IsNumeric6(R_vCodExec(i).Desvio) Then
                With R_Ldr.Erro
                    .Codigo = 95
                    .Descricao = R_vCodExec(i).Desvio & "|"
                    .Tipo = crEnumTipoErro.crErrSistema
                End With
                Return False
            End If
        Next i

        'Substitui rotulos no codigo executavel
        'por codigo binario a ser gravado em Imag-Exec
        '---------------------------------------------
        For i = 1 To UBound6(R_vCodExec, 1)
            ' Each instruction is copied field by field into the shared R_Ldr.oCodObj before
            ' GeraCodigo is called; the rule code is upper-cased for every entry.
            With R_Ldr.oCodObj

                .CodRegra = UCase(R_Ldr.R_sCodRegra)
                .Linha = R_vCodExec(i).Linha

                .Rotulo = R_vCodExec(i).Rotulo
                .CodOp = R_vCodExec(i).CodOp
                .Oper1 = R_vCodExec(i).Oper1
                .Oper2 = R_vCodExec(i).Oper2
                .Aux1 = R_vCodExec(i).Aux1
                .Aux2 = R_vCodExec(i).Aux2
                .Constante = R_vCodExec(i).Const1
                ' Prefixing "0" turns an empty target into "0" and "17" into "017". CShort then
                ' gives 0 for no branch and 17 for address 17.
                .Desvio = CShort(0 & R_vCodExec(i).Desvio)
                .LinFonte = R_vCodExec(i).LinFonte
                .GeraCodigo()
                ' A nonzero Retorno ends the loop. The code object's CodErro, MsgErro and TipoErro
                ' are copied into R_Ldr.Erro, and later instructions are not sent.
                If .Retorno <> 0 Then
                    R_Ldr.Erro.Codigo = .CodErro
                    R_Ldr.Erro.Descricao = .MsgErro
                    R_Ldr.Erro.Tipo = .TipoErro
                    R_Ldr.Erro.Onde = "Geração de Código"
                    R_sAjustaRotulos = False
                    Exit Function
                End If
            End With
        Next
        Exit Function
' Any runtime error in either loop ends here, with the language error recorded and False returned.
RotErro:
        With R_Ldr.Erro
            .Codigo = Err.Number
            .Descricao = Err.Description
            .Tipo = crEnumTipoErro.crErrVBLang			'--- Erro da sub-rotina de Lib. de Classe (VBLib)
            .Onde = "Atualiza Rotulos"
        End With
        R_sAjustaRotulos = False
    End Function

    ''' <summary>
    ''' R_iSP moves up by exactly one, so the array needs at most one extra slot per call. R_iSPTopo
    ''' keeps the largest size reached, so later pushes to lower levels reuse slots without
    ''' reallocating.
    ''' </summary>
    Public Sub R_sPush(ByVal pValor As Short)
        'insere pValor no topo de pilha
        R_iSP = R_iSP + 1
        If R_iSP > R_iSPTopo Then
            R_iSPTopo = R_iSPTopo + 1
            ReDim Preserve R_iStack(R_iSPTopo)
        End If
        R_iStack(R_iSP) = pValor
    End Sub


    ''' <summary>
    ''' Runs one semantic action, chosen by pRS, against the current token in R_RotLex.TOKEN. It
    ''' returns True when the action succeeds or pRS matches no case. It returns False when a check
    ''' fails, after setting R_Ldr.Erro.Codigo and jumping to RotErro, or when a runtime error
    ''' occurs, which RotTrataErro records. Groups of actions such as 1000 to 1035 for SE, or 6010
    ''' to 6035 for SEJA, share labels keyed by R_Ldr.R_iNvlCmd and must run in that order.
    ''' </summary>
    Public Function R_fSemantica(ByVal pRS As Integer) As Boolean
        On Error GoTo RotTrataErro
        Dim W1 As Short, W2 As Short
        Dim W6 As Short
        ' The result starts as False, so any exit through RotErro reports failure; only the Return
        ' True statements report success. Tipo and Onde are preset, so the checks below only need
        ' to set Codigo.
        R_fSemantica = False
        R_Ldr.Erro.Tipo = crEnumTipoErro.crErrSistema
        R_Ldr.Erro.Onde = "Analisador Semântico"

        'LISTA DE ROTULOS UTILIZADOS NAS ROTINAS DA
        '0 a 99 COMANDOS COM SEMANTICA REGULAR
        '100 a 999 COMANDOS 	REPETITIVOS/DECISAO
        '1000 a ...: COMANDOS COM GERACAO DE CODIGO PROPRIA
        '****************************************************************************
        Select Case pRS
            'TESTE PARA RETORNO ANRMAL 
            Case 0
                ' Action 0 emits nothing and succeeds.
                Return True
                'COMANDOS COM SEMANTICA REGULAR
                '------------------------------------------------------------
            Case 100
                ' Saves the token code for action 101, which pops it and emits it as the called
                ' number of a 5010 instruction.
                R_sPush(R_RotLex.TOKEN.Codigo)
                '------------------------------------------------------------
            Case 101
                ' Emits 5010 with O1 = -1 and O2 = the popped code. R_fDesmonta looks up codes up
                ' to 99 in R_RotLex.R_vPalReservada.
                If R_fPop(W1) = False Then GoTo RotErro
                R_sGeraCod("", 5010, -1, W1, 0, 0, "", "")
                '------------------------------------------------------------
            Case 102
                ' Actions 102, 103 and 104 accept the token only when the target type set earlier
                ' is 1, 2 or 0 respectively. Each then pushes the token code and that type for
                ' action 105.
                If R_Ldr.R_iLValue <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' Only this numeric variant passes "0" as the constant of the call emitted later;
                ' the other two clear it.
                R_sRubTot = "0"
                R_sPush(R_RotLex.TOKEN.Codigo)
                R_sPush(R_Ldr.R_iLValue)
                '------------------------------------------------------------
            Case 103
                If R_Ldr.R_iLValue <> 2 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sRubTot = ""
                R_sPush(R_RotLex.TOKEN.Codigo)
                R_sPush(R_Ldr.R_iLValue)
                '------------------------------------------------------------
            Case 104
                If R_Ldr.R_iLValue <> 0 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sRubTot = ""
                R_sPush(R_RotLex.TOKEN.Codigo)
                R_sPush(R_Ldr.R_iLValue)
                '------------------------------------------------------------

            Case 105 'comando move p1=numerico, p2=valor,ref do campo ou Alias.CampoBase
                ' Pops in reverse of the push order used by 102 to 104: W1 receives the type and
                ' W2 the token code. This gives 5010 with O1 = type and O2 = called code. The
                ' result is then stored into the assignment target recorded by 2010.
                If R_fPop(W1) = False OrElse R_fPop(W2) = False Then GoTo RotErro
                R_sGeraCod("", 5010, W1, W2, 0, 0, R_sRubTot, "")	'1=valor, 0=ref
                ' Store step. It pops the location that 2010 pushed and emits a move from the
                ' accumulator, adding the target type to the base. Example: a Str variable at
                ' index 4 gives 1112, MOVE ACM.Str -> VAR(4).Str. Targets 517 and 518 pushed
                ' nothing in 2010, so here they pop and emit nothing.
                Select Case R_iAtrLType
                    Case 517 'SIMBRG '5   Registradores-Gerais
                    Case 518
                    Case 516
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1110 + R_Ldr.R_iLValue, W1, 0, 0, 0, "", "")
                    Case 519
                        ' A rubric target left two entries, with the code on top and the field
                        ' below. W1 therefore receives the rubric and W2 the field, and the move
                        ' is always numeric (1121).
                        If R_fPop(W1) = False OrElse R_fPop(W2) = False Then GoTo RotErro
                        R_sGeraCod("", 1121, W1, W2, 0, 0, "", "")
                    Case 520
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1130 + R_Ldr.R_iLValue, W1, 0, 0, 0, "", "")
                    Case 524
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1140 + R_Ldr.R_iLValue, W1, 0, 0, 0, "", "")
                End Select

                '----------------------------------------------------------------------------------------------
                '0 a 99 COMANDOS COM SEMANTICA REGULAR
                '----------------------------------------------------------------------------------------------

                '------------------------------------------------------------
            Case 160
                ' Actions 160 to 162 push a variable of the matching type (4100 + type, with the
                ' variable index as O1); a type mismatch is error 64.
                If R_RotLex.TOKEN.Tipo <> 0 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If

                R_sGeraCod("", 4100, R_Ldr.R_iEndVar, 0, 0, 0, "", "")
                '----------------------------------------------------------------------------------------------

                '------------------------------------------------------------
            Case 161
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sGeraCod("", 4101, R_Ldr.R_iEndVar, 0, 0, 0, "", "")
                '------------------------------------------------------------
            Case 162
                If R_RotLex.TOKEN.Tipo <> 2 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sGeraCod("", 4102, R_Ldr.R_iEndVar, 0, 0, 0, "", "")
                '------------------------------------------------------------
            Case 163
                If R_RotLex.TOKEN.Tipo <> 0 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' Actions 163 to 165 push the variable index itself as a numeric constant (4501
                ' with the index as text) rather than the variable's value, after the same type
                ' check.
                R_sGeraCod("", 4501, 0, 0, 0, 0, CStr(R_Ldr.R_iEndVar), "")
                '------------------------------------------------------------
            Case 164
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sGeraCod("", 4501, 0, 0, 0, 0, CStr(R_Ldr.R_iEndVar), "")
                '------------------------------------------------------------
            Case 165
                If R_RotLex.TOKEN.Tipo <> 2 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sGeraCod("", 4501, 0, 0, 0, 0, CStr(R_Ldr.R_iEndVar), "")
                '------------------------------------------------------------
                'Leitura de Saldo Saldo.Valor
            Case 190
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' The lexeme is read as a rubric number, and one the code object does not know
                ' gives error 93. The push then carries O1 = 1 with the number as its constant.
                If R_Ldr.oCodObj.ExisteRubrica(CShort(R_RotLex.TOKEN.Lexeme)) = False Then
                    R_Ldr.Erro.Codigo = 93
                    GoTo RotErro
                End If
                R_sGeraCod("", 4501, 1, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                '------------------------------------------------------------
            Case 191
                If R_RotLex.TOKEN.Classe <> 5 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' Pushes a rubric field: R_iCodRub selects the rubric, and the token's Campo
                ' selects Valor when it is 1 and Ref otherwise, as R_fDesmonta shows for 4201.
                R_sGeraCod("", 4201, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, 0, 0, "", "")
                '------------------------------------------------------------
            Case 200
                If R_RotLex.TOKEN.Tipo <> 0 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' Actions 200 to 202 push an RI value of the matching type (4300 + type).
                R_sGeraCod("", 4300, R_Ldr.R_iCodRI, 0, 0, 0, "", "")
                '------------------------------------------------------------
            Case 201
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sGeraCod("", 4301, R_Ldr.R_iCodRI, 0, 0, 0, "", "")
                '------------------------------------------------------------
            Case 202
                If R_RotLex.TOKEN.Tipo <> 2 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sGeraCod("", 4302, R_Ldr.R_iCodRI, 0, 0, 0, "", "")
                '------------------------------------------------------------
            Case 210
                If R_RotLex.TOKEN.Tipo <> 0 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' After the type check, the lexeme must pass R_Ldr.oDLL.CR_fIsDate, otherwise
                ' error 22 results. The date text is then pushed as a Data constant (4500).
                If R_Ldr.oDLL.CR_fIsDate(R_RotLex.TOKEN.Lexeme) = False Then
                    R_Ldr.Erro.Codigo = 22
                    GoTo RotErro
                End If
                R_sGeraCod("", 4500, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                '------------------------------------------------------------
            Case 211
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sGeraCod("", 4501, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                '------------------------------------------------------------
            Case 212
                If R_RotLex.TOKEN.Tipo <> 2 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sGeraCod("", 4502, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                '------------------------------------------------------------
            Case 213
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' The value, taken with Val, must lie between R_iLimMin and R_iLimMax inclusive,
                ' or the action fails with error 54. Example: with limits 1 and 12, a lexeme of 13
                ' is rejected.
                If Val(R_RotLex.TOKEN.Lexeme) < R_Ldr.R_iLimMin Or Val(R_RotLex.TOKEN.Lexeme) > R_Ldr.R_iLimMax Then
                    R_Ldr.Erro.Codigo = 54
                    GoTo RotErro
                End If
                R_sGeraCod("", 4501, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                '------------------------------------------------------------
            Case 214
                ' Pushes a string constant with empty text without looking at the token; 215
                ' likewise pushes the numeric constant 0.
                R_sGeraCod("", 4502, 0, 0, 0, 0, "", "")
                '------------------------------------------------------------
            Case 215
                R_sGeraCod("", 4501, 0, 0, 0, 0, "0", "")
                '------------------------------------------------------------
            Case 216
                If R_RotLex.TOKEN.Tipo <> 2 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' Only the one-letter strings D, M and A are accepted; anything else, including a
                ' longer string, is error 54.
                If R_RotLex.TOKEN.Lexeme <> "D" And
                   R_RotLex.TOKEN.Lexeme <> "M" And
                   R_RotLex.TOKEN.Lexeme <> "A" Then
                    R_Ldr.Erro.Codigo = 54
                    GoTo RotErro
                End If
                R_sGeraCod("", 4502, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                '------------------------------------------------------------
            Case 217
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' Accepts 0 to 5, and also records the value in R_Ldr.R_iModoBusca before pushing
                ' it.
                If Val(R_RotLex.TOKEN.Lexeme) < 0 Or Val(R_RotLex.TOKEN.Lexeme) > 5 Then
                    R_Ldr.Erro.Codigo = 54
                    GoTo RotErro
                End If
                R_Ldr.R_iModoBusca = CShort(Val(R_RotLex.TOKEN.Lexeme))
                R_sGeraCod("", 4501, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                '------------------------------------------------------------
            Case 218
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' Accepts 0, 1, 3 and 4: the range is 0 to 4 with 2 excluded.
                If Val(R_RotLex.TOKEN.Lexeme) < 0 Or Val(R_RotLex.TOKEN.Lexeme) > 4 Or Val(R_RotLex.TOKEN.Lexeme) = 2 Then
                    R_Ldr.Erro.Codigo = 54
                    GoTo RotErro
                End If
                R_sGeraCod("", 4501, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                '------------------------------------------------------------
            Case 219
                If R_RotLex.TOKEN.Tipo <> 2 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' Same string push as 212, but with O1 = 1.
                R_sGeraCod("", 4502, 1, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                '------------------------------------------------------------
            Case 220
                'SETA TIPO DE ARREDONDAMENTO
                R_sGeraCod("", 4501, 0, 0, 0, 0, "9", "")	'NOTA: NAO CONSISTE O MODO DE ARRED. MENOR QUE 6
                '------------------------------------------------------------
            Case 221
                'SETA REGISTRO DE TRABALHO 'EXTRATO_TMP'
                R_sGeraCod("", 4501, 0, 0, 0, 0, "-1", "")

                '****************************************************************************
            Case 240
                '--- Token Reservado com Var do tipo Reg-Lógico:Grava Reg-Ger. ou Var (Cod.Token)
                If R_RotLex.TOKEN.Tipo <> 0 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' Actions 240 to 242 push the RG entry R_iRGIdx with the matching type (4400 +
                ' type).
                R_sGeraCod("", 4400, R_Ldr.R_iRGIdx, 0, 0, 0, "", "")
                '------------------------------------------------------------
            Case 241
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sGeraCod("", 4401, R_Ldr.R_iRGIdx, 0, 0, 0, "", "")
                '------------------------------------------------------------
            Case 242
                If R_RotLex.TOKEN.Tipo <> 2 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sGeraCod("", 4402, R_Ldr.R_iRGIdx, 0, 0, 0, "", "")
                '****************************************************************************
                '

                '----------------------------------------------------------------------------------------------
                ' COMANDOS COM GERACAO DE CODIGO PROPRIA
                '----------------------------------------------------------------------------------------------
                '*********************************************************************************************

            Case 300
                ' Only checks that the target type is Num; no code is emitted.
                If R_Ldr.R_iLValue <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If

            Case 301
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' Loads a numeric operand into the accumulator with the x01 moves: variable 1201,
                ' rubric 1301 with its field, RI 1401, constant 1601, RG 1501. Any other token
                ' code emits nothing.
                Select Case R_RotLex.TOKEN.Codigo
                    Case 516
                        R_sGeraCod("", 1201, R_Ldr.R_iEndVar, 0, 0, 0, "", "")
                    Case 519
                        R_sGeraCod("", 1301, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, 0, 0, "", "")
                    Case 520
                        R_sGeraCod("", 1401, R_Ldr.R_iCodRI, 0, 0, 0, "", "")
                    Case 522
                        R_sGeraCod("", 1601, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                    Case 524
                        R_sGeraCod("", 1501, R_Ldr.R_iRGIdx, 0, 0, 0, "", "")
                End Select

            Case 302
                ' Saves the operator token code for action 303.
                R_sPush(R_RotLex.TOKEN.Codigo)

            Case 303
                ' Maps the saved operator to an arithmetic base, named as R_fDesmonta prints them:
                ' 506 gives 3100 (ADD), 507 gives 3200 (SUB), 508 gives 3300 (MUL), 509 gives 3400
                ' (DIV). Any other code leaves R_iCodOp as it was.
                If R_fPop(W1) = False Then GoTo RotErro
                Select Case W1
                    Case 506
                        R_iCodOp = 3100
                    Case 507
                        R_iCodOp = 3200
                    Case 508
                        R_iCodOp = 3300
                    Case 509
                        R_iCodOp = 3400
                End Select

                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If

                ' The operand kind is added to the base: +1 variable, +2 rubric, +3 RI, +4 RG, +6
                ' numeric constant. Example: 508 followed by the constant 2 gives 3306, MUL
                ' ACM.Num * Const.Num(2).
                Select Case R_RotLex.TOKEN.Codigo

                    Case 516
                        R_sGeraCod("", R_iCodOp + 1, R_Ldr.R_iEndVar, 0, 0, 0, "", "")
                    Case 519
                        R_sGeraCod("", R_iCodOp + 2, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, 0, 0, "", "")
                    Case 520
                        R_sGeraCod("", R_iCodOp + 3, R_Ldr.R_iCodRI, 0, 0, 0, "", "")
                    Case 522
                        R_sGeraCod("", R_iCodOp + 6, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                    Case 524
                        R_sGeraCod("", R_iCodOp + 4, R_Ldr.R_iRGIdx, 0, 0, 0, "", "")
                End Select

            Case 304
                ' Stores the accumulator into the target recorded by 2010, popping what 2010
                ' pushed. Only numeric moves are used (1111, 1121, 1131, 1141), and targets 517
                ' and 518 emit nothing.
                Select Case R_iAtrLType
                    Case 517 'SIMBRG '5   Registradores-Gerais
                    Case 518
                    Case 516
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1111, W1, 0, 0, 0, "", "")
                    Case 519
                        If R_fPop(W1) = False OrElse R_fPop(W2) = False Then GoTo RotErro
                        R_sGeraCod("", 1121, W1, W2, 0, 0, "", "")
                    Case 520
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1131, W1, 0, 0, 0, "", "")
                    Case 524
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1141, W1, 0, 0, 0, "", "")
                End Select

                '-----------------------------------------------------------------------------------------------------
            Case 1000
                ' Opens an SE statement. The new level makes its FIMSE, CMD, COND and SENAO labels
                ' distinct from those of an enclosing statement, and clearing the flag drops any
                ' pending logical operator.
                R_Ldr.R_fOpLog = 0
                R_Ldr.R_iNvlCmd = R_Ldr.R_iNvlCmd + 1

            Case 1010

                ' Loads the left operand of a comparison into the accumulator and records its
                ' type, so 1020 can require the right operand to match. Example: a Str variable at
                ' index 3 gives 1202, MOVE VAR(3).Str -> ACM.Str. Rubrics always load as Num
                ' (1301).
                R_Ldr.R_iLValue = R_RotLex.TOKEN.Tipo
                R_iCndLType = 0
                Select Case R_RotLex.TOKEN.Codigo
                    Case 516
                        R_sGeraCod("", 1200 + R_Ldr.R_iLValue, R_Ldr.R_iEndVar, 0, 0, 0, "", "")
                    Case 519
                        R_sGeraCod("", 1301, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, 0, 0, "", "")
                    Case 520
                        R_sGeraCod("", 1400 + R_Ldr.R_iLValue, R_Ldr.R_iCodRI, 0, 0, 0, "", "")
                    Case 521
                        R_sGeraCod("", 1602, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                    Case 522
                        R_sGeraCod("", 1601, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                    Case 524
                        R_sGeraCod("", 1500 + R_Ldr.R_iLValue, R_Ldr.R_iRGIdx, 0, 0, 0, "", "")
                    Case 525
                        R_sGeraCod("", 1600, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                End Select

            Case 1015
                ' Maps the relational token to a comparison base, named as R_fDesmonta prints
                ' them: 510 GTR 2400, 511 LES 2300, 512 EQL 2100, 513 LEQ 2500, 514 GEQ 2600, 515
                ' NEQ 2200. Other codes keep the previous base.
                Select Case R_RotLex.TOKEN.Codigo
                    Case 510
                        R_iCodOp = 2400
                    Case 511
                        R_iCodOp = 2300
                    Case 512
                        R_iCodOp = 2100
                    Case 513
                        R_iCodOp = 2500
                    Case 514
                        R_iCodOp = 2600
                    Case 515
                        R_iCodOp = 2200
                End Select

            Case 1020
                Dim typ As Short
                typ = R_RotLex.TOKEN.Tipo
                If R_Ldr.R_iLValue <> typ Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' The code is the base plus an offset by operand kind whose last digit is the data
                ' type: variable +typ, rubric +11, RI +20+typ, RG +30+typ, numeric constant +41,
                ' string constant +42. Example: base 2100 with a Num variable gives 2101, EQL
                ' VAR(n).Num. Every comparison branches to FIMSE<level>, which 1030 or 1035
                ' resolves later. A date constant gives +40.
                Select Case R_RotLex.TOKEN.Codigo
                    Case 516
                        R_sGeraCod("", R_iCodOp + Format6(typ, "0#", 0, 0), R_Ldr.R_iEndVar, 0, 0, 0, "", "FIMSE" & CStr(R_Ldr.R_iNvlCmd))
                    Case 519
                        R_sGeraCod("", R_iCodOp + 11, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, 0, 0, "", "FIMSE" & CStr(R_Ldr.R_iNvlCmd))
                    Case 520
                        R_sGeraCod("", R_iCodOp + 20 + typ, R_Ldr.R_iCodRI, 0, 0, 0, "", "FIMSE" & CStr(R_Ldr.R_iNvlCmd))
                    Case 521
                        R_sGeraCod("", R_iCodOp + 42, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "FIMSE" & CStr(R_Ldr.R_iNvlCmd))
                    Case 522
                        R_sGeraCod("", R_iCodOp + 41, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "FIMSE" & CStr(R_Ldr.R_iNvlCmd))
                    Case 525
                        R_sGeraCod("", R_iCodOp + 40, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "FIMSE" & CStr(R_Ldr.R_iNvlCmd))
                    Case 524
                        R_sGeraCod("", R_iCodOp + 30 + typ, R_Ldr.R_iRGIdx, 0, 0, 0, "", "FIMSE" & CStr(R_Ldr.R_iNvlCmd))
                End Select
                ' Runs only when 1025 came just before, making this comparison the second operand
                ' of a logical operator. CMD, the target of the jump 1025 emitted, becomes the
                ' instruction after this comparison. COND, now the earlier comparison's target,
                ' becomes R_iEndCod - 1, which is the load 1010 emitted for this condition.
                ' Example: first compare at 11, jump at 12, load at 13, compare at 14 gives CMD 15
                ' and COND 13.
                If R_Ldr.R_fOpLog Then
                    R_sSubstRotulo("CMD" & CStr(R_Ldr.R_iNvlCmd), CStr(R_iEndCod + 1))
                    R_sSubstRotulo("COND" & CStr(R_Ldr.R_iNvlCmd), CStr(R_iEndCod - 1))
                    R_Ldr.R_fOpLog = 0
                End If

            Case 1025
                ' Sets the flag that 1020 reads and emits a jump to CMD<level>. It then renames
                ' the previous comparison's pending FIMSE target to COND<level>, so the
                ' end-of-statement patch no longer reaches it.
                R_Ldr.R_fOpLog = -1
                R_sGeraCod("", 6010, 0, 0, 0, 0, "", "CMD" & CStr(R_Ldr.R_iNvlCmd))
                R_sSubstRotulo("FIMSE" & CStr(R_Ldr.R_iNvlCmd), "COND" & CStr(R_Ldr.R_iNvlCmd))

            Case 1030
                ' Order matters here. The pending FIMSE of the comparison is renamed to SENAO
                ' first. Then the jump that ends the then-part is emitted with FIMSE, and SENAO is
                ' resolved to the next address. Example: with the comparison at 5 and the
                ' then-part at 6 to 8, the jump lands at 9 and the comparison's target becomes 10.
                ' Renaming after emitting the jump would send the jump to the else-part too.
                R_sSubstRotulo("FIMSE" & CStr(R_Ldr.R_iNvlCmd), "SENAO" & CStr(R_Ldr.R_iNvlCmd))
                R_sGeraCod("", 6010, 0, 0, 0, 0, "", "FIMSE" & CStr(R_Ldr.R_iNvlCmd))
                R_sSubstRotulo("SENAO" & CStr(R_Ldr.R_iNvlCmd), CStr(R_iEndCod + 1))

            Case 1035
                ' Resolves every remaining FIMSE<level> to the address after the statement before
                ' leaving the level, so a later SE at the same depth starts with no pending
                ' labels.
                R_sSubstRotulo("FIMSE" & CStr(R_Ldr.R_iNvlCmd), CStr(R_iEndCod + 1))
                R_Ldr.R_iNvlCmd = R_Ldr.R_iNvlCmd - 1


                '----------------------------------------------------------------------------------------------
                ' Rotinas do ATRIBUT() (movimentacao de saldo.. sem cmd de selecao)
                '	CR_iCP_Atribut = 399
                '----------------------------------------------------------------------------------------------
                '----------------------------------------------------------------------------------------------

                '----------------------------------------------------------------------------------------------
                ' LINHA DE MOVIMENTO
                '----------------------------------------------------------------------------------------------
            Case 2010
                ' Records the assignment target's type and token code, then pushes its location
                ' for the store step. A rubric pushes its field first and its code second, so
                ' later pops return the code first.
                R_Ldr.R_iLValue = R_RotLex.TOKEN.Tipo
                R_iAtrLType = R_RotLex.TOKEN.Codigo

                'empilha info sobre Lvalue
                Select Case R_RotLex.TOKEN.Codigo
                    Case 517 'SIMBRG '5   Registradores-Gerais
                    Case 518
                    Case 516
                        R_sPush(R_Ldr.R_iEndVar)
                        ' Marks the symbol-table entry of the target variable as referred to.
                        R_RotLex.TSIMB(R_Ldr.R_iEndVar).Referida = True	'Indica que variavel foi referida 'B'
                    Case 519	' 7 Saldo __SaldoNome__
                        R_sPush(R_RotLex.TOKEN.Campo)
                        R_sPush(R_Ldr.R_iCodRub)
                    Case 520
                        R_sPush(R_Ldr.R_iCodRI)
                    Case 524
                        R_sPush(R_Ldr.R_iRGIdx)
                End Select

                '-----------------------------------------------------------------------------------------------------------
            Case 2015
                ' Right side of a simple assignment. Its type must equal the target's. The target
                ' location is then popped, with W6 receiving the rubric field and staying 0
                ' otherwise, and a single move from source to target is emitted.
                If R_Ldr.R_iLValue <> R_RotLex.TOKEN.Tipo Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                Dim lTypA As Short = R_RotLex.TOKEN.Tipo
                W6 = 0
                Select Case R_iAtrLType
                    Case 517 'SIMBRG '5   Registradores-Gerais
                    Case 518
                    Case 516
                        If R_fPop(W1) = False Then GoTo RotErro
                    Case 519
                        If R_fPop(W1) = False Then GoTo RotErro
                        If R_fPop(W6) = False Then GoTo RotErro
                    Case 520
                        If R_fPop(W1) = False Then GoTo RotErro
                    Case 524
                        If R_fPop(W1) = False Then GoTo RotErro
                End Select

                'pop operando do lado direito
                Select Case R_RotLex.TOKEN.Codigo
                    ' Uses the same move layout R_fDesmonta decodes. Example: RI 7 assigned from
                    ' variable 2, both Num, gives 1231 with O1 = 2 and O2 = 7, MOVE VAR(2).Num ->
                    ' RI(7).Num.
                    Case 516
                        Select Case R_iAtrLType
                            Case 517 'SIMBRG '5   Registradores-Gerais
                            Case 518

                            Case 516

                                R_sGeraCod("", 1210 + lTypA, R_Ldr.R_iEndVar, W1, 0, 0, "", "")		' * = Variável - Varivável

                            Case 519															'var= saldo.valor
                                ' A rubric target is always numeric. O2 is the popped rubric and
                                ' A1 its field, which R_fDesmonta uses to choose Valor or Ref.
                                R_sGeraCod("", 1221, R_Ldr.R_iEndVar, W1, W6, 0, "", "")

                            Case 520															'var = IndexadorDeSaldo
                                R_sGeraCod("", 1230 + lTypA, R_Ldr.R_iEndVar, W1, 0, 0, "", "")

                            Case 524
                                R_sGeraCod("", 1240 + lTypA, R_Ldr.R_iEndVar, W1, 0, 0, "", "")
                        End Select
                    Case 519
                        Select Case R_iAtrLType
                            Case 517 'SIMBRG '5   Registradores-Gerais
                            Case 518

                            Case 516
                                ' With a rubric source, the source fills O1 and O2 (rubric and
                                ' field). The target therefore moves to A1, and for a rubric
                                ' target its field goes to A2.
                                R_sGeraCod("", 1311, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, W1, 0, "", "")
                            Case 519													'Saldo = saldo.valor

                                R_sGeraCod("", 1321, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, W1, W6, "", "")
                            Case 520

                                R_sGeraCod("", 1331, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, W1, 0, "", "")
                            Case 524

                                R_sGeraCod("", 1341, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, W1, 0, "", "")
                        End Select
                    Case 520
                        Select Case R_iAtrLType
                            Case 517 'SIMBRG '5   Registradores-Gerais
                            Case 518

                            Case 516
                                R_sGeraCod("", 1410 + lTypA, R_Ldr.R_iCodRI, W1, 0, 0, "", "")
                            Case 519

                                R_sGeraCod("", 1421, R_Ldr.R_iCodRI, W1, W6, 0, "", "")
                            Case 520

                                R_sGeraCod("", 1430 + lTypA, R_Ldr.R_iCodRI, W1, 0, 0, "", "")
                            Case 524
                                R_sGeraCod("", 1440 + lTypA, R_Ldr.R_iCodRI, W1, 0, 0, "", "")
                        End Select
                    ' Constants 521, 522 and 525 share one branch. The lexeme is the constant
                    ' text, O1 the target, and the type digit from lTypA tells string, number and
                    ' date apart.
                    Case 521, 522, 525
                        Select Case R_iAtrLType
                            Case 517 'SIMBRG '5   Registradores-Gerais
                            Case 518

                            Case 516 '***
                                R_sGeraCod("", 1610 + lTypA, W1, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                            Case 519	'NAO CABE
                                R_sGeraCod("", 1621, W1, W6, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                            Case 520 '***
                                R_sGeraCod("", 1630 + lTypA, W1, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                            Case 524
                                R_sGeraCod("", 1640 + lTypA, W1, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                        End Select
                    Case 524
                        Select Case R_iAtrLType
                            Case 517 'SIMBRG '5   Registradores-Gerais
                            Case 518

                            Case 516
                                R_sGeraCod("", 1510 + lTypA, R_Ldr.R_iRGIdx, W1, 0, 0, "", "")
                            Case 519
                                R_sGeraCod("", 1521, R_Ldr.R_iRGIdx, W1, W6, 0, "", "")	'??? o SLD.VALOR so aceita MOVE com moeda??
                            Case 520
                                R_sGeraCod("", 1530 + lTypA, R_Ldr.R_iRGIdx, W1, 0, 0, "", "")
                            Case 524
                                R_sGeraCod("", 1540 + lTypA, R_Ldr.R_iRGIdx, W1, 0, 0, "", "")
                        End Select
                End Select

                ' Fim da rotina do ATRIBUTIVO
                '-----------------------------------------------------------------------------------------------------

                '------------------------------------------------------------
                '*********************************************************************************************
                '***** COMANDOS DE ENTRADA E SAIDA ... TELA / ARQUIVOS                                    ****
                '***** Regras Semanticas da Declaracao para o LDBRA                                       ****
                '***** o1=MSG|IMP|OUTP, o2=SOBRC|SEPGE|FIMPG, o3=mensagem texto fixo                      ****
                '***** Exemplo: MSG SOBRE "Processando lancamentos" o1=1, o2=1, o3="Processando lancamen ****
                '***** obs: msg por enquanto eh o i-mod-msg[] 1ou2 no PLBCRG ... INTEGRACAO NO LDR       ****
                '***** 4010 continuacao codigo.. seja opcao                                              ****
                '*********************************************************************************************
            Case 3010
                ' Unconditional jump to the label named by the token. Action 7010 resolves it when
                ' that label is reached; if it never is, R_sAjustaRotulos fails with code 95.
                R_sGeraCod("", 6010, 0, 0, 0, 0, "", R_RotLex.TOKEN.Lexeme)

                '------------------------------------------------------------
                '*********************************************************************************************
                '***** CHAMADA DE PROGRAMAS PALM ....... programas gravados de interface com usuario       ****
                '*********************************************************************************************
            Case 5010
                ' Starts a program call. It resets the parameter count and opens a level, so this
                ' call's FIMEXEC label cannot clash with an enclosing one.
                R_Ldr.R_iContParam = 0
                R_Ldr.R_iNvlCmd = R_Ldr.R_iNvlCmd + 1
                '------------------------------------------------------------
                'NOME DO PROGRAMA ... Pode ser Cmp. P.EX. Num=1 ou Cmp/Grupo Alfanum.
                '------------------------------------------------------------
            Case 5015
                ' The program name operand must not be of type 0 (Data). Its location and its type
                ' are pushed for 5030; for a rubric the field is pushed instead of the type.
                ' R_iTipoParam records the kind: 0 variable, 1 rubric, 2 RI, 3 RG.
                R_Ldr.R_iLValue = R_RotLex.TOKEN.Tipo
                If R_Ldr.R_iLValue = 0 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If

                Select Case R_RotLex.TOKEN.Codigo
                    Case 516
                        R_sPush(R_Ldr.R_iEndVar)
                        R_sPush(R_Ldr.R_iLValue)
                        R_Ldr.R_iTipoParam = 0
                    Case 519
                        R_sPush(R_Ldr.R_iCodRub)
                        R_sPush(R_RotLex.TOKEN.Campo)
                        R_Ldr.R_iTipoParam = 1
                    Case 520
                        R_sPush(R_Ldr.R_iCodRI)
                        R_sPush(R_Ldr.R_iLValue)
                        R_Ldr.R_iTipoParam = 2
                    Case 524
                        R_sPush(R_Ldr.R_iRGIdx)
                        R_sPush(R_Ldr.R_iLValue)
                        R_Ldr.R_iTipoParam = 3
                    Case Else
                        R_Ldr.Erro.Codigo = 96
                        ' Raising error 17 passes control to RotTrataErro, which records the
                        ' runtime error in R_Ldr.Erro.
                        Err.Raise(17)
                End Select
                '------------------------------------------------------------
            Case 5020	'Gera codigo p/ push de parametros
                ' Each parameter must have the type of the program name operand recorded by 5015.
                ' It is pushed as a constant of that type (4500 + type) and counted.
                If R_Ldr.R_iLValue <> R_RotLex.TOKEN.Tipo Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                R_sGeraCod("", 4500 + R_Ldr.R_iLValue, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                R_Ldr.R_iContParam = R_Ldr.R_iContParam + 1
                '------------------------------------------------------------
            Case 5030      'SO PARAMETROS AUXILIARES MANDAM SER O FIM, NO PLBCRG
                ' Closes the call. It pushes the parameter count, then pops the name operand in
                ' reverse of 5015's push order: W1 gets the type or field, W2 the location.
                R_sGeraCod("", 4501, 0, 0, 0, 0, Str6(R_Ldr.R_iContParam), "")
                If R_fPop(W1) = False Then GoTo RotErro			'BYTE
                If R_fPop(W2) = False Then GoTo RotErro			'NOME WORD
                ' Example: a Num variable at index 5 gives 4101, PUSH VAR(5), followed by the
                ' constant 1. A rubric always uses 4201 followed by the constant 1.
                If R_Ldr.R_iTipoParam = 0 Then
                    R_sGeraCod("", 4100 + W1, W2, 0, 0, 0, "", "")
                    R_sGeraCod("", 4501, 0, 0, 0, 0, Str6(W1), "")
                ElseIf R_Ldr.R_iTipoParam = 1 Then
                    R_sGeraCod("", 4201, W2, W1, 0, 0, "", "")
                    R_sGeraCod("", 4501, 0, 0, 0, 0, "1", "")  'modo=VALOR
                ElseIf R_Ldr.R_iTipoParam = 2 Then
                    R_sGeraCod("", 4300 + W1, W2, 0, 0, 0, "", "")
                    R_sGeraCod("", 4501, 0, 0, 0, 0, Str6(W1), "")
                Else
                    R_sGeraCod("", 4400 + W1, W2, 0, 0, 0, "", "")
                    R_sGeraCod("", 4501, 0, 0, 0, 0, Str6(W1), "")
                End If
                ' The call is emitted as 5010 with O2 = 100, which R_fDesmonta prints with its
                ' fixed text because it exceeds 99. The following 2141 is an EQL against the
                ' numeric constant 1 that branches to FIMEXEC<level>, which 5035 resolves.
                R_sGeraCod("", 5010, -1, 100, 0, 0, "", "")
                R_sGeraCod("", 2141, 0, 0, 0, 0, "1", "FIMEXEC" & CStr(R_Ldr.R_iNvlCmd))	'SETANDO STOP,p/STACKING
                '------------------------------------------------------------
            Case 5035
                ' Resolves this call's FIMEXEC target to the address after the call sequence, then
                ' closes the level.
                R_sSubstRotulo("FIMEXEC" & CStr(R_Ldr.R_iNvlCmd), CStr(R_iEndCod + 1))
                R_Ldr.R_iNvlCmd = R_Ldr.R_iNvlCmd - 1

                '*********************************************************************************************

                ' Comando SEJA().  , SE Condicao regra Semanticas do LDBRA                                ****

                '*********************************************************************************************
                'Para cada choice t    im um SEJA, assim para achar o fim,bastar ver se é o ultimo SEJA # 63c ****
                '*********************************************************************************************
            Case 6010
                ' Opens a SEJA statement. The case counter restarts at zero, and the new level
                ' keeps its SEJA and FIMCASO labels apart from those of an enclosing statement.
                R_iSCont = 0
                R_Ldr.R_iNvlCmd = R_Ldr.R_iNvlCmd + 1
                '------------------------------------------------------------
            Case 6015      'Lvalue= Codigo ou saldo ou defdo saldo
                ' Loads the control value into the accumulator (1200, 1400 or 1500 plus its type,
                ' or 1301 for a rubric) and keeps its type for the case checks. Constants and
                ' other kinds raise error 17.
                R_iVarCase = R_RotLex.TOKEN.Tipo

                Select Case R_RotLex.TOKEN.Codigo
                    Case 516
                        R_sGeraCod("", 1200 + R_iVarCase, R_Ldr.R_iEndVar, 0, 0, 0, "", "")
                    Case 519
                        R_sGeraCod("", 1301, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, 0, 0, "", "")
                    Case 520
                        R_sGeraCod("", 1400 + R_iVarCase, R_Ldr.R_iCodRI, 0, 0, 0, "", "")
                    Case 524
                        R_sGeraCod("", 1500 + R_iVarCase, R_Ldr.R_iRGIdx, 0, 0, 0, "", "")
                    Case Else
                        R_Ldr.Erro.Codigo = 96
                        Err.Raise(17)
                End Select
                '------------------------------------------------------------
            Case 6020
                ' Counts this clause. The comparison of clause n, emitted by 6030, targets
                ' SEJA<level><n+1>. That label is resolved here once clause n+1 begins, so its
                ' branch lands just after the closing jump, at the first instruction of clause
                ' n+1.
                R_iSCont = R_iSCont + 1
                If R_iSCont > 1 Then 'QUEBRA LINHA DO FIMSE ANTERIOR Senao
                    ' From the second case on, a jump closes the previous case's body. Its target
                    ' FIMCASO<level> is the end of the statement, which action 6035 resolves.
                    R_sGeraCod("", 6010, 0, 0, 0, 0, "", "FIMCASO" & CStr(R_Ldr.R_iNvlCmd))
                    R_sSubstRotulo("SEJA" & CStr(R_Ldr.R_iNvlCmd) & CStr(R_iSCont), CStr(R_iEndCod + 1))
                End If
                '------------------------------------------------------------
            Case 6030
                If R_iVarCase <> R_RotLex.TOKEN.Tipo Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' The offset selects the constant-operand comparison for the control type, so EQL
                ' (2100 from 1015) with a Num control gives 2141. The offset is added to whatever
                ' R_iCodOp holds, so 1015 has to set a fresh base before each clause.
                R_iCodOp = R_iCodOp + (40 + R_iVarCase)

                ' The comparison carries its own label SEJA<level><n> and branches to
                ' SEJA<level><n+1>.
                R_sGeraCod("SEJA" & CStr(R_Ldr.R_iNvlCmd) & CStr(R_iSCont), R_iCodOp, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "SEJA" & CStr(R_Ldr.R_iNvlCmd) & CStr(R_iSCont + 1))
                '------------------------------------------------------------
            Case 6035
                ' The last clause's target, SEJA<level><count+1>, has no following clause, so it
                ' resolves to the address after the statement. The FIMCASO jumps emitted by 6020
                ' resolve to the same address.
                R_sSubstRotulo("SEJA" & CStr(R_Ldr.R_iNvlCmd) & CStr(R_iSCont + 1), CStr(R_iEndCod + 1), 2)
                R_sSubstRotulo("FIMCASO" & CStr(R_Ldr.R_iNvlCmd), CStr(R_iEndCod + 1))
                R_Ldr.R_iNvlCmd = R_Ldr.R_iNvlCmd - 1

                '------------------------------------------------------------
            Case 7010
                ' Resolves every branch to the label named by the token, such as a 3010 jump, to
                ' the next address.
                R_sSubstRotulo(R_RotLex.TOKEN.Lexeme, CStr(R_iEndCod + 1))

                '------------------------------------------------------------
            Case 8010

                'FUNCOES COM TRATAMENTOS DIFERENCIADOS VIA DE REGRA.. NAO USA SUB-RUT
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If

                ' The token must be the number of a known rubric (error 93 otherwise); that number
                ' is pushed for 8015.
                If R_Ldr.oCodObj.ExisteRubrica(CShort(R_RotLex.TOKEN.Lexeme)) = False Then
                    R_Ldr.Erro.Codigo = 93
                    GoTo RotErro
                End If
                R_sPush(CShort(Val(R_RotLex.TOKEN.Lexeme)))

                '------------------------------------------------------------
            Case 8015     'MODO = APEND, INSERT OU LOCATE
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If

                ' Only 0 and 1 are accepted, and 1 is rewritten to 2 before it is emitted.
                ' Example: lexeme 1 with rubric 40 pushed by 8010 gives 9020 with O1 = 40 and O2 =
                ' 2, printed as SETF BRB(40).Grava=2.
                If Val(R_RotLex.TOKEN.Lexeme) < 0 Or Val(R_RotLex.TOKEN.Lexeme) > 1 Then
                    R_Ldr.Erro.Codigo = 54
                    GoTo RotErro
                ElseIf Val(R_RotLex.TOKEN.Lexeme) = 1 Then
                    R_RotLex.TOKEN.Lexeme = "2"
                End If

                If R_fPop(W1) = False Then GoTo RotErro
                R_sGeraCod("", 9020, W1, CShort(Val(R_RotLex.TOKEN.Lexeme)), 0, 0, "", "")	'p2= modo apend, insert, locate

                '------------------------------------------------------------
            Case 9000
                ' Ends the rule. Rule type 0 emits 9030, which R_fDesmonta prints as STOP; any
                ' other type emits 6030, RETURN.
                If R_Ldr.R_iTipoRegra = 0 Then
                    R_sGeraCod("", 9030, 0, 0, 0, 0, "", "")	'BRAKE para arquivo cadast
                Else
                    R_sGeraCod("", 6030, 0, 0, 0, 0, "", "")
                End If
                '------------------------------------------------------------
            Case 12010	'ABREVIACAO DE COMANDOS MSG TXT
                ' Actions 12010 to 12025 build one SMSG instruction. Here the text and mode are
                ' cleared; 12015 and 12020 fill them, and 12025 emits 8010 with the mode in O1.
                R_Ldr.R_sInstMsgTxt = ""	'1
                R_Ldr.R_iInstMsgModo = 0

            Case 12015
                ' Texts longer than 32 characters are cut to their first 32.
                If Len6(R_RotLex.TOKEN.Lexeme) > 32 Then
                    R_RotLex.TOKEN.Lexeme = Left(R_RotLex.TOKEN.Lexeme, 32)
                End If
                R_Ldr.R_sInstMsgTxt = R_RotLex.TOKEN.Lexeme

            Case 12020
                ' Val gives 0 for a non-numeric lexeme, which R_fDesmonta prints as Segue.
                R_Ldr.R_iInstMsgModo = CShort(Val(R_RotLex.TOKEN.Lexeme))	'2
            Case 12025
                R_sGeraCod("", 8010, R_Ldr.R_iInstMsgModo, 0, 0, 0, R_Ldr.R_sInstMsgTxt, "")

                '------------------------------------------------------------
                'para merger de codigo... gera branco
                '------------------------------------------------------------
            Case 13010
                ' Emits 9040, which R_fDesmonta prints as BRAKE.
                R_sGeraCod("", 9040, 0, 0, 0, 0, "", "")

                '------------------------------------------------------------
                'comando permite chamada de outra regra...
            Case 14005
                ' A rule may not call itself (error 732). The name is compared as read, and only
                ' afterwards cut to 20 characters for the GOSUB constant.
                If R_RotLex.TOKEN.Lexeme = R_Ldr.R_sCodRegra Then
                    R_Ldr.Erro.Codigo = 732
                    GoTo RotErro
                End If
                If Len6(R_RotLex.TOKEN.Lexeme) > 20 Then
                    R_RotLex.TOKEN.Lexeme = Left(R_RotLex.TOKEN.Lexeme, 20)
                End If
                R_sGeraCod("", 6020, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")	'Gosub

            Case 14010
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If

                ' The parameter must be between 1 and 99. CShort converts the lexeme, so a
                ' non-numeric one raises a runtime error that RotTrataErro handles.
                If CShort(R_RotLex.TOKEN.Lexeme) < 1 Or CShort(R_RotLex.TOKEN.Lexeme) > 99 Then
                    R_Ldr.Erro.Codigo = 54
                    GoTo RotErro
                End If

                R_sGeraCod("", 4501, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")	'push p/ gosub param

                '------------------------------------------------------------
                'comandos do ATRIBUT
            Case 20001
                ' Compound assignment: the target must be Num, and the operator token (6, 7, 11 or
                ' 12) sets the arithmetic base that 20003 extends.
                If R_Ldr.R_iLValue <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If

                Select Case R_RotLex.TOKEN.Codigo
                    Case 6 '	MULT ...SIMBOLO MULTIP=	';
                        R_iCodOp = 3300 '*
                    Case 7 '	ADD ...SIMBOLO SOMA=	'
                        R_iCodOp = 3100 '
                    Case 11 '	DIV ...SIMBOLO DIV=	'/'
                        R_iCodOp = 3200 '/
                    Case 12 '	SUB ...NAO AVALIADO =	'-'
                        R_iCodOp = 3400 '-
                End Select

            Case 20002
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' Loads the first numeric operand into the accumulator with the same codes as
                ' action 301; any other kind raises error 17.
                Select Case R_RotLex.TOKEN.Codigo
                    Case 516
                        R_sGeraCod("", 1201, R_Ldr.R_iEndVar, 0, 0, 0, "", "")
                    Case 519
                        R_sGeraCod("", 1301, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, 0, 0, "", "")
                    Case 520
                        R_sGeraCod("", 1401, R_Ldr.R_iCodRI, 0, 0, 0, "", "")
                    Case 522
                        R_sGeraCod("", 1601, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                    Case 524
                        R_sGeraCod("", 1501, R_Ldr.R_iRGIdx, 0, 0, 0, "", "")
                    Case Else
                        R_Ldr.Erro.Codigo = 64
                        Err.Raise(17)
                End Select

            Case 20003
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If

                ' Adds the operand-kind offset to the base from 20001 and emits the operation.
                ' Example: 3100 with a variable gives 3101, ADD ACM.Num + VAR(n).Num. R_iCodOp
                ' keeps the sum afterwards.
                Select Case R_RotLex.TOKEN.Codigo
                    Case 516
                        R_iCodOp = R_iCodOp + 1
                        R_sGeraCod("", R_iCodOp, R_Ldr.R_iEndVar, 0, 0, 0, "", "")
                    Case 519
                        R_iCodOp = R_iCodOp + 2
                        R_sGeraCod("", R_iCodOp, R_Ldr.R_iCodRub, R_RotLex.TOKEN.Campo, 0, 0, "", "")
                    Case 520
                        R_iCodOp = R_iCodOp + 3
                        R_sGeraCod("", R_iCodOp, R_Ldr.R_iCodRI, 0, 0, 0, "", "")
                    Case 522
                        R_iCodOp = R_iCodOp + 6
                        R_sGeraCod("", R_iCodOp, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                    Case 524
                        R_iCodOp = R_iCodOp + 4
                        R_sGeraCod("", R_iCodOp, R_Ldr.R_iRGIdx, 0, 0, 0, "", "")
                    Case Else
                        R_Ldr.Erro.Codigo = 64
                        Err.Raise(17)
                End Select

                'empilha info sobre Lvalue
                Select Case R_iAtrLType
                    Case 517	'SIMBRG '5   Registradores-Gerais
                    Case 518
                    Case 516
                        If R_fPop(W1) = False Then GoTo RotErro
                        ' The opcode is built as text, "111" followed by the target type, and
                        ' converted to Short when passed. A Num target gives 1111, MOVE ACM.Num ->
                        ' VAR(W1).Num.
                        R_sGeraCod("", "111" & R_Ldr.R_iLValue, W1, 0, 0, 0, "", "")
                    Case 519
                        If R_fPop(W1) = False OrElse R_fPop(W2) = False Then GoTo RotErro
                        R_sGeraCod("", 1121, W1, W2, 0, 0, "", "")
                    Case 520
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", "113" & R_Ldr.R_iLValue, W1, 0, 0, 0, "", "")
                    Case 524
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", "114" & R_Ldr.R_iLValue, W1, 0, 0, 0, "", "")
                End Select

                '------------------------------------------------------------
            Case 20005
                ' Only checks that the target type is Data (0); no code is emitted.
                If R_Ldr.R_iLValue <> 0 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
            Case 20006
                ' The lexeme must pass IsDate6 (error 22). The date is loaded as a Data constant
                ' (1600) and then stored with a Data move into the target popped from the stack.
                ' Other target kinds pop and store nothing.
                If IsDate6(R_RotLex.TOKEN.Lexeme) = False Then
                    R_Ldr.Erro.Codigo = 22
                    GoTo RotErro
                End If

                R_sGeraCod("", 1600, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                Select Case R_iAtrLType
                    Case 516
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1110, W1, 0, 0, 0, "", "")
                    Case 520
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1130, W1, 0, 0, 0, "", "")
                    Case 524
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1140, W1, 0, 0, 0, "", "")
                End Select
            Case 20007
                ' Loads the system date (1660) and stores it into the target the same way as
                ' 20006.
                R_sGeraCod("", 1660, 0, 0, 0, 0, "", "")
                Select Case R_iAtrLType
                    Case 516
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1110, W1, 0, 0, 0, "", "")
                    Case 520
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1130, W1, 0, 0, 0, "", "")
                    Case 524
                        If R_fPop(W1) = False Then GoTo RotErro
                        R_sGeraCod("", 1140, W1, 0, 0, 0, "", "")
                End Select

            Case 20010
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' The mode must be 1 to 5. It is kept in R_iModoArred for 20011 and 20012 and
                ' pushed as a constant.
                If Val(R_RotLex.TOKEN.Lexeme) < 1 Or Val(R_RotLex.TOKEN.Lexeme) > 5 Then
                    R_Ldr.Erro.Codigo = 54
                    GoTo RotErro
                End If
                R_Ldr.R_iModoArred = CShort(Val(R_RotLex.TOKEN.Lexeme))
                R_sGeraCod("", 4501, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
            Case 20011
                If R_RotLex.TOKEN.Tipo <> 1 Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If
                ' The value must not be zero (error 220), and when R_iModoArred is 5 it may not
                ' exceed 6 (error 54).
                If R_RotLex.TOKEN.Lexeme = 0 Then
                    R_Ldr.Erro.Codigo = 220
                    GoTo RotErro
                End If
                If (R_Ldr.R_iModoArred = 5 AndAlso Val(R_RotLex.TOKEN.Lexeme) > 6) Then
                    R_Ldr.Erro.Codigo = 54
                    GoTo RotErro
                End If
                R_sGeraCod("", 4501, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
            Case 20012
                ' Mode 4 makes this action fail with error 221; any other mode pushes the constant
                ' 0.
                If (R_Ldr.R_iModoArred = 4) Then
                    R_Ldr.Erro.Codigo = 221
                    GoTo RotErro
                Else
                    R_sGeraCod("", 4501, 0, 0, 0, 0, "0", "")
                End If

            Case 20020	'Lvalue= Codigo ou saldo ou defdo saldo
                ' Pushes the token code and the target type, the same pair that 102 to 104 push.
                R_sPush(R_RotLex.TOKEN.Codigo)
                R_sPush(R_Ldr.R_iLValue)

            Case 20021	'NUMERO DO COMPONENTE(), CAMPOUSUARIO
                ' Negative numbers are rejected (54). GetTipoCmpUsr returning -1 fails with 255.
                ' Otherwise R_iTipoDado, passed to that call together with W6, must equal the
                ' target type.
                If Val(R_RotLex.TOKEN.Lexeme) < 0 Then
                    R_Ldr.Erro.Codigo = 54
                    GoTo RotErro
                End If

                W1 = R_Ldr.oCodObj.GetTipoCmpUsr(CShort(Val(R_RotLex.TOKEN.Lexeme)), R_iTipoDado, W6)
                If W1 = -1 Then
                    R_Ldr.Erro.Codigo = 255
                    GoTo RotErro
                End If

                If R_Ldr.R_iLValue <> R_iTipoDado Then
                    R_Ldr.Erro.Codigo = 64
                    GoTo RotErro
                End If

                ' Three numeric constants are pushed in this order: the number from the lexeme,
                ' the type, then W6.
                R_sGeraCod("", 4501, 0, 0, 0, 0, R_RotLex.TOKEN.Lexeme, "")
                R_sGeraCod("", 4501, 0, 0, 0, 0, Str6(R_iTipoDado), "")		'aqui o Codigo vai grava na memoria o NOME do componente para 
                R_sGeraCod("", 4501, 0, 0, 0, 0, Str6(W6), "")		'aqui o Codigo vai grava na memoria o NUMERO do componente para 
                '------------------------------------------------------------
            Case 99901	'ROTINA DE INICIO DO ATRIBUT
                ' At most 32 symbol-table entries (indices 0 to 31) are allowed, else error 74.
                ' Each entry with a non-blank name gets a DCLVAR (7010) with its index in O1, its
                ' type in O2 and its name as the constant. Blank entries leave gaps in the
                ' indices.
                If UBound6(R_RotLex.TSIMB, 1) > 31 Then
                    R_Ldr.Erro.Codigo = 74
                    GoTo RotErro
                End If
                For W1 = 0 To UBound6(R_RotLex.TSIMB, 1)
                    R_sVarNome = R_RotLex.TSIMB(W1).Nome
                    If Trim(R_sVarNome) <> "" Then
                        R_sGeraCod("", 7010, W1, R_RotLex.TSIMB(W1).Tipo, 0, 0, R_sVarNome, "")
                    End If
                Next
            ' Action 1 emits nothing and succeeds.
            Case 1
                'è um comando fictício para expressões lógicas
        End Select

        ' Every action that did not jump to RotErro ends here with success.
        Return True

RotErro:
        ' Reached through GoTo after a check has set R_Ldr.Erro.Codigo, or through Resume from
        ' RotTrataErro. Either way the result is still the False set at entry.
        Exit Function

RotTrataErro:
        ' Runtime errors, including the Err.Raise(17) of the Case Else branches, record the error
        ' number, its text and the language error type in R_Ldr.Erro.
        With R_Ldr.Erro
            .Codigo = Err.Number
            .Descricao = Err.Description
            .Tipo = crEnumTipoErro.crErrVBLang			'--- Erro da sub-rotina de Lib. de Classe (VBLib)
        End With
        R_fSemantica = False
        ' Resume clears the error state before leaving through RotErro.
        Resume RotErro
    End Function

End Module
