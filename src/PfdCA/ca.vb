Option Strict Off
Option Explicit On

Imports NormeBex.generali.Module1_private
Imports NormeBex.matrici

Namespace PfdCA
Public Module CA
    Const CLSDEF2_0 = 0.002
    Const CLSDEF3_5 = 0.0035
    Const EACCIAIO = 2050000#
    Const ACCDEF10 = 0.01

    ''' <summary>
    ''' These shared module fields are read by the allowable-stress routines, so changing them
    ''' affects every later call.
    ''' </summary>
    Public Ecls As Double = 300000#
    Public CoeffOmog As Double = 15

    '-------------------------------------------------------------------------
    'Informazioni sulla sezione
    '-------------------------------------------------------------------------
    Public ysezmax As Double   'yMassimo è relativo al lembo superiore della sezione, quindi indica il massimo
    Public ysezmin As Double   'yMinimo è relativo al lembo inferiore della sezione, quindi indica il minimo

    'posizione dei ferri: 0 superiore, 1 inferiore
    Public posfe_sez() As Integer

    Public punfersup As Integer    'indice del ferro più alto
    Public punferinf As Integer    'indice del ferro più basso

    'Calcola le informazioni sui ferri usate dal calcolo a rottura
    Private Sub InformazioniAggiuntiveFerri(ByVal pfd As PfdEc2)
        Dim i As Integer

        ReDim posfe_sez(pfd.EC2003)

        punfersup = 0
        punferinf = 0
        For i = 0 To pfd.nrofer_ec2 - 1
            ' Strict comparisons keep the lowest index among bars at equal height. With no bars,
            ' both indices stay 0.
            If pfd.yfer_ec2(punfersup) < pfd.yfer_ec2(i) Then
                punfersup = i
            End If
            If pfd.yfer_ec2(punferinf) > pfd.yfer_ec2(i) Then
                punferinf = i
            End If

            'Vedo se il ferro è superiore od inferiore
            If Math.Abs(pfd.yfer_ec2(i) - ysezmax) < Math.Abs(pfd.yfer_ec2(i) - ysezmin) Then
                posfe_sez(i) = 0 'Ferro superiore
            Else
                posfe_sez(i) = 1 'Inferiore sezione
            End If
        Next i
    End Sub

    Private Sub InformazioniAggiuntiveCLS(ByVal pfd As PfdEc2)
        Dim I, J As Integer

        ' Vertex 0 of contour 0 seeds the range; every contour is then read from its vertex 0.
        ysezmax = pfd.ysez_ec2(0, 0)
        ysezmin = pfd.ysez_ec2(0, 0)
        For I = 0 To pfd.nrocon_ec2 - 1
            For J = 0 To pfd.nrover_ec2(I) - 1
                If ysezmax < pfd.ysez_ec2(I, J) Then ysezmax = pfd.ysez_ec2(I, J)
                If ysezmin > pfd.ysez_ec2(I, J) Then ysezmin = pfd.ysez_ec2(I, J)
            Next J
        Next I
    End Sub

    ''' <summary>
    ''' NULLO serves as the length and area tolerance and as the minimum span between the two plane
    ''' points. TOLLNORM is an absolute tolerance on Norm.
    ''' </summary>
    Const NULLO = 0.000001
    Const TOLLNORM = 0.1
    Const MAXCICLI = 100

