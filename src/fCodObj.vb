' Lists the compiled entries of the current rule, one formatted line each, in a list box that
' fills the form. Form_Load builds each line from R_Ldr.oCodObj, and Form_Resize keeps the list
' and OK button laid out.
Imports VBLibrary.VB6Methods
Imports VBLibrary.VBRUN

Partial Friend Class fCodObj
    Inherits VBLibrary.VB6Form
    Private Sub cmdOK_Click() Handles cmdOK.Click

        Unload6(Me)

    End Sub

    Private Sub Form_Load() Handles MyBase.Load

        Dim sLin As String = "", sCodOp As Short, sOper1 As Short, sOper2 As Short
        Dim sAux1 As Short, sAux2 As Short
        Dim sConstante As String = ""
        Dim sDesvio As Short


        ' Any error while reading entries unloads the form.
        On Error GoTo trataErro

        MousePointer = MousePointerConstants.vbHourglass

        Width = 9000
        Caption = R_Ldr.R_sCodRegra
        List1.Clear()
        With R_Ldr.oCodObj
            ' CodRegra and TotalSet are set before MontaSet. The loop then reads entries while
            ' Retorno is 0, and LeProximo advances to the next one.
            .CodRegra = R_Ldr.R_sCodRegra
            .TotalSet = False
            .MontaSet()
            While .Retorno = 0
                sCodOp = .CodOp
                sOper1 = .Oper1
                sOper2 = .Oper2
                sAux1 = .Aux1
                sAux2 = .Aux2
                sConstante = .Constante
                sDesvio = .Desvio

                'Linha
                sLin = Format6(.Linha, "00000", 0, 0) & "  "
                'Cod Op
                sLin = sLin & Format6(sCodOp, "0000", 0, 0) & "  "
                'Operandos
                sLin = sLin & sOper1 & ", " & sOper2 & ", " & sAux1 & ", " & sAux2 & ", " & sConstante & ", " & sDesvio
                ' Pads to column 40 so the ";" decoded text lines up. A 30-character line gets 10
                ' spaces, while lines of 40 or more characters just get " ;".
                If Len6(sLin) >= 40 Then
                    sLin = sLin & " ;" & R_fDesmonta(sCodOp, sOper1, sOper2, sAux1, sAux2, sConstante, sDesvio)
                Else
                    sLin = sLin & String6(40 - Len6(sLin), " ") & ";" & R_fDesmonta(sCodOp, sOper1, sOper2, sAux1, sAux2, sConstante, sDesvio)
                End If
                sLin = sLin & "  L=" & .LinFonte
                List1.AddItem(sLin, -1)
                .LeProximo()
            End While
        End With
        ' Brings the form to the front, as Form_LostFocus also does.
        ZOrder(0)

        MousePointer = MousePointerConstants.vbDefault
        Exit Sub
trataErro:
        Unload6(Me)
    End Sub

    Private Sub Form_LostFocus() Handles MyBase.LostFocus

        ZOrder(0)

    End Sub

    Private Sub Form_Resize() Handles MyBase.Resize

        If WindowState = System.Windows.Forms.FormWindowState.Minimized Then Exit Sub

        ' Keeps a minimum width of 7965.
        If Width < 7965 Then Width = 7965

        List1.Width = ScaleWidth
        ' Leaves a 400-unit strip below the list for the OK button.
        List1.Height = ScaleHeight - 400
        cmdOK.Top = List1.Height + 45
        cmdOK.Left = ScaleWidth - 1095 - 45

    End Sub

    Private Sub Form_Unload(ByRef Cancel As Short) Handles MyBase.Unload

        On Error Resume Next

    End Sub
End Class
