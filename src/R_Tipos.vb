''' <summary>
''' The translator's own types, shared by R_Ldr, R_RotLex and R_Semant.
''' </summary>
Module R_Tipos

    ''' <summary>Token classes that R_fLexico gives; action 191 tests class 5, a pay item.</summary>
    Public Enum TipoClasse As Short
        NUL = 0
        R1 = 1
        R2 = 2
        R3 = 3
        R4 = 4
        R5 = 5
        R6 = 6
        R20 = 20
    End Enum

    ''' <summary>Data types: Data 0, Num 1 and Str 2, as R_fDesmonta shows them; -1 is no type.</summary>
    Public Enum TipoDado As Short
        NulTipo = -1
        RealTipo = 0
        LongaTipo = 1
        textoTipo = 2
    End Enum

    Public Structure TD_RegErro
        Public Codigo As Integer
        Public Descricao As String
        Public Tipo As CRLib80.crEnumTipoErro
        Public Onde As String
    End Structure

    Public Structure TD_Token
        Public Codigo As Short
        Public Lexeme As String
        Public Classe As TipoClasse
        Public Tipo As Short
        Public Campo As Short
    End Structure

    Public Structure TD_TabSimbVar
        Public Nome As String
        Public Tipo As Short
        Public Referida As Boolean
    End Structure

    Public Structure TD_PalRes
        Public ident As String
        Public Tipo As Short
    End Structure

    Public Structure TD_CodExec
        Public Linha As Short
        Public Rotulo As String
        Public CodOp As Short
        Public Oper1 As Short
        Public Oper2 As Short
        Public Aux1 As Short
        Public Aux2 As Short
        Public Const1 As String
        Public Desvio As String
        Public LinFonte As Short
    End Structure

End Module