#Region "interfaccia"
    'Ottiene il momento rotazionale dato lo sforzo normale lato rottura
    Function MomRot_SezRett_SLU(ByVal pfd As PfdEc2, _
                        ByVal Base As Double, ByVal altezza As Double, _
    ByVal CoprifInf As Double, ByVal Afinf As Double, _
                        ByVal CoprifSup As Double, ByVal Afsup As Double, _
                        ByVal fcd As Double, ByVal fyd As Double, ByVal f1yd As Double, _
                        Optional ByVal segno As Integer = 1, Optional ByVal Norm As Double = 0#, _
                        Optional ByRef ritorno As Integer = 1) As Double

        ' pfd: class da istanziare
        ' Base = base della sezione
        ' altezza = altezza della sezione
        ' CoprifInf = copriferro inferiore della sezione
        ' Afinf = area ferri inferiori
        ' CoprifSup = copriferro superiore della sezione
        ' Afsup = area ferri superiori
        ' fcd = resistenza di progetto del cls
        ' fyd = resistenza di progetto dell'acciaio allo snervamento
        ' f1yd = resistenza di progetto dell'acciaio alla deformazione massima
        ' segno = rotazione (-1 oraria, +1 antioraria)
        ' Norm =  sforzo normale adimensionalizzato
        ' ritorno = Oper./Risult.->0 ( Errore),1 (Tutto OK)


        SezioneRettangolareInserisci(pfd, Base, altezza, ritorno)
        If ritorno Then
            ' Assegna 2 ferri
            InserisciDueFerriSecchi(pfd, CoprifInf, Afinf, altezza - CoprifSup, Afsup)
            If pfd.nrofer_ec2 Then
                ' Inserisce dati fissi ( Metodo SLU)
                MomRot_datifissi_SLU(pfd, fcd, fyd, f1yd, ritorno)
                ' The ultimate checks fix the strain limits at 0.0035 for concrete and 0.01 for
                ' steel.
                Return MomRott_sezionequalunque(pfd, Norm, CLSDEF3_5, ACCDEF10, segno, ritorno)
            End If
        End If
        ' errore
        MomRot_SezRett_SLU = 0
        ritorno = 0
    End Function

    '-------------------------------------------------------------------------------
    'Funzione che ritorna il momento per una sezione rettangolare. Noto lo sforzo
    'normale si cerca la rotazione con le deformazioni ammissibili prefissate.
    '------------------------------------------------------------------------------

    Function MomRot_SezRett_TA(ByVal pfd As PfdEc2, _
                          ByVal Base As Double, ByVal altezza As Double, _
                          ByVal CoprifInf As Double, ByVal Afinf As Double, _
                          ByVal CoprifSup As Double, ByVal Afsup As Double, _
                          ByVal Sammcls As Double, ByVal Sammacc As Double, _
                          Optional ByVal segno As Integer = 1, Optional ByVal Norm As Double = 0#, _
                          Optional ByRef ritorno As Integer = 1) As Double


        ' pfd: class da istanziare
        ' Base = base della sezione
        ' altezza = altezza della sezione
        ' CoprifInf = copriferro inferiore della sezione
        ' Afinf = area ferri inferiori
        ' CoprifSup = copriferro superiore della sezione
        ' Afsup = area ferri superiori
        ' Sammcls = tensione ammissibile cls (compressione)
        ' Sammacc = tensione ammissibile acciaio (trazione e compressione)
        ' segno = rotazione (-1 oraria, +1 antioraria)
        ' Norm =  sforzo normale adimensionalizzato
        ' ritorno = Oper./Risult.->0 ( Errore),1 (Tutto OK)

        Dim epsammcls As Double
        Dim epsammacc As Double
        ' Assegna la sezione
        SezioneRettangolareInserisci(pfd, Base, altezza, ritorno)
        If ritorno Then
            ' Assegna 2 ferri
            InserisciDueFerriSecchi(pfd, CoprifInf, Afinf, altezza - CoprifSup, Afsup)
            If pfd.nrofer_ec2 Then
                ' Allowable stresses become allowable strains: Sammcls / Ecls for concrete and
                ' Sammacc / (Ecls * CoeffOmog) for steel, a steel modulus of 4500000 with the
                ' defaults. Sammcls = 97.5 gives 0.000325.
                epsammcls = Sammcls / Ecls
                epsammacc = Sammacc / (Ecls * CoeffOmog)
                MomRot_datifissi_TA(pfd, epsammcls, epsammacc, ritorno)
                Return MomRott_sezionequalunque(pfd, Norm, epsammcls, epsammacc, segno, ritorno)
            End If
        End If
        ' errore
        MomRot_SezRett_TA = 0
        ritorno = 0
    End Function

    Sub SezioneRettangolareInserisci(ByVal pfd As PfdEc2, ByVal Base As Double, ByVal altezza As Double, ByRef ritorno As Integer)

        pfd.nrocon_ec2 = 1
        pfd.nrover_ec2(0) = 4
        pfd.punmaa_ec2(0) = 0

        For i = 1 To 3 : pfd.defima_ec2(0, i) = 0 : Next i
        ' Four corners with y from 0 at the bottom to altezza at the top and z centred on 0. Index
        ' 4 repeats vertex 0 to close the polygon.
        pfd.zsez_ec2(0, 0) = -Base / 2
        pfd.ysez_ec2(0, 0) = altezza
        pfd.zsez_ec2(0, 1) = Base / 2
        pfd.ysez_ec2(0, 1) = altezza
        pfd.zsez_ec2(0, 2) = Base / 2
        pfd.ysez_ec2(0, 2) = 0
        pfd.zsez_ec2(0, 3) = -Base / 2
        pfd.ysez_ec2(0, 3) = 0
        pfd.zsez_ec2(0, 4) = pfd.zsez_ec2(0, 0)
        pfd.ysez_ec2(0, 4) = pfd.ysez_ec2(0, 0)

        ritorno = 1
    End Sub

    Sub InserisciDueFerriSecchi(ByVal pfd As PfdEc2, ByVal Yinf As Double, ByVal Afinf As Double, ByVal Ysup As Double, ByVal Afsup As Double)
        ' primo ferro -> superiore
        ' secondo ferro -> inferiore
        If Afsup < NULLO Then
            ' An area below NULLO means no bar. When present, the upper bar is index 0 and the
            ' lower one is appended, so with no upper bar the lower takes index 0. With both
            ' absent nrofer_ec2 is 0, and the callers return 0 with an error.
            pfd.nrofer_ec2 = 0
        Else
            pfd.nrofer_ec2 = 1
            pfd.zfer_ec2(0) = 0
            pfd.yfer_ec2(0) = Ysup
            pfd.afer_ec2(0) = Afsup
            ' Bars point to material 1 and the section to material 0, matching the slots filled by
            ' MomRot_datifissi_SLU and MomRot_datifissi_TA.
            pfd.punmaf_ec2(0) = 1
            pfd.puncof_ec2(0) = 0
            pfd.defimf_ec2(0) = 0
        End If
        If Afinf > NULLO Then
            pfd.nrofer_ec2 = pfd.nrofer_ec2 + 1
            pfd.zfer_ec2(pfd.nrofer_ec2 - 1) = 0
            pfd.yfer_ec2(pfd.nrofer_ec2 - 1) = Yinf
            pfd.afer_ec2(pfd.nrofer_ec2 - 1) = Afinf
            pfd.punmaf_ec2(pfd.nrofer_ec2 - 1) = 1
            pfd.puncof_ec2(pfd.nrofer_ec2 - 1) = 0
            pfd.defimf_ec2(pfd.nrofer_ec2 - 1) = 0
        End If
    End Sub

    Sub InserisciMaterialeCLS(ByVal pfd As PfdEc2, ByVal punmat As Integer _
                , ByVal fcd As Double _
                , ByRef ritorno As Integer _
                , Optional ByVal Eante3_5 As Double = 300000 _
                , Optional ByVal descri As String = "cls_slu")

        Dim vetTDEF(4) As Double
        Dim vetTSIG(4) As Double
        Dim vetTDEF2(4) As Double
        Dim vetTSIG2(4) As Double
        ritorno = 1
        ' Compression is negative and the curve has no tension: stress -fcd from -0.0035 to
        ' -0.002, falling to 0 at zero strain.
        vetTDEF(0) = -0.0035 : vetTSIG(0) = -fcd
        vetTDEF(1) = -0.002 : vetTSIG(1) = -fcd
        vetTDEF(2) = 0 : vetTSIG(2) = 0

        Matrici_cond.Matrice_copiavettore_double(vetTDEF, vetTDEF2)
        Matrici_cond.Matrice_copiavettore_double(vetTSIG, vetTSIG2)
        ' The second set matches the first except point 2, which moves to strain -0.004 with zero
        ' stress.
        vetTDEF2(2) = vetTDEF(1) * 2
        vetTSIG2(2) = 0
        pfd.Ec2_ParametriMateriale(punmat, 3, Eante3_5, vetTDEF, vetTSIG, vetTDEF2, vetTSIG2, 0, ritorno)
        pfd.desmat_ec2(punmat) = descri

    End Sub

    'cancella le possibili incongruenze della sezione
    Sub AggiustaSezione(ByVal pfd As PfdEc2, Optional ByRef ritorno As Integer = 0, Optional ByRef messaggi As String = "")
        Dim area, xmed As Double
        Dim xmin, xmax As Double
        Dim yMassimo As Double
        Dim i As Integer
        area = 0
        messaggi = ""
        ritorno = 1
        'nelle classi devono esserci solo conci generali, nessun ferro, nessun punto di verifica
        If pfd.nrocon_ec2 <> 1 Or pfd.nrofor_ec2 <> 0 Or pfd.npnt_ec2 <> 0 Then
            ritorno = 0
            messaggi = "|Errore=Sezione_non_adatta|"
            Exit Sub
        End If
        'l'ultimo vertice deve essere uguale al primo
        If pfd.zsez_ec2(0, pfd.nrover_ec2(0)) <> pfd.zsez_ec2(0, 0) Or pfd.ysez_ec2(0, pfd.nrover_ec2(0)) <> pfd.ysez_ec2(0, 0) Then
            ' The area sum and the reversal read vertex nrover_ec2(0) as the closing copy, so it
            ' is forced equal to vertex 0.
            pfd.zsez_ec2(0, pfd.nrover_ec2(0)) = pfd.zsez_ec2(0, 0)
            pfd.ysez_ec2(0, pfd.nrover_ec2(0)) = pfd.ysez_ec2(0, 0)
            messaggi = messaggi & "VerticeDopoUltimo=impostato|"
        End If
        'calcolo quantità geometriche generali
        'area, ymax, xmin, xmax
        yMassimo = pfd.ysez_ec2(0, 0)
        xmin = pfd.zsez_ec2(0, 0)
        xmax = pfd.zsez_ec2(0, 0)
        For i = 0 To pfd.nrover_ec2(0) - 1
            ' The trapezoid sum is positive for the vertex order used by
            ' SezioneRettangolareInserisci. For a 30 by 50 rectangle built there, the top edge
            ' alone gives 30 * (50 + 50) / 2 = +1500 and the other edges add nothing.
            area = area + (pfd.zsez_ec2(0, i + 1) - pfd.zsez_ec2(0, i)) * (pfd.ysez_ec2(0, i + 1) + pfd.ysez_ec2(0, i)) / 2
            yMassimo = Math.Max(yMassimo, pfd.ysez_ec2(0, i))
            xmin = Math.Min(xmin, pfd.zsez_ec2(0, i))
            xmax = Math.Max(xmax, pfd.zsez_ec2(0, i))
        Next i
        'sistemo il segno dell'area
        If Math.Abs(area) < NULLO Then 'errore area nulla
            ' An error message replaces any note gathered so far.
            ritorno = 0
            messaggi = "|Errore=Area_nulla|"
            Exit Sub
        End If
        If area < 0 Then 'inversione di rotazione
            ' Vertices 0 to n-1 are reversed in place, then the closing copy is rewritten. CInt
            ' rounds halves to even, so for some odd n the middle vertex is swapped with itself (n
            ' = 7 runs i = 0 to 3), which leaves it in place.
            For i = 0 To CInt(pfd.nrover_ec2(0) / 2) - 1 'scambio vertici
                scambio(pfd.zsez_ec2(0, i), pfd.zsez_ec2(0, pfd.nrover_ec2(0) - i - 1))
                scambio(pfd.ysez_ec2(0, i), pfd.ysez_ec2(0, pfd.nrover_ec2(0) - i - 1))
            Next i
            pfd.zsez_ec2(0, pfd.nrover_ec2(0)) = pfd.zsez_ec2(0, 0)
            pfd.ysez_ec2(0, pfd.nrover_ec2(0)) = pfd.ysez_ec2(0, 0)
            area = -area
            messaggi = messaggi & "Rotazione=invertita|"
        End If
        'sposto la sezione
        If Math.Abs(yMassimo) > NULLO Or Math.Abs(xmin + xmax) > NULLO Then 'sposto la sezione e i ferri
            xmed = (xmin + xmax) / 2
            ' The loop includes the closing vertex at index nrover_ec2(0) so it stays equal to
            ' vertex 0.
            For i = 0 To pfd.nrover_ec2(0)
                pfd.ysez_ec2(0, i) = pfd.ysez_ec2(0, i) - yMassimo
                pfd.zsez_ec2(0, i) = pfd.zsez_ec2(0, i) - xmed
            Next i
            For i = 0 To pfd.nrofer_ec2 - 1
                pfd.yfer_ec2(i) = pfd.yfer_ec2(i) - yMassimo
                pfd.zfer_ec2(i) = pfd.zfer_ec2(i) - xmed
            Next i
            messaggi = messaggi & "PosizioneSezioneEferri=centrata|"
        End If
        ' Each note has the form key=value|, and the leading | makes the whole string
        ' pipe-delimited, as in |Rotazione=invertita|.
        If messaggi.Length > 0 Then
            messaggi = "|" & messaggi
        End If
    End Sub

    Sub InserisciMaterialeAcciaio(ByVal pfd As PfdEc2, ByVal punmat As Integer _
                    , ByVal fyd As Double, ByVal f1yd As Double _
                    , ByRef ritorno As Integer _
                    , Optional ByVal DefMaxAcc As Double = ACCDEF10 _
                    , Optional ByVal EAcc As Double = EACCIAIO _
                    , Optional ByVal EdopoRott As Double = EACCIAIO _
                    , Optional ByVal descri As String = "ferri_slu")

        Dim vetTDEF(4) As Double
        Dim vetTSIG(4) As Double
        Dim vetTDEF2(4) As Double
        Dim vetTSIG2(4) As Double

        ritorno = 1

        ' This is a symmetric five-point curve: ±DefMaxAcc at ±f1yd, ±fyd/EAcc at ±fyd, with the
        ' origin in the middle. With fyd = 4000 and EAcc = 2050000 the yield strain is about
        ' 0.00195.
        vetTDEF(0) = -DefMaxAcc : vetTSIG(0) = -f1yd
        vetTDEF(1) = -fyd / EAcc : vetTSIG(1) = -fyd
        vetTDEF(2) = 0 : vetTSIG(2) = 0
        vetTDEF(3) = -vetTDEF(1) : vetTSIG(3) = -vetTSIG(1)
        vetTDEF(4) = -vetTDEF(0) : vetTSIG(4) = -vetTSIG(0)

        Matrici_cond.Matrice_copiavettore_double(vetTDEF, vetTDEF2)
        Matrici_cond.Matrice_copiavettore_double(vetTSIG, vetTSIG2)

        pfd.Ec2_ParametriMateriale(punmat, 5, EdopoRott, vetTDEF, vetTSIG, vetTDEF2, vetTSIG2, EdopoRott, ritorno)

        pfd.desmat_ec2(punmat) = descri

    End Sub

    Sub MomRot_datifissi_SLU(ByVal pfd As PfdEc2, _
                             ByVal fcd As Double, ByVal fyd As Double, ByVal f1yd As Double, Optional ByVal ritorno As Integer = 1)

        pfd.tipoflex_ec2 = 1
        pfd.nromat_ec2 = 2

        ' cls
        InserisciMaterialeCLS(pfd, 0, fcd, ritorno)


        ' acciaio
        If ritorno Then
            InserisciMaterialeAcciaio(pfd, 1, fyd, f1yd, ritorno)

            If ritorno Then
                pfd.npnt_ec2 = 0
                pfd.msgerr_ec2 = 0
                pfd.opzion_ec2 = ""
                Exit Sub
            End If
        End If
        ritorno = 0

    End Sub

    Private Sub MomRot_datifissi_TA(ByVal pfd As PfdEc2, _
                    ByVal epsammcls As Double, ByVal epsammacc As Double, _
                    Optional ByVal ritorno As Integer = 1)

        ' pfd: class da valorizzare
        ' epsammcls = deformazione max cls
        ' epsammacc = deformazione max acciaio
        ' ritorno = Oper./Risult.->0 ( Errore),1 (Tutto OK)

        Dim mod1 As Double

        ' Inserisce materiali
        pfd.tipoflex_ec2 = 1 'flessione
        pfd.nromat_ec2 = 2 'numero di materiali
        ' CLS ( Materiale 0)

        'materiali per deformazioni ammissibili
        pfd.Utl_InserMaterElastCompress(-epsammcls, Ecls, 0, "CLS", "elastico_solocompressione")
        mod1 = Ecls * CoeffOmog
        pfd.Utl_InserMaterElastico(-epsammacc, epsammacc, mod1, 1, "elastico_trazioneecompressione")
        pfd.npnt_ec2 = 0
        pfd.msgerr_ec2 = 0
        pfd.opzion_ec2 = ""

    End Sub

    '-----------------------------------------------------------
    ' rotazione per i segni (+)=sopra (-)=sotto
    ' Norm<0 compressione
    '-----------------------------------------------------------

    Function MomRott_sezionequalunque(ByVal pfd As PfdEc2 _
                           , ByVal Norm As Double _
                           , ByVal epsammcls As Double _
                           , ByVal epsammacc As Double _
                           , Optional ByVal segno As Integer = 1 _
                           , Optional ByRef ritorno As Integer = 1 _
                           , Optional ByRef chirompe As Integer = 0 _
                           , Optional ByRef x_su_d As Double = 0 _
                           , Optional ByVal InfoSezio As Integer = 1) As Double

        ' pfd: class da calcolare
        ' Norm =  sforzo normale adimensionalizzato es. = 2.8E-02
        ' epsammcls = deformazione max cls
        ' epsammacc = deformazione max acciaio
        ' segno = rotazione (-1 = oraria, +1 = antioraria)
        ' ritorno = Oper./Risult.->0 ( Errore),1 (Tutto OK)

        ' chirompe = da inviare all'esterno ( gestione delle verifiche locali)
        '         0: cls lontano dalla deformazione di rottura
        '         1: il cls arriva in rottura
        '         2: nessuna soluzione trovata
        '         3: nessun ferro dal lato teso
        ' x_su_d = x (arrivo del cls compresso) /d (altezza utile per trovare il braccio)

        Dim FerroUp, FerroDown As Double
        Dim Deflim, Defuplim As Double


        ' InfoSezio = 0 reuses ysezmax, ysezmin, punfersup, punferinf and posfe_sez as left by the
        ' last refresh. These are module-level, so this is only valid when that refresh was for
        ' the same section.
        If InfoSezio = 1 Then
            ' Order matters: the bar classification compares each bar with ysezmax and ysezmin.
            InformazioniAggiuntiveCLS(pfd)
            InformazioniAggiuntiveFerri(pfd)
        End If

        ' With segno = 1 the plane is fixed by the top concrete edge and the lowest bar; otherwise
        ' by the bottom edge and the highest bar. Deflim returns as the strain at the edge and
        ' Defuplim as the strain at the bar.
        If segno = 1 Then
            FerroDown = pfd.yfer_ec2(punferinf)
            FerroUp = ysezmax
        Else
            FerroDown = pfd.yfer_ec2(punfersup)
            FerroUp = ysezmin
        End If

        Ec2IterazioniRottura(pfd, _
                             FerroUp, FerroDown, Norm, epsammcls, epsammacc, _
                             ritorno, _
                             Deflim, Defuplim)


        ' A failed iteration returns 0 with chirompe left at 2.
        chirompe = 2 ' situazione di taglio lontana dalla rottura
        If ritorno = 0 Then Return 0

        'non è la sezione duale, ma quella di progetto il parametro x_su_d
        Dim DefTotale As Double = Math.Abs(Deflim) + Defuplim
        If DefTotale > NULLO Then
            x_su_d = Math.Abs(Deflim) / DefTotale
            ' If no bar lies on the side chosen by segno, x_su_d is zeroed and chirompe = 3, which
            ' also skips the classification below.
            If posizioneferrisez_(pfd, segno) = 0 Then
                x_su_d = 0.0
                chirompe = 3
            End If
        Else : x_su_d = 0.0
        End If

        If chirompe = 2 Then
            ' chirompe = 1 when the edge strain lies within NULLO of the concrete limit.
            If Math.Abs(Math.Abs(Deflim) - epsammcls) < NULLO Then
                chirompe = 1 'il cls arriva in rottura
            Else
                chirompe = 0 'cls lontano dalla rottura
            End If
        End If

        Return pfd.solrea_ec2(1)

    End Function

    Function MomDecompr_sezionequalunque(ByVal pfd As PfdEc2 _
                                         , ByVal Norm As Double _
                                         , ByVal epsammcls As Double _
                                         , ByVal epstracls As Double _
                                         , Optional ByVal segno As Integer = 1 _
                                         , Optional ByRef ritorno As Integer = 1 _
                                         , Optional ByRef x_su_d As Double = 0 _
                                         , Optional ByVal InfoSezio As Integer = 1) As Double

        ' pfd: class da calcolare
        ' Norm =  sforzo normale adimensionalizzato es. = 2.8E-02
        ' epsammcls = deformazione max cls a compressione
        ' epstracls = deformazione max cls a trazione
        ' segno = rotazione (-1 = oraria, +1 = antioraria)
        ' ritorno = Oper./Risult.->0 ( Errore),1 (Tutto OK)
        ' x_su_d = x (arrivo del cls compresso) /d (altezza utile per trovare il braccio)

        Dim YlimCls, YlimTrac As Double
        Dim Deflim, Defuplim As Double


        If InfoSezio = 1 Then
            InformazioniAggiuntiveCLS(pfd)
        End If

        ' Both points of the plane are concrete edges and no bar is involved, so only the concrete
        ' extremes are refreshed. With segno = 1 the first strain applies at ysezmax.
        If segno = 1 Then
            YlimCls = ysezmin
            YlimTrac = ysezmax
        Else
            YlimCls = ysezmax
            YlimTrac = ysezmin
        End If

        Ec2IterazioniRottura(pfd, _
                             YlimTrac, YlimCls, Norm, epsammcls, epstracls, _
                             ritorno, _
                             Deflim, Defuplim)


        If ritorno = 0 Then Return 0

        'non è la sezione duale, ma quella di progetto il parametro x_su_d
        Dim DefTotale As Double = Defuplim + Math.Abs(Deflim)
        If DefTotale > NULLO Then
            x_su_d = Math.Abs(Deflim) / DefTotale
        Else : x_su_d = 0.0
        End If

        Return pfd.solrea_ec2(1)

    End Function

    '-----------------------------------------------
    'Risolve l'equazione di equilibrio della rotazione lato rottura EC2
    '-----------------------------------------------
    Private Sub Ec2IterazioniRottura(ByVal pfd As PfdEc2, _
                                    ByVal ycls As Double, ByVal yacc As Double, _
                                    ByVal Norm As Double, _
                                    ByVal epsammcls As Double, ByVal epsammacc As Double, _
                                     Optional ByRef ritorno As Integer = 1, Optional ByRef epscls As Double = 0, Optional ByRef epsacc As Double = 0)


        ' The search keeps the bracket reaction(D) >= Norm > reaction(U), where solrea_ec2(3) is
        ' the axial reaction and each pair is (strain at ycls, strain at yacc). Starting from the
        ' all-tension plane, U walks the domain boundary through (0, acc), (-cls, acc), (-cls, 0)
        ' and (-cls, -cls). The first point whose reaction drops below Norm becomes U, and the
        ' point before it becomes D.
        Dim acc_U, acc_D As Double
        Dim cls_U, cls_D As Double
        Dim i As Integer


        ' assegno estremi: tutto teso
        acc_D = epsammacc
        cls_D = epsammacc
        Ec2risolvi(pfd, cls_D, acc_D, ycls, yacc, ritorno)
        If ritorno = 0 Then Exit Sub

        'controllo estremi
        If Norm > pfd.solrea_ec2(3) Then
            ritorno = 0 : Exit Sub
        End If
        'estremo (0, epsammacc)
        acc_U = epsammacc
        cls_U = 0
        Ec2risolvi(pfd, cls_U, acc_U, ycls, yacc, ritorno)
        If ritorno = 0 Then Exit Sub
        If Norm > pfd.solrea_ec2(3) Then GoTo VaNormalmente
        'estremo (-epsammcls, epsammacc)
        acc_U = epsammacc
        cls_U = -epsammcls
        Ec2risolvi(pfd, cls_U, acc_U, ycls, yacc, ritorno)
        If ritorno = 0 Then Exit Sub
        If Norm > pfd.solrea_ec2(3) Then
            acc_D = epsammacc
            cls_D = 0
        Else 'estremo (-epsammcls, 0)
            acc_U = 0
            cls_U = -epsammcls
            Ec2risolvi(pfd, cls_U, acc_U, ycls, yacc, ritorno)
            If ritorno = 0 Then Exit Sub
            If Norm > pfd.solrea_ec2(3) Then
                acc_D = epsammacc
                cls_D = -epsammcls
            Else 'estremo (-epsammcls, -epsammcls)
                acc_U = -epsammcls
                cls_U = -epsammcls
                Ec2risolvi(pfd, cls_U, acc_U, ycls, yacc, ritorno)
                If ritorno = 0 Then Exit Sub
                ' If even the all-compression plane reacts at or above Norm, no bracket exists and
                ' the call fails.
                If Norm > pfd.solrea_ec2(3) Then
                    acc_D = 0
                    cls_D = -epsammcls
                Else : ritorno = 0 : Exit Sub
                End If
            End If
        End If
