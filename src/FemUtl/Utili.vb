' Builds, edits and reports a plane frame model held in a fem2d object: nodes, bars, unknowns,
' springs, imposed settlements and bar loads. Every routine works on parallel arrays indexed from
' 1 up to counters (fem_nnod, fem_nast, fem_ninc, fem_mol_nro, fem_cvi_nro), and each add routine
' checks its counter against a capacity before bumping it and filling that slot. Bars refer to
' nodes by number, so nodes must exist before AggiungiAsta, spezza_asta or ScambiaNodo touch them.
' Each bar row of fem_minc holds unknown pointers, columns 1 to 3 for its first end and 4 to 6 for
' its second, with 0 meaning none. Failures are reported through MsgBox plus a 0 return or ritorno
' value.
Imports NormeBex.generali
Imports NormeBex.v2d
Imports NormeBex.matrici

Namespace FemUtl

Public Module Utili
    ' =========================================================
    ' Impostazioni fisse
    Const TITOLOPROG As String = "FEM 2D - UTILITA'"
    ' unita lunghezza = cm - forze in daN.
    Const FEM_RIGIDPERCEDIMPOSTI = 1.0E+08
    ''' <summary>
    ''' Default coordinate tolerance, used for node matching, for the end-ordering test in
    ''' AggiungiAsta and for the end-distance test in spezza_asta.
    ''' </summary>
    Const NULLODIST = 1.0E-03
    ' =========================================================
    Function AggiungiNodo_(ByVal f2d As fem2d, ByVal Xn As Double, ByVal Yn As Double, _
    Optional ByVal InfoNod As String = "", Optional ByVal SoloSeNonEsiste As Integer = 1, _
    Optional ByVal PosizioneFissa As Integer = 0, _
    Optional ByVal TollCm As Double = NULLODIST, Optional ByVal InfoAesistente As Integer = 1) As Integer
        ' ritorna il nuomero di nodo aggiunto, se ok, 0 se ko.
        ' Non aggiunge il nodo se ne trova uno nello stesso punto, 
        ' a meno che PosizioneFissa sia settato.
        ' in tal caso lo aggiunge in posizione ad esso contemporaneamente spostando gli altri nodi.
        ' ora cerca con Toll di cm.
        Dim I As Integer

        ' With SoloSeNonEsiste = 1, a node already within TollCm on both axes is reused instead of
        ' adding a duplicate, so callers can add shared end points freely.
        If (SoloSeNonEsiste = 1) Then
            I = Puntanodo_(f2d, Xn, Yn, TollCm)
            If (I > 0) Then
                ' esiste già un nodo in quel punto 
                ' gli inserisco le info del nodo che mi hanno chiesto di inserire..
                If (InfoAesistente = 1) Then
                    ' The requested info is merged into the existing node's info; AggiungiInfo_
                    ' skips it if already present.
                    f2d.fem_InfoNod(I) = AggiungiInfo_(InfoNod, f2d.fem_InfoNod(I))
                End If
                ' On reuse, the counter is not changed and PosizioneFissa is ignored.
                Return I
            End If
        End If

        ' PosizioneFissa may be any slot from 1 to fem_nnod + 1, the last meaning append; 0 or
        ' negative also means append.
        If (PosizioneFissa > 0) Then
            If PosizioneFissa > f2d.fem_nnod + 1 Then
                MsgBox("Errore in AggiungiNodo_: la posizione richiesta non e' disponibile.", MsgBoxStyle.Exclamation, TITOLOPROG)
                Return 0
            End If
        Else
            PosizioneFissa = f2d.fem_nnod + 1
        End If

        ' Capacity is checked after the position check, so a full model fails even when appending.
        If f2d.fem_nnod >= f2d.FEM001 Then
            MsgBox("Fem: superato il numero massimo di nodi.", MsgBoxStyle.Exclamation, TITOLOPROG)
            Return 0
        End If


        ' Walks downwards so no slot is overwritten before it is copied: with fem_nnod = 4 and
        ' PosizioneFissa = 2, nodes 4, 3 and 2 move to 5, 4 and 3, freeing slot 2.
        For I = f2d.fem_nnod To PosizioneFissa Step -1

            f2d.fem_nod(I + 1, 0) = f2d.fem_nod(I, 0)        ' Xnodo i-esimo
            f2d.fem_nod(I + 1, 1) = f2d.fem_nod(I, 1)        ' Ynodo i-esimo

            f2d.fem_InfoNod(I + 1) = f2d.fem_InfoNod(I)    ' Info su nodo i-esimo


        Next I
        f2d.fem_nod(PosizioneFissa, 0) = Xn            ' Xnodo i-esimo
        f2d.fem_nod(PosizioneFissa, 1) = Yn        ' Ynodo i-esimo

        ' A new node's info starts from empty, so it is just the pipe-wrapped InfoNod, or empty if
        ' none was given.
        f2d.fem_InfoNod(PosizioneFissa) = AggiungiInfo_(InfoNod)    ' Info su nodo i-esimo
        f2d.fem_nnod = f2d.fem_nnod + 1        ' Incrementa contatore

        ' The new node's number: 3 in the example above, nnod when the node was appended.
        Return PosizioneFissa

    End Function
    ''' <summary>
    ''' Adds a spring of stiffness rigmolla on unknown puninc, then a settlement record of value
    ''' cedim that points to that spring through fem_cvi_mol.
    ''' </summary>
    Public Sub aggiungi_cedimp_(ByVal f2d As fem2d, ByVal puninc As Integer, ByVal cedim As Double, ByRef ritorno As Integer, Optional ByVal rigmolla As Double = FEM_RIGIDPERCEDIMPOSTI)
        ' ritorno=1 ok
        ' ritorno=0 ko

        ritorno = 1

        ' Both capacities are checked before any change, so a spring is never added without its
        ' settlement record or the other way round. A counter equal to UBound is refused, so at
        ' most UBound entries are stored, at indices 1 to UBound.
        If f2d.fem_mol_nro >= UBound(f2d.fem_mol_imp) Then
            MsgBox("Si è raggiunto il numero massimo di molle ai nodi.", MsgBoxStyle.Exclamation, TITOLOPROG)
            ritorno = 0
            Exit Sub
        End If

        If f2d.fem_cvi_nro >= UBound(f2d.fem_cvi_val) Then
            MsgBox("Si è raggiunto il numero massimo di cedimenti vincolari.", MsgBoxStyle.Exclamation, TITOLOPROG)
            ritorno = 0
            Exit Sub
        End If

        f2d.fem_mol_nro = f2d.fem_mol_nro + 1
        f2d.fem_mol_val(f2d.fem_mol_nro) = rigmolla
        ' The spring carries no imposed deformation of its own; the displacement is held in
        ' fem_cvi_val.
        f2d.fem_mol_imp(f2d.fem_mol_nro) = 0.0#
        f2d.fem_mol_inc(f2d.fem_mol_nro) = puninc

        f2d.fem_cvi_nro = f2d.fem_cvi_nro + 1
        f2d.fem_cvi_val(f2d.fem_cvi_nro) = cedim
        f2d.fem_cvi_mol(f2d.fem_cvi_nro) = f2d.fem_mol_nro

    End Sub

    ''' <summary>
    ''' Unlike aggiungi_cedimp_, a full spring table returns 0 silently, with no message; otherwise
    ''' the new spring's index, 1 or more, is returned.
    ''' </summary>
    Public Function aggiungi_molla_(ByVal f2d As fem2d, ByVal puninc As Integer, ByVal kmolla As Double, ByVal defimpressa As Double) As Integer
        ' RITORNA UN VALORE POSITIVO SE OK
        If UBound(f2d.fem_mol_val) <= f2d.fem_mol_nro Then Return 0
        f2d.fem_mol_nro = f2d.fem_mol_nro + 1
        f2d.fem_mol_inc(f2d.fem_mol_nro) = puninc
        f2d.fem_mol_val(f2d.fem_mol_nro) = kmolla
        f2d.fem_mol_imp(f2d.fem_mol_nro) = defimpressa

        Return f2d.fem_mol_nro
    End Function


    ''' <summary>
    ''' Writes a readable dump of the model to Nomfil, replacing any existing file (append = False),
    ''' as fixed-width pipe-separated tables: nodes, bar ends with their six unknown pointers, bar
    ''' loads and A, J, E, unknowns with fem_ft and fem_X, settlements, springs.
    ''' </summary>
    Sub StampaDataBase(ByVal f2d As fem2d, _
                  ByVal Nomfil As String, _
                  Optional ByVal decimali As Integer = -1)
        Dim I As Integer
        Dim SB As System.IO.StreamWriter
        Dim j As Integer
        Dim l As String
        SB = My.Computer.FileSystem.OpenTextFileWriter(Nomfil, False)
        SB.WriteLine("fem2d - data-base - variabili di input -" & Date.Now)
        SB.WriteLine("")
        SB.WriteLine("Numero nodi=" & f2d.fem_nnod)
        SB.WriteLine("       |     X             |     Y             |")


        For I = 1 To f2d.fem_nnod
            l = StringaLungFissa_(I, 7) & "|"
            ' decimali is passed on to the formatting of real values; integer columns and the
            ' settlement and spring tables are formatted without it.
            l = l & StringaLungFissa_(f2d.fem_nod(I, 0), 19, decimali) & "|"
            l = l & StringaLungFissa_(f2d.fem_nod(I, 1), 19, decimali) & "|"
            SB.WriteLine(l)
        Next I

        SB.WriteLine("")
        SB.WriteLine("Numero aste=" & f2d.fem_nast)
        SB.WriteLine("       | nodo 1 | nodo 2 | R 1 | V 2 | O 3 | R 4 | V 5 | O 6 |")
        For I = 1 To f2d.fem_nast
            l = StringaLungFissa_(I, 7) & "|"
            l = l & StringaLungFissa_(f2d.fem_ast(I, 0), 8) & "|"
            l = l & StringaLungFissa_(f2d.fem_ast(I, 1), 8) & "|"

            ' Columns 1 to 6 match the header R V O for the first end, then for the second.
            For j = 1 To 6
                l = l & StringaLungFissa_(f2d.fem_minc(I, j), 5) & "|"
            Next j


            SB.WriteLine(l)
        Next I


        SB.WriteLine("")
        SB.WriteLine("       |q1 ort.        |q2 ort.        |q1 par.        |q2 par.        |  A            |  J            |  E            |")
        For I = 1 To f2d.fem_nast
            l = StringaLungFissa_(I, 7) & "|"
            l = l & StringaLungFissa_(f2d.fem_qort1(I), 15, decimali) & "|"
            l = l & StringaLungFissa_(f2d.fem_qort2(I), 15, decimali) & "|"

            l = l & StringaLungFissa_(f2d.fem_qpar1(I), 15, decimali) & "|"
            l = l & StringaLungFissa_(f2d.fem_qpar2(I), 15, decimali) & "|"
            l = l & StringaLungFissa_(f2d.fem_A(I), 15, decimali) & "|"
            l = l & StringaLungFissa_(f2d.fem_J(I), 15, decimali) & "|"
            l = l & StringaLungFissa_(f2d.fem_E(I), 15, decimali) & "|"
            SB.WriteLine(l)
        Next I

        SB.WriteLine("")
        SB.WriteLine("Numero incognite=" & f2d.fem_ninc)
        SB.WriteLine("       |     ft            |     X             |")
        For I = 1 To f2d.fem_ninc
            l = StringaLungFissa_(I, 7) & "|"
            l = l & StringaLungFissa_(f2d.fem_ft(I), 19, decimali) & "|"
            l = l & StringaLungFissa_(f2d.fem_X(I), 19, decimali) & "|"

            SB.WriteLine(l)
        Next I


        SB.WriteLine("")
        SB.WriteLine("Numero cedimenti vincolari imposti=" & f2d.fem_cvi_nro)
        SB.WriteLine("       |   cedimento       | puntatore a molla |")

        For I = 1 To f2d.fem_cvi_nro
            l = StringaLungFissa_(I, 7) & "|"
            l = l & StringaLungFissa_(f2d.fem_cvi_val(I), 19) & "|"
            ' Prints the spring index that the settlement points to, not a stiffness.
            l = l & StringaLungFissa_(f2d.fem_cvi_mol(I), 19) & "|"
            SB.WriteLine(l)
        Next I




        SB.WriteLine("")
        SB.WriteLine("Numero molle=" & f2d.fem_mol_nro)
        SB.WriteLine("       |   K molla         | punt. a incognita | deform. impressa  |")

        For I = 1 To f2d.fem_mol_nro
            l = StringaLungFissa_(I, 7) & "|"
            l = l & StringaLungFissa_(f2d.fem_mol_val(I), 19) & "|"
            l = l & StringaLungFissa_(f2d.fem_mol_inc(I), 19) & "|"
            l = l & StringaLungFissa_(f2d.fem_mol_imp(I), 19) & "|"
            SB.WriteLine(l)
        Next I

        ' Closing flushes the writer; lines written before it may not yet be on disk.
        SB.Close()

    End Sub
    ''' <summary>
    ''' Returns "" for a bar number outside 1..fem_nast; otherwise a string that both starts and
    ''' ends with CarSep, like "|PunAst=3|n1=...|...|ana =...|".
    ''' </summary>
    Public Function InfoAsta_(ByVal f2d As fem2d, ByVal PunAst As Integer, Optional ByVal CarSep As String = "|") As String
        Dim I As Integer
        Dim l As String
        l = ""
        If PunAst < 1 Or PunAst > f2d.fem_nast Then Return ""
        l = CarSep & "PunAst=" & PunAst
        l = l & CarSep & "n1=" & f2d.fem_ast(PunAst, 0)
        l = l & CarSep & "n2=" & f2d.fem_ast(PunAst, 1)
        For I = 1 To 6
            l = l & CarSep & "i" & I & "=" & f2d.fem_minc(PunAst, I)
        Next I

        l = l & CarSep & "Qort1=" & f2d.fem_qort1(PunAst)
        l = l & CarSep & "Qort2=" & f2d.fem_qort2(PunAst)
        l = l & CarSep & "Qpar1=" & f2d.fem_qpar1(PunAst)
        l = l & CarSep & "Qpar2=" & f2d.fem_qpar2(PunAst)
        l = l & CarSep & "LamImp=" & f2d.fem_lamimp(PunAst)
        l = l & CarSep & "MuImp =" & f2d.fem_muimp(PunAst)
        l = l & CarSep & "J=" & f2d.fem_J(PunAst)
        l = l & CarSep & "A=" & f2d.fem_A(PunAst)
        l = l & CarSep & "E=" & f2d.fem_E(PunAst)
        l = l & CarSep & "last=" & f2d.fem_last(PunAst)
        l = l & CarSep & "ana =" & f2d.fem_ana(PunAst)
        l = l & CarSep
        Return l

    End Function
    ''' <summary>
    ''' Lists a node's coordinates followed by every distinct unknown on it, each as ft(p).R, .Y or
    ''' .X with its fem_ft value.
    ''' </summary>
    Public Function InfoNodo_(ByVal f2d As fem2d, ByVal PunNod As Integer, Optional ByVal CarSep As String = "|") As String
        Dim I As Integer, NroInc As Integer
        ' Buffers sized to FEM006 limit how many unknowns per node CercaIncogniteSuNodo may
        ' collect.
        Dim PunInc(f2d.FEM006) As Integer, l As String, lll As String
        Dim TipInc(f2d.FEM006) As Integer
        ' Only negative numbers are rejected here; CercaIncogniteSuNodo returns no unknowns for 0
        ' or numbers above fem_nnod.
        If PunNod < 0 Then Return ""
        l = CarSep & "PunNod=" & PunNod
        l = l & CarSep & "X=" & f2d.fem_nod(PunNod, 0)
        l = l & CarSep & "Y=" & f2d.fem_nod(PunNod, 1)
        CercaIncogniteSuNodo(f2d, PunNod, NroInc, PunInc, TipInc)
        For I = 0 To NroInc - 1
            ' Type 0 is the rotation column, 1 the Y column and 2 the X column, as set by
            ' CercaIncogniteSuNodo.
            If TipInc(I) = 0 Then
                lll = "R"
            ElseIf TipInc(I) = 1 Then
                lll = "Y"
            Else
                lll = "X"
            End If

            l = l & CarSep & "ft(" & PunInc(I) & ")." & lll & "=" & f2d.fem_ft(PunInc(I))
        Next


        l = l & CarSep
        Return l

    End Function

    ''' <summary>
    ''' Collects, without duplicates, the unknown pointers found on a node by scanning every bar
    ''' that ends there, and fills PunInc and TipInc from index 0. The arrays are filled in place,
    ''' so the caller sees the results.
    ''' </summary>
    Public Sub CercaIncogniteSuNodo(ByVal f2d As fem2d, _
                                    ByVal PunNod As Integer, _
                                    ByRef NroInc As Integer, _
                                    ByVal PunInc() As Integer, _
                                    ByVal TipInc() As Integer, _
                                    Optional ByRef ritorno As Integer = 1)
        ' NroInc: numero di incognite trovate nel nodo
        ' PunInc: puntatore alle incognite: es. se vale 100 vuol dire F(100)
        ' TipInc=0 se rotazione R(z), TipInc=1 se Y, TipInc=2 se X.
        Dim NAst As Integer, IINc As Integer, J As Integer, SuNodo As Integer
        Dim I2 As Integer
        ' ritorno = 0 only when PunInc fills up; the entries found so far are kept in NroInc.
        ritorno = 1
        NroInc = 0
        ' An out-of-range node gives NroInc = 0 with ritorno = 1.
        If PunNod < 1 Or PunNod > f2d.fem_nnod Then Exit Sub
        For NAst = 1 To f2d.fem_nast
            SuNodo = 0
            ' The first end maps to columns 1 to 3 and the second to columns 4 to 6. If both ends
            ' of a bar are the same node, only the first end's columns are read.
            If f2d.fem_ast(NAst, 0) = PunNod Then
                SuNodo = 1
            ElseIf f2d.fem_ast(NAst, 1) = PunNod Then
                SuNodo = 4
            End If
            If SuNodo > 0 Then
                For IINc = SuNodo To SuNodo + 2
                    ' A pointer of 0 means that degree of freedom has no unknown on this bar.
                    If f2d.fem_minc(NAst, IINc) > 0 Then
                        ' l′incognita esiste
                        I2 = 0
                        ' Bars meeting at a node share unknown pointers, so a linear search keeps
                        ' each pointer once.
                        For J = 0 To NroInc - 1
                            If f2d.fem_minc(NAst, IINc) = PunInc(J) Then
                                I2 = 1
                                Exit For
                            End If
                        Next
                        If I2 = 0 Then
                            ' Stops before index UBound, so at most UBound entries are stored, at
                            ' indices 0 to UBound - 1.
                            If NroInc >= UBound(PunInc) Then
                                ritorno = 0
                                Exit Sub
                            End If

                            NroInc = NroInc + 1

                            PunInc(NroInc - 1) = f2d.fem_minc(NAst, IINc)
                            ' Converts the column to its type: for the second end, column 4 gives
                            ' 0 (rotation), 5 gives 1 (Y) and 6 gives 2 (X).
                            If IINc < 4 Then
                                TipInc(NroInc - 1) = IINc - 1
                            Else
                                TipInc(NroInc - 1) = IINc - 4
                            End If
                        End If

                    End If
                Next IINc

            End If


        Next NAst
    End Sub
    ''' <summary>
    ''' Swaps two node numbers while keeping the geometry: coordinates and info are exchanged, then
    ''' every bar end is rewired to the other number.
    ''' </summary>
    Public Sub ScambiaNodo(ByVal f2d As fem2d, ByVal PunNo1 As Integer, ByVal PunNo2 As Integer)
        ' Scambio un nodo con l′altro senza che cambino le cose.

        scambio_double(f2d.fem_nod(PunNo1, 0), f2d.fem_nod(PunNo2, 0))
        ' Each component is exchanged separately; both rows must be swapped for the nodes to keep
        ' their positions.
        scambio_double(f2d.fem_nod(PunNo1, 1), f2d.fem_nod(PunNo2, 1))
        scambio_stringa(f2d.fem_InfoNod(PunNo1), f2d.fem_InfoNod(PunNo2))

        Dim I As Integer, J As Integer
        For I = 1 To f2d.fem_nast
            For J = 0 To 1
                ' ElseIf makes sure an end just changed from PunNo1 to PunNo2 is not changed back
                ' in the same pass.
                If f2d.fem_ast(I, J) = PunNo1 Then
                    f2d.fem_ast(I, J) = PunNo2
                ElseIf f2d.fem_ast(I, J) = PunNo2 Then
                    f2d.fem_ast(I, J) = PunNo1
                End If
            Next J
        Next I
    End Sub
    ''' <summary>
    ''' Splits the first bar found whose segment contains node punnod at more than NULLODIST from
    ''' both ends, so the node becomes a shared end of two bars. At most one bar is split per call;
    ''' nothing changes if no bar qualifies.
    ''' </summary>
    Public Sub spezza_asta(ByVal f2d As fem2d, ByVal punnod As Integer)
        Dim I As Integer
        For I = 1 To f2d.fem_nast
            ' The point-on-segment test uses its own 1e-6 tolerance, tighter than NULLODIST.
            If puntosusegmento_(f2d.fem_nod(punnod, 0), f2d.fem_nod(punnod, 1), f2d.fem_nod(f2d.fem_ast(I, 0), 0), f2d.fem_nod(f2d.fem_ast(I, 0), 1), f2d.fem_nod(f2d.fem_ast(I, 1), 0), f2d.fem_nod(f2d.fem_ast(I, 1), 1), 0.000001) = 1 Then
                ' Requiring more than NULLODIST from each end keeps a node that coincides with a
                ' bar end from making a zero-length bar.
                If Lunghezza_Segmento_Piano_(f2d.fem_nod(punnod, 0), f2d.fem_nod(punnod, 1), f2d.fem_nod(f2d.fem_ast(I, 0), 0), f2d.fem_nod(f2d.fem_ast(I, 0), 1)) > NULLODIST And _
                Lunghezza_Segmento_Piano_(f2d.fem_nod(punnod, 0), f2d.fem_nod(punnod, 1), f2d.fem_nod(f2d.fem_ast(I, 1), 0), f2d.fem_nod(f2d.fem_ast(I, 1), 1)) > NULLODIST Then
                    ' punto interno ai nodi dell′asta
                    If f2d.fem_nast >= f2d.FEM002 Then
                        MsgBox("E' stato raggiunto il numero massimo di aste.", MsgBoxStyle.Exclamation, TITOLOPROG)
                        Exit Sub
                    End If
                    f2d.fem_nast = f2d.fem_nast + 1
                    f2d.fem_ast(f2d.fem_nast, 0) = f2d.fem_ast(I, 0)
                    f2d.fem_ast(f2d.fem_nast, 1) = punnod
                    f2d.fem_A(f2d.fem_nast) = f2d.fem_A(I)
                    f2d.fem_J(f2d.fem_nast) = f2d.fem_J(I)
                    f2d.fem_E(f2d.fem_nast) = f2d.fem_E(I)
                    f2d.fem_ast(I, 0) = punnod
                    ' nello spezzare mantengo le caratteristiche d′inerzia e i materiali
                    ' lascio il carico e le incognite che sono sul secondo nodo a I.

                    Exit Sub
                End If
            End If
        Next
        ' nessun punto interno
    End Sub
    ''' <summary>
    ''' Returns the first node whose X and Y are each within TollCm of the point, strictly less, or
    ''' 0 if none; the match area is a square, not a circle.
    ''' </summary>
    Public Function Puntanodo_(ByVal f2d As fem2d, ByVal Xn As Double, Optional ByVal Yn As Double = 0, Optional ByVal TollCm As Double = NULLODIST) As Integer
        ' cerca il punto nel fen2d.fem
        Dim I As Integer, np As Integer
        np = 0
        For I = 1 To f2d.fem_nnod
            If Math.Abs(f2d.fem_nod(I, 0) - Xn) < TollCm And Math.Abs(f2d.fem_nod(I, 1) - Yn) < TollCm Then
                ' nodo già esistente
                np = I
                Exit For
            End If
        Next I
        Return np
    End Function

    ''' <summary>
    ''' Appends a bar between two existing node numbers, ordering its ends, storing its properties
    ''' and clearing its unknown pointers, fem_vi and loads. Node numbers are not checked against
    ''' fem_nnod.
    ''' </summary>
    Sub AggiungiAsta(ByVal f2d As fem2d, ByVal PunNo1 As Integer, _
     ByVal PunNo2 As Integer, ByVal J As Double, ByVal A As Double, ByVal E As Double, _
     ByRef ritorno As Integer, Optional ByVal InfoAst As String = "", _
     Optional ByVal lamimp As Double = 0, Optional ByVal muimp As Double = 0)
        ' ritorno=1 ok
        ' ritorno=0 ko
        Dim I As Integer, OK As Integer
        ritorno = 1
        ' ritorno = 0 and nothing is written when fem_nast has reached FEM002.
        If f2d.fem_nast >= f2d.FEM002 Then
            ritorno = 0
            MsgBox("E' stato raggiunto il numero massimo di aste.", MsgBoxStyle.Exclamation, TITOLOPROG)
            Exit Sub
        End If

        f2d.fem_nast = f2d.fem_nast + 1
        OK = 0
        ' Ends are ordered so the first has the smaller X or, when X agrees within NULLODIST, the
        ' smaller Y. With nodes at (100, 0) and (0, 0), the one at x = 0 becomes the first end.
        If Math.Abs(f2d.fem_nod(PunNo1, 0) - f2d.fem_nod(PunNo2, 0)) < NULLODIST Then
            ' stessa coordinata X
            If f2d.fem_nod(PunNo1, 1) > f2d.fem_nod(PunNo2, 1) Then OK = 1
        Else
            If f2d.fem_nod(PunNo1, 0) > f2d.fem_nod(PunNo2, 0) Then OK = 1
        End If
        ' assicuro l′orientamento.
        If OK = 1 Then
            ' OK is reused as the temporary for the swap.
            OK = PunNo1
            PunNo1 = PunNo2
            PunNo2 = OK
        End If

        f2d.fem_ast(f2d.fem_nast, 0) = PunNo1
        f2d.fem_ast(f2d.fem_nast, 1) = PunNo2
        f2d.fem_InfoAst(f2d.fem_nast) = InfoAst
        f2d.fem_lamimp(f2d.fem_nast) = lamimp
        f2d.fem_muimp(f2d.fem_nast) = muimp
        f2d.fem_J(f2d.fem_nast) = J
        f2d.fem_A(f2d.fem_nast) = A
        f2d.fem_E(f2d.fem_nast) = E


        ' Unknown pointers start at 0, so the bar has no unknowns until fem_minc is set by the
        ' caller.
        For I = 1 To 6
            f2d.fem_minc(f2d.fem_nast, I) = 0 ' nessuna incognita
            f2d.fem_vi(f2d.fem_nast, I) = 0
        Next I

        f2d.fem_qort1(f2d.fem_nast) = 0.0#
        f2d.fem_qpar1(f2d.fem_nast) = 0.0#
        f2d.fem_qort2(f2d.fem_nast) = 0.0#
        f2d.fem_qpar2(f2d.fem_nast) = 0.0#


    End Sub
    ''' <summary>
    ''' Only reserves the next unknown number, fem_ninc after the call, and stores its info. Linking
    ''' it to bars through fem_minc is left to the caller.
    ''' </summary>
    Sub AggiungiIncognita(ByVal f2d As fem2d, ByRef ritorno As Integer, _
                Optional ByVal InfoInc As String = "")
        ' ritorno=1 ok 
        ' ritorno=0 ko
        ritorno = 1
        If f2d.fem_ninc >= f2d.FEM003 Then
            ritorno = 0
            MsgBox("E' stato raggiunto il numero massimo di incognite.", MsgBoxStyle.Exclamation, TITOLOPROG)
            Exit Sub
        End If
        f2d.fem_ninc = f2d.fem_ninc + 1
        f2d.fem_InfoInc(f2d.fem_ninc) = InfoInc
    End Sub




    ''' <summary>
    ''' Loads are added to what is already there, so repeated calls sum. ResettaCarichiAgenti clears
    ''' them.
    ''' </summary>
    Sub AggiungiCaricoAstaOrtogonaleLocale(ByVal f2d As fem2d, ByVal Punast As Integer, _
                            ByVal Ort1 As Double, ByVal Ort2 As Double)
        ' Asta - Aggiunge carichi ortogonali locale 
        ' provenienti da "Analisi delle travi continue"
        f2d.fem_qort1(Punast) += Ort1
        f2d.fem_qort2(Punast) += Ort2
    End Sub
    Sub AggiungiCaricoAstaParalleloLocale(ByVal f2d As fem2d, ByVal Punast As Integer, _
                            ByVal Par1 As Double, ByVal Par2 As Double)
        ' Asta - Aggiunge carichi paralleli locali 
        ' provenienti da "Analisi delle travi continue"
        f2d.fem_qpar1(Punast) += Par1
        f2d.fem_qpar2(Punast) += Par2
    End Sub
    ''' <summary>
    ''' Adds to fem_ft at the given unknown number without a range check; repeated calls sum.
    ''' </summary>
    Sub AggiungiCaricoConcentratoSuIncognita(ByVal f2d As fem2d, _
                            ByVal Puninc As Integer, _
                            ByVal valore As Double)
        ' Aggiunge un carico concentrato su incognita
        f2d.fem_ft(Puninc) += valore
    End Sub
    ''' <summary>
    ''' Splits a vertical load into bar-local parts using sin(ang)·|cos(ang)| and
    ''' cos(ang)·|cos(ang)|, the global vertical factors times |cos|. For ang = 60°, coa = 0.25 and
    ''' sta ≈ 0.433, so qort grows by 0.25·Vert and qpar drops by 0.433·Vert. A vertical bar (cos =
    ''' 0) receives nothing.
    ''' </summary>
    Sub AggiungiCaricoAstaVerticaleProiettato(ByVal f2d As fem2d, ByVal Punast As Integer, _
                                            ByVal Vert1 As Double, ByVal Vert2 As Double)
        Dim ang As Double, sta As Double, coa As Double
        ' Asta - Aggiunge un carico VERTICALE PROIETTATO
        ang = AngoloAsta_(f2d, Punast)
        sta = Math.Sin(ang) * Math.Abs(Math.Cos(ang))
        coa = Math.Cos(ang) * Math.Abs(Math.Cos(ang))
        f2d.fem_qort1(Punast) += +Vert1 * coa
        f2d.fem_qort2(Punast) += +Vert2 * coa
        f2d.fem_qpar1(Punast) += -Vert1 * sta
        f2d.fem_qpar2(Punast) += -Vert2 * sta

    End Sub
    ''' <summary>
    ''' Same scheme for a horizontal load with |sin| in place of |cos|: a horizontal bar (ang = 0)
    ''' gets nothing, and at 90° everything goes to qort.
    ''' </summary>
    Sub AggiungiCaricoAstaOrizzontaleProiettato(ByVal f2d As fem2d, ByVal Punast As Integer, _
                                                ByVal Oriz1 As Double, ByVal Oriz2 As Double)
        Dim ang As Double, sta As Double, coa As Double
        ' Asta - Aggiunge un carico ORIZZONTALE PROIETTATO
        ang = AngoloAsta_(f2d, Punast)
        sta = Math.Sin(ang) * Math.Abs(Math.Sin(ang))
        coa = Math.Cos(ang) * Math.Abs(Math.Sin(ang))
        f2d.fem_qort1(Punast) += Oriz1 * sta
        f2d.fem_qort2(Punast) += Oriz2 * sta
        f2d.fem_qpar1(Punast) += Oriz1 * coa
        f2d.fem_qpar2(Punast) += Oriz2 * coa
    End Sub

    ''' <summary>
    ''' Plain rotation into bar axes: for ang = 30°, qort grows by 0.866·Vert and qpar drops by
    ''' 0.5·Vert.
    ''' </summary>
    Sub AggiungiCaricoAstaVerticaleGlobale(ByVal f2d As fem2d, ByVal Punast As Integer, _
                                      ByVal Vert1 As Double, ByVal Vert2 As Double)
        Dim ang As Double, sta As Double, coa As Double
        ' Asta - Aggiunge un carico VERTICALE GLOBALE
        ang = AngoloAsta_(f2d, Punast)
        sta = Math.Sin(ang)
        coa = Math.Cos(ang)
        f2d.fem_qort1(Punast) += +Vert1 * coa
        f2d.fem_qort2(Punast) += +Vert2 * coa
        f2d.fem_qpar1(Punast) += -Vert1 * sta
        f2d.fem_qpar2(Punast) += -Vert2 * sta

    End Sub
    ''' <summary>
    ''' Horizontal counterpart of the global vertical case, with sin feeding qort and cos feeding
    ''' qpar, both added with a plus sign.
    ''' </summary>
    Sub AggiungiCaricoAstaOrizzontaleGlobale(ByVal f2d As fem2d, ByVal Punast As Integer, _
                                       ByVal Oriz1 As Double, ByVal Oriz2 As Double)
        Dim ang As Double, sta As Double, coa As Double
        ' Asta - Aggiunge un carico ORIZZONTALE GLOBALE
        ang = AngoloAsta_(f2d, Punast)
        sta = Math.Sin(ang)
        coa = Math.Cos(ang)
        f2d.fem_qort1(Punast) += Oriz1 * sta
        f2d.fem_qort2(Punast) += Oriz2 * sta
        f2d.fem_qpar1(Punast) += Oriz1 * coa
        f2d.fem_qpar2(Punast) += Oriz2 * coa
    End Sub
    ''' <summary>
    ''' Angle of the vector from the bar's first end to its second. It is passed to Math.Sin and
    ''' Math.Cos, so it is used as radians. Because AggiungiAsta orders the ends, the first end has
    ''' the smaller X.
    ''' </summary>
    Function AngoloAsta_(ByVal f2d As fem2d, ByVal Punast As Integer) As Double
        Dim v(1) As Double
        vettore_da_segmento(f2d.fem_nod(f2d.fem_ast(Punast, 0), 0), f2d.fem_nod(f2d.fem_ast(Punast, 0), 1), f2d.fem_nod(f2d.fem_ast(Punast, 1), 0), f2d.fem_nod(f2d.fem_ast(Punast, 1), 1), v)
        Return angolo_vettore_(v)
    End Function

    ''' <summary>
    ''' Returns the first bar whose ends match n1 then n2 in that order, or 0. Since AggiungiAsta
    ''' may swap the ends it is given, a caller may need to try both orders.
    ''' </summary>
    Public Function CercaAsta_(ByVal f2d As fem2d, ByVal n1 As Integer, ByVal n2 As Integer) As Integer
        ' ricerca di una asta con nodi n1 e n2 in sequenza.  Se esiste, ne ritorna il numero.
        Dim I As Integer, N As Integer
        ' NON RIORDINO GLI ESTREMI 
        N = 0
        For I = 1 To f2d.fem_nast
            If f2d.fem_ast(I, 0) = n1 And f2d.fem_ast(I, 1) = n2 Then
                N = I
                Exit For
            End If
        Next
        Return N
    End Function
    ''' <summary>
    ''' Only the counters go back to 0; array contents stay and are overwritten as items are added
    ''' again.
    ''' </summary>
    Sub ResettaContatori(ByVal f2d As fem2d)
        f2d.fem_nnod = 0
        f2d.fem_nast = 0
        f2d.fem_ninc = 0
        f2d.fem_cvi_nro = 0
        f2d.fem_mol_nro = 0
    End Sub
    ''' <summary>
    ''' Clears bar loads and fem_ft so a new load case can be built on the same geometry.
    ''' </summary>
    Sub ResettaCarichiAgenti(ByVal f2d As fem2d)
        azzera(f2d.fem_qort1, 0.0#)
        azzera(f2d.fem_qpar1, 0.0#)
        azzera(f2d.fem_qort2, 0.0#)
        azzera(f2d.fem_qpar2, 0.0#)

        azzera(f2d.fem_ft, 0.0#)
    End Sub
    ''' <summary>
    ''' Full reset: counters, loads and every model and work array go back to zero or empty.
    ''' </summary>
    Sub ResettaTutto(ByVal f2d As fem2d)
        ResettaContatori(f2d)
        ResettaCarichiAgenti(f2d)

        azzera(f2d.fem_nod, 0.0#)
        azzera(f2d.fem_InfoNod, "")
        azzera(f2d.fem_ast, 0)
        azzera(f2d.fem_InfoAst, "")
        azzera(f2d.fem_InfoInc, "")
        azzera(f2d.fem_minc, 0)
        azzera(f2d.fem_lamimp, 0.0#)
        azzera(f2d.fem_muimp, 0.0#)
        azzera(f2d.fem_J, 0.0#)
        azzera(f2d.fem_A, 0.0#)
        azzera(f2d.fem_E, 0.0#)
        azzera(f2d.fem_cvi_val, 0.0#)
        azzera(f2d.fem_cvi_mol, 0)
        azzera(f2d.fem_mol_val, 0.0#)
        azzera(f2d.fem_mol_inc, 0)
        azzera(f2d.fem_mol_imp, 0.0#)
        azzera(f2d.fem_vi, 0.0#)
        azzera(f2d.fem_last, 0.0#)
        azzera(f2d.fem_ana, 0.0#)
        azzera(f2d.fem_S0, 0.0#)
        azzera(f2d.fem_R0, 0.0#)
        azzera(f2d.fem_V, 0.0#)
        azzera(f2d.fem_rt, 0.0#)
        azzera(f2d.fem_ST, 0.0#)
        azzera(f2d.fem_kk1, 0.0#)
        azzera(f2d.fem_W0, 0.0#)
        azzera(f2d.fem_WT, 0.0#)
        azzera(f2d.fem_FRR, 0.0#)
        azzera(f2d.fem_X, 0.0#)
        azzera(f2d.fem_F0, 0.0#)
        azzera(f2d.fem_riga, 0)
        azzera(f2d.fem_BB, 0.0#)
        azzera(f2d.fem_H, 0.0#)
        azzera(f2d.fem_ca, 0.0#)
        azzera(f2d.fem_ka, 0.0#)
    End Sub
    ''' <summary>
    ''' Scans bars, not nodes, and for each end takes the norm of the fem_X values at pointer
    ''' columns 2, 3 and 5, 6. It returns the largest norm, or 0 when there are no bars.
    ''' </summary>
    Function MassimoSpostamentoNodale_(ByVal f2d As fem2d) As Double
        Dim I As Integer
        Dim m As Double = 0.0#
        Dim x As Double, y As Double, mod_ As Double
        For I = 1 To f2d.fem_nast
            x = f2d.fem_X(f2d.fem_minc(I, 2))
            y = f2d.fem_X(f2d.fem_minc(I, 3))
            mod_ = Math.Sqrt(x * x + y * y)
            m = Math.Max(m, mod_)

            x = f2d.fem_X(f2d.fem_minc(I, 5))
            y = f2d.fem_X(f2d.fem_minc(I, 6))
            mod_ = Math.Sqrt(x * x + y * y)
            m = Math.Max(m, mod_)

        Next I
        Return m
    End Function
    ''' <summary>
    ''' Keeps info as a pipe-delimited list with no repeats. With existing "|A|", adding "B" gives
    ''' "|A|B|"; adding "A" again returns "|A|" unchanged.
    ''' </summary>
    Public Function AggiungiInfo_(ByVal InfoDaAgg As String, Optional ByVal InfoEsistente As String = "") As String
        InfoDaAgg = Trim(InfoDaAgg)
        If InfoDaAgg.Length = 0 Then Return InfoEsistente

        ' Wrapping in pipes lets InStr match whole entries, so "A" does not match inside "|AB|".
        If Left(InfoDaAgg, 1) <> "|" Then InfoDaAgg = "|" & InfoDaAgg
        If Right(InfoDaAgg, 1) <> "|" Then InfoDaAgg = InfoDaAgg & "|"
        If InStr(InfoEsistente, InfoDaAgg) > 0 Then Return InfoEsistente
        ' The existing trailing pipe is dropped because the new entry brings its own leading one.
        If InfoEsistente.Length > 0 Then InfoEsistente = Left(InfoEsistente, InfoEsistente.Length - 1)
        InfoEsistente = InfoEsistente & InfoDaAgg
        Return InfoEsistente
    End Function

End Module
End Namespace
