Imports voop = NormeBex.v2d.op_vett_piani_cond
Imports voompuli = NormeBex.MatUli.Matrici_ulisse_cond

Public Class fem2d
    Dim TITOLOPROG As String = "FEM 2D"

    ''' <summary>
    ''' Coordinate tolerance for treating a member as vertical.
    ''' </summary>
    Const NULLO_fem2d As Double = 0.000001

    ' ======================================================================
    '     DEFINIZIONI E VARIABILI

    ' DICHIARAZIONI DIMENSIONALI      **************************************************

    Public FEM001, FEM002, FEM003, FEM004, FEM005, FEM006 As Integer

    'DICHIARAZIONE VARIABILI ed ARRAY DI LAVORO 

    'Max nodi ****************************************************
    Public fem_nnod As Integer = 0  ' inizialmente non ho nodi
    ''' <summary>
    ''' Sized while FEM001..FEM006 are still 0; the constructor replaces these arrays.
    ''' </summary>
    Public fem_nod(FEM001, 1) As Double ' elenco dei nodi
    Public fem_InfoNod(FEM001) As String ' informazione associata al nodo i-mo
    'Max aste ****************************************************
    Public fem_nast As Integer = 0  ' inizialmente non ho aste
    Public fem_ast(FEM002, 1) As Integer ' elenco delle aste e nodi di estremita
    Public fem_InfoAst(FEM002) As String ' informazione associata all'asta i-ma

    'Max gradi di libertà ****************************************************
    Public fem_ninc As Integer = 0  ' inizialmente non ho incognite

    Public fem_InfoInc(FEM003) As String ' informazione associata all'incognita i-ma (x FUTURO SVILUPPO)

    Public fem_minc(FEM002, 6) As Integer

    'Max aste ****************************************************
    Public fem_qort1(FEM002) As Double ' carico ortogonale 1 di estremita 
    Public fem_qpar1(FEM002) As Double ' carico parallelo 1 di estremita 
    Public fem_qort2(FEM002) As Double ' carico ortogonale 2 di estremita 
    Public fem_qpar2(FEM002) As Double ' carico parallelo 2 (di estremita )
    Public fem_lamimp(FEM002) As Double
    Public fem_muimp(FEM002) As Double
    Public fem_J(FEM002) As Double
    Public fem_A(FEM002) As Double
    Public fem_E(FEM002) As Double

    'Max gradi di libertà ****************************************************
    Public fem_ft(FEM003) As Double ' forze nodali

    'Max cedimenti vincolari
    Public fem_cvi_nro As Integer = 0  ' all'inizio Max cedimenti vincolari nulli
    Public fem_cvi_val(FEM004) As Double ' cedimento vincolare
    Public fem_cvi_mol(FEM004) As Integer ' molla associata

    'Max molle obliqe
    Public fem_mol_nro As Integer = 0  ' inizialmente non ho molle obliqe
    Public fem_mol_val(FEM005) As Double ' molla obliqua
    Public fem_mol_inc(FEM005) As Integer ' incognita associata
    Public fem_mol_imp(FEM005) As Double ' direzione

    'Max aste
    Public fem_vi(FEM002, 6) As Double ' sposta aste termini imposti valutati nella mesh x = 0  (SI x Max aste)
    Public fem_last(FEM002) As Double ' lunghezze aste
    Public fem_ana(FEM002) As Double ' angoli aste in mesh
    Public fem_S0(FEM002, 6) As Double ' sollec cc intere
    Public fem_R0(FEM002, 6) As Double ' azioni iperstat imposti (base locale)
    Public fem_V(FEM002, 6) As Double ' spostam aste (base locale)
    Public fem_rt(FEM002, 6) As Double ' azioni aste (base locale)
    Public fem_ST(FEM002, 6) As Double ' sollecitazioni aste (base locale)
    Public fem_kk1(FEM002, 6, 6) As Double ' matr rigidezza locale (base locale)
    Public fem_W0(FEM002, 6, 6) As Double ' matr cambiam base locale-mesh
    Public fem_WT(FEM002, 6, 6) As Double ' matr cambiam base mesh-locale
    Public fem_FRR(FEM002, 6) As Double ' azioni parallele a mesh (solo x riga 3)

    'max incognite
    Public fem_X(FEM003) As Double 'spostam incognite
    Public fem_F0(FEM003) As Double ' forze nodali deformazioni impresse
    Public fem_riga(FEM003) As Integer
    Public fem_BB(FEM003) As Double
    Public fem_H(FEM003, FEM003) As Double ' matrice compatibilita

    ' incognite lavoro Ritorno da SYST_STR
    ' aste
    Public fem_ca(FEM002, 5) As Double 'Coefficienti della deformata fz=ca(0)+ca(1)*x+ca(2)*x^2+ca(3)*x^3+ca(4)*x^4+ca(5)*x^5
    ' molle
    Public fem_ka(FEM002, 3) As Double ' Coefficienti della deformata fz=ka(0)+ka(1)*x+ka(2)*x^2+ka(3)*x^3



    ' =========================================================
    '  COSTRUTTORE CLASSE
    ' ========================================================

    Public Sub New(Optional MaxNodi As Integer = 101, Optional MaxAste As Integer = 101, Optional MaxIncognite As Integer = 301, Optional MaxCedimenti As Integer = 51,
                       Optional MaxMolle As Integer = 51, Optional MaxIncSuUnNodo As Integer = 20)


        ' dimensionamento grandezze

        FEM001 = MaxNodi
        FEM002 = MaxAste
        FEM003 = MaxIncognite
        FEM004 = MaxCedimenti
        FEM005 = MaxMolle
        FEM006 = MaxIncSuUnNodo

        ' NODI
        ReDim fem_nod(FEM001, 1)
        ReDim fem_InfoNod(FEM001)

        ' INCOG
        ReDim fem_InfoInc(FEM003)

        ' AST
        ReDim fem_ast(FEM002, 1)
        ReDim fem_InfoAst(FEM002)
        ReDim fem_minc(FEM002, 6)
        ReDim fem_qort1(FEM002)
        ReDim fem_qpar1(FEM002)
        ReDim fem_qort2(FEM002)
        ReDim fem_qpar2(FEM002)
        ReDim fem_lamimp(FEM002)
        ReDim fem_muimp(FEM002)
        ReDim fem_J(FEM002)
        ReDim fem_A(FEM002)
        ReDim fem_E(FEM002)

        ' GRAD
        ReDim fem_ft(FEM003)

        ' CEDIM
        ReDim fem_cvi_val(FEM004)
        ReDim fem_cvi_mol(FEM004)

        ' MOLLE
        ReDim fem_mol_val(FEM005)
        ReDim fem_mol_inc(FEM005)
        ReDim fem_mol_imp(FEM005)

        ' spostam.   aste
        ReDim fem_vi(FEM002, 6)
        ReDim fem_last(FEM002)
        ReDim fem_ana(FEM002)
        ReDim fem_S0(FEM002, 6)
        ReDim fem_R0(FEM002, 6)
        ReDim fem_V(FEM002, 6)
        ReDim fem_rt(FEM002, 6)
        ReDim fem_ST(FEM002, 6)
        ReDim fem_kk1(FEM002, 6, 6)
        ReDim fem_W0(FEM002, 6, 6)
        ReDim fem_WT(FEM002, 6, 6)
        ReDim fem_FRR(FEM002, 6)

        ' spostam.
        ReDim fem_X(FEM003)
        ReDim fem_F0(FEM003)
        ReDim fem_riga(FEM003)
        ReDim fem_BB(FEM003)

        ' Bounds are inclusive, so every array has Max+1 entries and index 0 is spare. The default
        ' fem_H is 302×302 doubles, about 730 KB.
        ReDim fem_H(FEM003, FEM003)

        ' incognite lavoro Ritorno da SYST_STR
        ' aste
        ReDim fem_ca(FEM002, 5)
        ' molle
        ReDim fem_ka(FEM002, 3)


    End Sub

    ' ===========================================================
    ' RICAVO LO SFORZO NORMALE
    ' ===========================================================
    Public Function fem_nor_(ByVal punastfem As Integer, ByVal proastfem As Double) As Double
        ' N(x) is -ST(3) minus the integral of the axial load running linearly from qpar1 to
        ' qpar2, with x measured from the first node. Example: at x = L the load term is (qpar1 +
        ' qpar2)·L/2.
        fem_nor_ = -fem_ST(punastfem, 3) - (2 * fem_qpar1(punastfem) + (fem_qpar2(punastfem) - fem_qpar1(punastfem)) / fem_last(punastfem) * proastfem) * proastfem / 2
    End Function

    ' ===========================================================
    ' RICAVO LA DEFORMATA dell'asta
    ' ===========================================================
    Public Function fem_deform_(ByVal punastfem As Integer, ByVal proastfem As Double) As Double
        Dim i, j As Integer
        fem_deform_ = 0
        For i = 0 To 5
            ' The deflection adds the quintic in fem_ca and the cubic in fem_ka, for x from the
            ' first node.
            fem_deform_ = fem_deform_ + fem_ca(punastfem, i) * proastfem ^ i
        Next
        For j = 0 To 3
            fem_deform_ = fem_deform_ + fem_ka(punastfem, j) * proastfem ^ j
        Next
    End Function

    ' ===========================================================
    ' RICAVO IL PUNTO DEFORMATO DEL GENERICO PUNTO DELL'ASTA
    ' ===========================================================

    Public Sub fem_deftot(ByVal punastfem As Integer, ByVal proastfem As Double, ByVal scala As Double, ByRef xdef As Double, ByRef ydef As Double)
        Dim vettnod(2) As Double
        fem_VettDaPrimoNodo(punastfem, proastfem, scala, vettnod)
        ' Absolute deformed coordinates: the first node plus the displaced-position vector.
        xdef = fem_nod(fem_ast(punastfem, 0), 0) + vettnod(0)
        ydef = fem_nod(fem_ast(punastfem, 0), 1) + vettnod(1)
    End Sub

    ' ===========================================================
    ' RICAVO IL VETTORE DAL PRIMO NODO DELL'ASTA AL SUO PUNTO DEFORMATO
    ' ===========================================================

    Public Sub fem_VettDaPrimoNodo(ByVal punastfem As Integer, ByVal proastfem As Double, ByVal scala As Double, ByVal vnod() As Double)
        ' NON RITORNA IL PUNTO DI COORDINATE xdef, ydef ma un vettore ,
        ' orientato per potere eventualmente essere composto in generale con un vettore delle posizioni
        Dim Gpunastfem As Double

        ' vnod needs at least two elements. Its elements are filled in place even though the array
        ' is passed ByVal.
        Dim vnp0(2) As Double
        Dim vnp1(2) As Double
        Dim v10(2) As Double
        Dim vor10(2) As Double

        Dim s0, sp As Double


        ' Scaled end displacements: x from DOF 3 (or 6) and y from DOF 2 (or 5).
        voop.vettore_da_segmento(0, 0, scala * fem_V(punastfem, 3), scala * fem_V(punastfem, 2), vnp0)
        voop.vettore_da_segmento(0, 0, scala * fem_V(punastfem, 6), scala * fem_V(punastfem, 5), vnp1)

        voop.vettore_da_segmento(fem_nod(fem_ast(punastfem, 0), 0) + vnp0(0), fem_nod(fem_ast(punastfem, 0), 1) + vnp0(1),
                                 fem_nod(fem_ast(punastfem, 1), 0) + vnp1(0), fem_nod(fem_ast(punastfem, 1), 1) + vnp1(1), v10)
        voop.vettoreortogonale(v10, vor10)


        ' The fraction x/L of the displaced chord length, so the point moves proportionally along
        ' the chord.
        Gpunastfem = (proastfem / fem_last(punastfem)) * voop.modulo_vettore_(v10)

        ' v10 must be scaled before Gpunastfem is reused for the deflection below.
        voop.fissa_lunghezza_vettore(v10, Gpunastfem, 0)

        ' Punto deformato sull'asse dell'asta
        s0 = fem_deform_(punastfem, 0)
        sp = fem_deform_(punastfem, fem_last(punastfem))
        ' The deflection minus its straight-line interpolation between the ends, leaving only the
        ' bow off the chord. A linear deflection gives 0, and the point stays on the chord.
        Gpunastfem = fem_deform_(punastfem, proastfem) - (s0 + proastfem * (sp - s0) / fem_last(punastfem))

        voop.fissa_lunghezza_vettore(vor10, -scala * Gpunastfem, 0)

        ' SOVRAPPONGO LO SPOSTAMENTO PUNTUALE AL VETTORE DELLE POSIZIONI DI QUESTO PUNTO SULL'ASTA NELLA CONFIGURAZIONE NON DEFORMATA
        voop.somma_vettori(vnp0, v10, vnod)
        ' The result is relative to the undeformed first node.
        voop.somma_vettori(vnod, vor10, vnod)

    End Sub

    ' ===========================================================
    ' Ricavo lo spostamento del punto in cui è sezionata l'asta: composizione della
    ' deformazione con il rigido
    ' ===========================================================

    Public Sub fem_spostam(ByVal punastfem As Integer, ByVal proastfem As Double, ByVal scala As Double, ByRef sxdef As Double, ByRef sydef As Double)

        Dim vr(2) As Double 'vettore rigido
        Dim vddv(2) As Double 'vettore deformazione

        ' VETTORE RIGIDO  ASTA ORIENTATO DAL SECONDO NODO AL PRIMO

        voop.vettore_da_segmento(fem_nod(fem_ast(punastfem, 0), 0), fem_nod(fem_ast(punastfem, 0), 1), fem_nod(fem_ast(punastfem, 1), 0), fem_nod(fem_ast(punastfem, 1), 1), vr)
        voop.fissa_lunghezza_vettore(vr, proastfem, 0)
        ' Adding the reversed undeformed offset to the displaced position leaves only the
        ' displacement of the point.
        voop.invertiversovettore(vr)

        ' VETTORE DEFORMAZIONE
        fem_VettDaPrimoNodo(punastfem, proastfem, scala, vddv)

        ' VETTORE TOTALE
        voop.somma_vettori(vddv, vr, vddv)

        sxdef = vddv(0)
        sydef = vddv(1)


    End Sub

    ' ===========================================================
    ' Ricavo il punto 
    ' ===========================================================

    Public Sub fem_progre(ByVal punastfem As Integer, ByVal proastfem As Double, ByRef xpro As Double, ByRef ypro As Double)

        Dim vr(2) As Double 'vettore rigido

        ' VETTORE RIGIDO  ASTA ORIENTATO DAL SECONDO NODO AL PRIMO

        voop.vettore_da_segmento(fem_nod(fem_ast(punastfem, 0), 0), fem_nod(fem_ast(punastfem, 0), 1), fem_nod(fem_ast(punastfem, 1), 0), fem_nod(fem_ast(punastfem, 1), 1), vr)

        voop.fissa_lunghezza_vettore(vr, proastfem, 0)

        ' Undeformed point at distance proastfem from the first node along the member.
        xpro = fem_nod(fem_ast(punastfem, 0), 0) + vr(0)
        ypro = fem_nod(fem_ast(punastfem, 0), 1) + vr(1)


    End Sub


    ' ===========================================================
    '  RICAVO IL MOMENTO flettente DELL'ASTA
    ' ===========================================================    
    Public Function fem_mom_(ByVal punastfem As Integer, ByVal proastfem As Double) As Double
        ' M = -EJ·f'' of the ca quintic, for x from the first node in 0..fem_last.
        fem_mom_ = -(2 * fem_ca(punastfem, 2) + _
                    6 * fem_ca(punastfem, 3) * proastfem + _
                    12 * fem_ca(punastfem, 4) * proastfem ^ 2 + _
                    20 * fem_ca(punastfem, 5) * proastfem ^ 3) * _
                    fem_E(punastfem) * fem_J(punastfem)

    End Function

    ' ===========================================================
    ' Ricavo le reazioni vincolari 
    ' ===========================================================
    Public Sub fem_reazioni(ByVal rv1() As Double, ByVal nodo As Integer, Optional carichinodali As Integer = 0)

        ' Marks unknowns whose applied load is already subtracted. A node shared by several
        ' members then loses fem_ft once per unknown, not once per member.
        Dim copinc(FEM003) As Byte
        Dim ind As Integer
        Dim i As Integer
        Dim nToSerNodAst As Integer

        ' rv1 is used at indices 1..3 only, and index 0 is untouched.
        For i = 1 To 3
            rv1(i) = 0
        Next

        If carichinodali = 1 Then
            For i = 1 To fem_ninc
                copinc(i) = 0
            Next
        End If

        For i = 1 To fem_nast
            If fem_ast(i, 0) = nodo Then
                nToSerNodAst = 0
            Else
                If fem_ast(i, 1) = nodo Then
                    nToSerNodAst = 1
                Else
                    nToSerNodAst = -1
                End If
            End If
            If nToSerNodAst > -1 Then

                For j As Integer = 1 To 3

                    ' Actions 1..3 belong to the first end and 4..6 to the second, in the order
                    ' moment, y, x.
                    ind = j + 3 * nToSerNodAst

                    rv1(j) = rv1(j) + fem_rt(i, ind)

                    If carichinodali = 1 Then
                        If fem_minc(i, ind) > 0 Then
                            If copinc(fem_minc(i, ind)) = 0 Then
                                rv1(j) = rv1(j) - fem_ft(fem_minc(i, ind))
                                copinc(fem_minc(i, ind)) = 1
                            End If
                        End If

                    End If

                Next

            End If
        Next

    End Sub

    ' =================================================================
    '                  FORMAZIONE DELLA MATRICE TOTALE E DEL VETTORE DI CARICO 0.0
    ' =================================================================
    Sub fem_risolvo_sistema_str(ByRef ritorno As Integer)

        Dim a, b, c As Double
        Dim i, j As Integer
        Dim l As Double
        Dim delta As Double
        Dim n As Integer
        Dim xj, yj, xn, yn As Double
        Dim [is], js As Integer
        ' Every member needs two distinct nodes, since a zero fem_last divides by zero below.
        ritorno = 1

        'INIZIALIZZAZIONE DELLA MATRICE STIFFNESS
        For i = 1 To fem_ninc
            For j = 1 To fem_ninc
                fem_H(i, j) = 0
            Next
        Next

        ' Restrained member DOFs carry unknown number 0, so this slot stands for their zero
        ' displacement and must stay 0.
        fem_X(0) = 0.0

        For n = 1 To fem_nast
            i = fem_ast(n, 0)  ' primo estremo dell'asta n-ima
            j = fem_ast(n, 1)  ' altro estremo dell'asta n-ima
            xj = fem_nod(i, 0) ' coord x  del primo estremo
            yj = fem_nod(i, 1) ' coord y  del primo estremo
            xn = fem_nod(j, 0) ' coord x del secondo estremo
            yn = fem_nod(j, 1) ' coord y del secondo estremo

            fem_last(n) = (((xn - xj) ^ 2 + (yn - yj) ^ 2) ^ 0.5)  ' lunghezza asta
            If Math.Abs(xn - xj) < NULLO_fem2d Then
                ' 2*Atan(1) is pi/2. A member counts as vertical when its ends differ in x by less
                ' than NULLO_fem2d.
                fem_ana(n) = 2 * Math.Atan(1) ' angolo inclinazione asta (se verticale)
            Else

                ' Atan of the slope gives an angle in (-pi/2, pi/2], so swapping a member's ends
                ' gives the same angle.
                fem_ana(n) = Math.Atan((yn - yj) / (xn - xj)) ' angolo inclinazione asta 

            End If

        Next
        '-------------------------------------------------------

        For n = 1 To fem_nast 'inizio
            c = fem_E(n) * fem_J(n)
            b = fem_E(n) * fem_A(n)
            a = System.Math.Cos(fem_ana(n))
            delta = System.Math.Sin(fem_ana(n))
            l = fem_last(n)
            ' fem_kk1 is already in mesh axes, rotated through a and delta, so it is assembled
            ' into fem_H without transformation. At each end the DOF order is rotation, y, x. For
            ' a horizontal member (a = 1, delta = 0), term 3,3 is the axial b/l and term 2,2 the
            ' bending 12c/l^3.
            fem_kk1(n, 1, 1) = 4.0 * c / l
            fem_kk1(n, 1, 2) = -6.0 * c / l / l * a
            fem_kk1(n, 1, 3) = 6.0 * c / l / l * delta
            fem_kk1(n, 1, 4) = 2.0 * c / l
            fem_kk1(n, 1, 5) = 6.0 * c / l / l * a
            fem_kk1(n, 1, 6) = -6.0 * c / l / l * delta
            ' The matrix is symmetric, so the lower entries copy the upper ones.
            fem_kk1(n, 2, 1) = fem_kk1(n, 1, 2)
            fem_kk1(n, 2, 2) = 12.0 * c * a * a / l / l / l + b * delta * delta / l
            fem_kk1(n, 2, 3) = (-12.0 * c / l / l / l + b / l) * delta * a
            fem_kk1(n, 2, 4) = -6.0 * c * a / l / l
            fem_kk1(n, 2, 5) = -12.0 * c * a * a / l / l / l - b * delta * delta / l
            fem_kk1(n, 2, 6) = (12.0 * c / l / l / l - b / l) * delta * a
            fem_kk1(n, 3, 1) = fem_kk1(n, 1, 3)
            fem_kk1(n, 3, 2) = fem_kk1(n, 2, 3)
            fem_kk1(n, 3, 3) = 12.0 * c * delta * delta / l / l / l + b * a * a / l
            fem_kk1(n, 3, 4) = 6.0 * c * delta / l / l
            fem_kk1(n, 3, 5) = (12.0 * c / l / l / l - b / l) * delta * a
            fem_kk1(n, 3, 6) = -12.0 * c * delta * delta / l / l / l - b * a * a / l
            fem_kk1(n, 4, 1) = fem_kk1(n, 1, 4)
            fem_kk1(n, 4, 2) = fem_kk1(n, 2, 4)
            fem_kk1(n, 4, 3) = fem_kk1(n, 3, 4)
            fem_kk1(n, 4, 4) = 4.0 * c / l
            fem_kk1(n, 4, 5) = 6.0 * c * a / l / l
            fem_kk1(n, 4, 6) = -6.0 * c * delta / l / l
            fem_kk1(n, 5, 1) = fem_kk1(n, 1, 5)
            fem_kk1(n, 5, 2) = fem_kk1(n, 2, 5)
            fem_kk1(n, 5, 3) = fem_kk1(n, 3, 5)
            fem_kk1(n, 5, 4) = fem_kk1(n, 4, 5)
            fem_kk1(n, 5, 5) = 12.0 * c * a * a / l / l / l + b * delta * delta / l
            fem_kk1(n, 5, 6) = (-12.0 * c / l / l / l + b / l) * delta * a
            fem_kk1(n, 6, 1) = fem_kk1(n, 1, 6)
            fem_kk1(n, 6, 2) = fem_kk1(n, 2, 6)
            fem_kk1(n, 6, 3) = fem_kk1(n, 3, 6)
            fem_kk1(n, 6, 4) = fem_kk1(n, 4, 6)
            fem_kk1(n, 6, 5) = fem_kk1(n, 5, 6)
            fem_kk1(n, 6, 6) = 12.0 * c / l / l / l * delta * delta + b / l * a * a
            ' Only nonzero terms are written; the rest stay zero from ReDim. W0 turns mesh
            ' components into member components, and WT is its transpose, used for the fixed-end
            ' actions.
            fem_W0(n, 1, 1) = 1
            fem_W0(n, 2, 2) = a
            fem_W0(n, 2, 3) = -delta
            fem_W0(n, 3, 2) = delta
            fem_W0(n, 3, 3) = a
            fem_W0(n, 4, 4) = 1
            fem_W0(n, 5, 5) = a
            fem_W0(n, 5, 6) = -delta
            fem_W0(n, 6, 5) = delta
            fem_W0(n, 6, 6) = a
            fem_WT(n, 1, 1) = 1
            fem_WT(n, 2, 2) = a
            fem_WT(n, 2, 3) = delta
            fem_WT(n, 3, 2) = -delta
            fem_WT(n, 3, 3) = a
            fem_WT(n, 4, 4) = 1
            fem_WT(n, 5, 5) = a
            fem_WT(n, 5, 6) = delta
            fem_WT(n, 6, 5) = -delta
            fem_WT(n, 6, 6) = a
        Next
        '-------------------------------------------------------

        For n = 1 To fem_nast 'inizio
            For [is] = 1 To 6
                ' fem_minc maps member DOF 1..6 to a global unknown, and 0 marks a restrained DOF,
                ' skipped here. Members sharing an unknown number are coupled through it. Numbers
                ' must not exceed fem_ninc.
                i = fem_minc(n, [is])
                If i <> 0 Then

                    For js = 1 To 6
                        j = fem_minc(n, js)
                        If j <> 0 Then fem_H(i, j) = fem_H(i, j) + fem_kk1(n, [is], js)

                    Next
                End If
            Next
        Next
        '--------------------------------------------------------
        ' inserisce molle sul terreno
        '                         - allo stato attuale le molle
        '                         si possono sommare ad uno stesso
        '                         spostam incognito:
        '                         con ulteriori PRECISAZIONI
        '                         in MATRICE H --si potrebbero
        '                          inserire molle i cui spostamenti
        '                         sono tra di loro dipendenti link lin
        '                         approssimazione colonne vert. (lineari)
        '                         compressibili


        For n = 1 To fem_mol_nro ' inserimento molle
            ' Springs are added to the diagonal only, and several springs on one unknown add up.
            ' fem_mol_inc must hold a nonzero unknown number.
            fem_H(fem_mol_inc(n), fem_mol_inc(n)) = fem_H(fem_mol_inc(n), fem_mol_inc(n)) + fem_mol_val(n)
        Next

        ' ENTRA NELLA NUOVA ROUTINE DI RISOLUZIONE DEL SISTEMA LINEARE NELLE INCOGNITE
        'SPOSTAM  fem_Incogn(1 a ninc)

        Call voompuli.matrice_fattor_lu(1, fem_H, fem_H, fem_riga, fem_ninc, ritorno)

    End Sub

    ' ===========================================================
    ' mi calcolo y derivate prime ed eventualmente seconde a meno di un coeff
    '    per y e derivate prime e seconde a meno dell-opposto del coeff. molt.
    ' ===========================================================
    Public Function fem_tag_(ByVal punastfem As Integer, ByVal proastfem As Double) As Double
        ' Shear = -EJ·f''' of the same quintic.
        fem_tag_ = -(6 * fem_ca(punastfem, 3) + _
                    24 * fem_ca(punastfem, 4) * proastfem + _
                    60 * fem_ca(punastfem, 5) * proastfem ^ 2) * _
                    fem_E(punastfem) * fem_J(punastfem)
    End Function

    ' =================================================================
    '                  FORMAZIONE DELLA MATRICE TOTALE E DEL VETTORE CON I TERMINI NOTI
    '                             ( spostam termini impressi )
    ' =================================================================
    Sub fem_risolvo_sistema_car(ByRef ritorno As Integer)
        Dim i, k As Integer
        Dim n As Integer
        Dim i1 As Double
        Dim i2 As Double
        Dim [is], js, ks As Integer
        ' Precondition: fem_risolvo_sistema_str has run with return 1, because this routine reads
        ' the fem_last, fem_kk1, fem_W0, fem_WT and factored fem_H it leaves.
        ritorno = 1

        ' STEP 2 -  inizia RISPOSTA ALLE C.V.I.
        '          formazione delle risposte bloccate
        For i = 1 To fem_ninc
            fem_X(i) = 0
        Next

        For n = 1 To fem_nast
            ' Fixed-end actions for a transverse load varying linearly from qort1 to qort2, plus
            ' imposed curvature and strain. Example: uniform q gives end moments 5qL^2/60 =
            ' qL^2/12 and end shears 10qL/20 = qL/2. Axial load p1 to p2 gives (2p1 + p2)L/6 at
            ' the first end and (p1 + 2p2)L/6 at the second, pL/2 at each end when uniform.
            fem_S0(n, 1) = -(3 * fem_qort1(n) + 2 * fem_qort2(n)) * fem_last(n) ^ 2 / 60 - fem_E(n) * fem_J(n) * fem_muimp(n)
            fem_S0(n, 2) = (7 * fem_qort1(n) + 3 * fem_qort2(n)) * fem_last(n) / 20
            fem_S0(n, 3) = -(2 * fem_qpar1(n) + fem_qpar2(n)) * fem_last(n) / 6 + fem_E(n) * fem_A(n) * fem_lamimp(n)
            fem_S0(n, 4) = (2 * fem_qort1(n) + 3 * fem_qort2(n)) * fem_last(n) ^ 2 / 60 + fem_E(n) * fem_J(n) * fem_muimp(n)
            fem_S0(n, 5) = (3 * fem_qort1(n) + 7 * fem_qort2(n)) * fem_last(n) / 20
            fem_S0(n, 6) = -(fem_qpar1(n) + 2 * fem_qpar2(n)) * fem_last(n) / 6 - fem_E(n) * fem_A(n) * fem_lamimp(n)
        Next

        '------------------------------------------------------------
        '     INIZIA COMPOSIZIONE TERMINI NOTI AZIONI LOCALI
        '     CAMBIO del sistema di rif da locale a quello della mesh
        '------------------------------------------------------------
        For n = 1 To fem_nast
            ' WT times S0, written out for its nonzero terms only. Rotations (DOF 1 and 4) pass
            ' unchanged.
            fem_R0(n, 1) = fem_WT(n, 1, 1) * fem_S0(n, 1)
            fem_R0(n, 2) = fem_WT(n, 2, 2) * fem_S0(n, 2) + fem_WT(n, 2, 3) * fem_S0(n, 3)
            fem_R0(n, 3) = fem_WT(n, 3, 2) * fem_S0(n, 2) + fem_WT(n, 3, 3) * fem_S0(n, 3)
            fem_R0(n, 4) = fem_WT(n, 4, 4) * fem_S0(n, 4)
            fem_R0(n, 5) = fem_WT(n, 5, 5) * fem_S0(n, 5) + fem_WT(n, 5, 6) * fem_S0(n, 6)
            fem_R0(n, 6) = fem_WT(n, 6, 5) * fem_S0(n, 5) + fem_WT(n, 6, 6) * fem_S0(n, 6)
        Next

        For n = 1 To fem_nast
            For js = 1 To 6
                For ks = 1 To 6

                    ' Imposed member displacements fem_vi enter as the equivalent forces -kk1·vi.
                    fem_R0(n, js) = fem_R0(n, js) - fem_kk1(n, js, ks) * fem_vi(n, ks)

                Next
            Next
        Next


        '------------------------------------------------------------
        '     INIZIA COMPOSIZIONE TERMINI NOTI GRADI DI LIBERTA
        '------------------------------------------------------------
        For i = 1 To fem_ninc
            ' Each unknown gathers the fixed-end actions of every member DOF mapped to it. The
            ' cost grows as fem_ninc·fem_nast·6.
            fem_F0(i) = 0
            For n = 1 To fem_nast
                For [is] = 1 To 6
                    If fem_minc(n, [is]) = i Then

                        fem_F0(i) = fem_F0(i) + fem_R0(n, [is])

                    End If

                Next
            Next
        Next


        'Inclusione dei cedimenti vincolari corrispondenti alle molle materializzate
        '---------------------------------------------------------------------------
        For n = 1 To fem_mol_nro

            ' Each spring adds -k·imp to the load term of its unknown.
            fem_F0(fem_mol_inc(n)) = fem_F0(fem_mol_inc(n)) - fem_mol_val(n) * fem_mol_imp(n)

        Next


        '     cedimenti vincolari
        '-------------------------

        For i = 1 To fem_cvi_nro

            ' A settlement acts only through a spring: fem_cvi_mol indexes a spring, and the
            ' settlement times that spring's stiffness loads that spring's unknown.
            fem_F0(fem_mol_inc(fem_cvi_mol(i))) = fem_F0(fem_mol_inc(fem_cvi_mol(i))) - fem_cvi_val(i) * fem_mol_val(fem_cvi_mol(i))

        Next

        '     FORMAZIONE DEL VETTORE FINALE DEI TERMINI NOTI BB
        '-----------------------------------------------------

        For i = 1 To fem_ninc
            ' Applied nodal forces minus the fixed-end, imposed and spring terms.
            fem_BB(i) = fem_ft(i) - fem_F0(i)
        Next

        ' ENTRA NELLA NUOVA ROUTINE DI RISOLUZIONE DEL SISTEMA LINEARE NELLE INCOGNITE
        'SPOSTAM  fem_Incogn(1 a ninc)

        Call voompuli.matrice_fattlu_soluzione(1, fem_H, fem_riga, fem_BB, fem_X, fem_ninc, ritorno)

        If ritorno = 0 Then
            Exit Sub
        End If

        ' STEP 3 -   CALCOLO SPOSTAMENTI NEI NODI DELLE ASTE
        '---------------------------------------------------------------------------------------------------------

        For k = 1 To fem_nast
            For [is] = 1 To 6
                ' Restrained DOFs have fem_minc = 0 and so read fem_X(0), which
                ' fem_risolvo_sistema_str sets to zero. The clearing loop in this routine covers
                ' only 1..fem_ninc.
                fem_V(k, [is]) = fem_X(fem_minc(k, [is]))
            Next
        Next


        '-----------------------------------------------------------------------
        '     CALCOLO DELLE REAZIONI INTERNE ALLE ASTE
        '-----------------------------------------------------------------------

        For k = 1 To fem_nast
            For js = 1 To 6
                fem_rt(k, js) = 0
                For ks = 1 To 6
                    fem_rt(k, js) = fem_rt(k, js) + fem_kk1(k, js, ks) * fem_V(k, ks)
                Next
                ' Member end actions in mesh axes: stiffness times end displacements plus the
                ' fixed-end terms.
                fem_rt(k, js) = fem_R0(k, js) + fem_rt(k, js)
            Next
        Next

        For k = 1 To fem_nast
            For js = 1 To 6
                fem_ST(k, js) = 0
                For ks = 1 To 6
                    ' ST rotates rt into member axes. fem_nor_ reads term 3 as the axial force at
                    ' the first end.
                    fem_ST(k, js) = fem_ST(k, js) + fem_W0(k, js, ks) * fem_rt(k, ks)
                Next
            Next
        Next
        '-----------------------------------------------------------------------
        '     CALCOLO DELLE REAZIONI INTERNE PARALLELE AD ASSI MESH
        '-----------------------------------------------------------------------
        For k = 1 To fem_nast
            For [is] = 1 To 6
                fem_FRR(k, [is]) = 0
                For ks = 1 To 6
                    ' Member-axis end displacements: term 1 is the end rotation and term 2 the
                    ' transverse displacement.
                    fem_FRR(k, [is]) = fem_FRR(k, [is]) + fem_W0(k, [is], ks) * fem_V(k, ks)

                Next
            Next
        Next
        '-----------------------------------------------------------------------   
        '     calcolo degli spostam trasversali
        '-----------------------------------------------------------------------
        For k = 1 To fem_nast
            ' At x = 0 the sum of ca and ka has value -FRR(2) and slope FRR(1), because the fem_vi
            ' terms cancel.
            fem_ca(k, 0) = -fem_FRR(k, 2) + fem_vi(k, 2)
            fem_ca(k, 1) = fem_FRR(k, 1) - fem_vi(k, 1)
            fem_ca(k, 2) = -fem_ST(k, 1) / 2 / fem_E(k) / fem_J(k)
            fem_ca(k, 3) = -fem_ST(k, 2) / 6 / fem_E(k) / fem_J(k)
            ' The fourth derivative of these two terms is (qort1 + (qort2 - qort1)·x/L)/EJ, the
            ' linear transverse load.
            fem_ca(k, 4) = fem_qort1(k) / 24 / fem_E(k) / fem_J(k)
            fem_ca(k, 5) = (fem_qort2(k) - fem_qort1(k)) / 120 / fem_last(k) / fem_E(k) / fem_J(k)

            i1 = fem_vi(k, 4) - fem_muimp(k) * fem_last(k)
            i2 = fem_vi(k, 5) + fem_muimp(k) * fem_last(k) ^ 2 / 2
            '--------------------------------------------------------------------
            '     INIZIO EFFETTO DELLE MOLLE MATERIALIZZATE
            '-----------------------------------------------------------------------
            fem_ka(k, 0) = -fem_vi(k, 2)
            fem_ka(k, 1) = fem_vi(k, 1)
            fem_ka(k, 2) = 3 * (-i2 + fem_vi(k, 2)) / fem_last(k) ^ 2 - (2 * fem_vi(k, 1) + i1) / fem_last(k)
            fem_ka(k, 3) = 2 * (i2 - fem_vi(k, 2)) / fem_last(k) ^ 3 + (fem_vi(k, 1) + i1) / fem_last(k) ^ 2


        Next

    End Sub
End Class