' Both ends are recomputed so that a Norm already within TOLLNORM of an end is accepted without
' bisection. In that case epscls and epsacc return the strains of that end.
VaNormalmente:  'ora le deformazioni ammissibili comprendono il valore da cercare
        Ec2risolvi(pfd, cls_U, acc_U, ycls, yacc, ritorno)
        If Math.Abs(Norm - pfd.solrea_ec2(3)) <= TOLLNORM Then ritorno = 1 : epscls = cls_U : epsacc = acc_U : Exit Sub
        Ec2risolvi(pfd, cls_D, acc_D, ycls, yacc, ritorno)
        If Math.Abs(Norm - pfd.solrea_ec2(3)) <= TOLLNORM Then ritorno = 1 : epscls = cls_D : epsacc = acc_D : Exit Sub

        ' bisezione per al massimo MAXCICLI iterazioni
        For i = 0 To MAXCICLI - 1
            ' Both strains are halved together, so the plane moves along the segment between the
            ' two bracketing planes. After MAXCICLI passes without meeting TOLLNORM the call
            ' returns ritorno = 0.
            epsacc = (acc_U + acc_D) / 2
            epscls = (cls_U + cls_D) / 2
            Ec2risolvi(pfd, epscls, epsacc, ycls, yacc, ritorno)
            If Math.Abs(Norm - pfd.solrea_ec2(3)) <= TOLLNORM Then ritorno = 1 : Exit Sub
            If Norm > pfd.solrea_ec2(3) Then
                acc_U = epsacc
                cls_U = epscls
            Else : acc_D = epsacc : cls_D = epscls
            End If

        Next i
        ritorno = 0 'nessuna convergenza
    End Sub

    Private Sub Ec2risolvi(ByVal pfd As PfdEc2, ByRef epscls As Double, ByRef epsacc As Double, ByRef ycls As Double, ByRef yacc As Double, ByRef ritorno As Integer)

        ' Coincident points leave the slope undefined, so the call fails instead of dividing by a
        ' near-zero span.
        If Math.Abs(yacc - ycls) < NULLO Then
            ritorno = 0 : Exit Sub
        End If
        ' Only indices 1 and 3 depend on the two strains; index 2 is reset to zero on every call.
        pfd.defoeq_ec2(2) = 0
        ' Example: epscls = -0.0035 at ycls = 10 and epsacc = 0.01 at yacc = 0 give defoeq_ec2(1)
        ' = 0.0135 / -10 = -0.00135 and defoeq_ec2(3) = -0.0035 + 0.0135 = 0.01.
        pfd.defoeq_ec2(1) = (epsacc - epscls) / (yacc - ycls)
        pfd.defoeq_ec2(3) = epscls - ycls * pfd.defoeq_ec2(1)

        'solo calcolo reazioni
        pfd.Ec2_calcoloreazioni(ritorno, 1, 1)

    End Sub

    Private Function posizioneferrisez_(ByVal pfd As PfdEc2, ByVal dove As Integer) As Integer
        '--------------------------------------------------------------------
        ' dove  1: cerca un ferro inferiore
        ' dove -1: cerca un ferro superiore
        ' dove  0: qualunque ferro
        '
        ' ritorna 1 se il ferro cercato esiste, altrimenti 0
        '--------------------------------------------------------------------
        Dim i As Integer
        Dim ritorno As Integer

        ritorno = 0
        ' posfe_sez must already be filled by InformazioniAggiuntiveFerri. dove = -1 matches value
        ' 0 (top) and dove = 1 matches value 1 (bottom).
        For i = 0 To pfd.nrofer_ec2 - 1


            If dove = -1 And posfe_sez(i) = 0 Then  'ferro superiore
                ritorno = 1
                Exit For
            End If
            If dove = 1 And posfe_sez(i) = 1 Then  'ferro inferiore
                ritorno = 1
                Exit For
            End If
            If dove = 0 Then  'qualunque ferro
                ritorno = 1
                Exit For
            End If

        Next i

        Return ritorno
    End Function

#End Region
End Module
End Namespace
