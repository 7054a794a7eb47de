Imports NormeBex.generali.Module1_private
Imports NormeBex.matrici.Matrici_cond
Imports NormeBex.v3d.VettoriSpazio_cond

''' <summary>
''' Section state held in public arrays: contours, bars, holes and piecewise quadratic material
''' curves. Ec2_calcolodeformazioni finds the strain plane (defoeq_ec2) whose stress integrals match
''' solage_ec2, by Newton iteration on jacobiana.
''' </summary>
Public Class PfdEc2
    '
    Private Const MAXITERAZIONI_EC2 As Integer = 100 '(#) numero massimo di iterazioni [def=100]
    ''' <summary>
    ''' Threshold for coordinates, stresses, areas and tolerances.
    ''' </summary>
    Private Const NULLO As Double = 0.000001 '(#) Valore sotto cui x = 0 [def=0.000001]
    ''' <summary>
    ''' Threshold for strain components and strain coefficients.
    ''' </summary>
    Private Const EC2_NulloEpsilon As Double = 0.000000001 '(#) Valore sotto cui eps = 0 [def=0.000000001]
    '
    ' OVERVIEW MODULO PER PROGETTO DUTTILE SEZIONI C.A. (Media/Alta duttilita')(NO OVERWRITE DELLE ANALISI DI COMPRESSIONE (ex-EC2SLU _upd13_mx3_nri6))									
    '
    '			INPUT DATABASE DISPONIBILE
    '			++++++++++++++++++++++++
    '
    '		nrocon_ec2
    '		nrover_ec2[]
    '		punmaa_ec2[]
    '		defima_ec2[][]
    '		defela_ec2[][]
    '		zsez_ec2[][]
    '		ysez_ec2[][]
    '		nrofer_ec2
    '		zfer_ec2[]
    '		yfer_ec2[]
    '		afer_ec2[]
    '		punmaf_ec2[]
    '		defimf_ec2[]
    '		nrofor_ec2
    '		zfor_ec2[]
    '		yfor_ec2[]
    '		afor_ec2[]
    '		puncfr_ec2[]
    '		npnt_ec2
    '		zsn_ec2
    '		ysn_ec2
    '		zbcls_ec2
    '		ybcls_ec2
    '		msgerr_ec2
    '		errore_ec2
    '		opzion_ec2
    '		solage_ec2[]
    '		tolsol_ec2[]
    '		tipoflex_ec2
    '		nromat_ec2
    '		npumat_ec2[]
    '		desmat_ec2[]
    '		epsmat_ec2[][]
    '		coemat_ec2[][][]
    '		minmat_ec2[]
    '		maxmat_ec2[]
    '		defoeq_ec2[]
    '		solrea_ec2[]
    '		rapeps_ec2
    '
    '
    '			FUNZIONI VARIE -
    '			++++++++++++++
    '
    '		ec2_rapportiepsilon
    '		Utl_ymaxfer_
    '		Utl_ymaxver_
    '		Utl_zmaxver_
    '		Utl_yminfer_
    '		Utl_yminver_
    '		Utl_zminver_
    '
    '
    '			FUNZIONI DI IMPOSTAZIONE E GESTIONE MATERIALI -
    '			+++++++++++++++++++++++++++++++++++++++++++
    '
    '		Utl_InserMaterElastico
    '		Ec2_parametriparabola
    '		Ec2_stampamateriali
    '		Ec2_stampadatabase
    '		Utl_InserMaterElastCompress
    '		
    '			FUNZIONI DI IMPOSTAZIONE GEOMETRIA SEZIONI -
    '			++++++++++++++++++++++++++++++++++++++++++
    '
    '		Ec2_aggiungivertice
    '		
    '			FUNZIONI OPERATIVE PER CALCOLO CAP.DUTT./RES. -
    '			+++++++++++++++++++++++++++++++++++++++++++
    '
    '		Ec2_ParametriMateriale
    '		Ec2_annulladeformazioni
    '		Ec2_calcolodeformazioni
    '		Ec2_CalcoloDefMsgErr
    '		Ec2_CalcoloDefIterazioni
    '		Ec2_EsistonoDefImpAree_
    '		Ec2_calcoloreazioni
    '		Ec2_sottozona
    '		Ec2_DeforMassime
    '
    '			FUNZIONI DI CALCOLO DI SUPPORTO GENERALE -
    '			++++++++++++++++++++++++++++++++++++++++
    '
    '		Ec2_epsela_
    '		Ec2_equilibrio_
    '		Ec2_EpselaFerro_
    '		Ec2_SigmaMateriale_()
    '		Ec2_SigmaMateriale_()
    '		Ec2_SigmaFerro_
    '		Ec2_ForzaFerro_
    '		Utl_TrattoDaSigma_()
    '		Utl_EpsilonDaSigma_()
    '		Ec2_TrattoMateriale_
    '
    ' FUNZIONI DI CALCOLO PER MATRICI DI RIGIDEZZA GENERICA - (su base direzioni principali Y,Z punto nodale comune)
    '
    '		Ec2_inerziepuntuali
    '		Ec2_inerziearea
    '		Ec2_inerzieferro()
    '		Ec2_inerzieforo()
    '		Ec2_inerzievaloriuguali
    '		Ec2_coefficientiKarea
    '		Ec2_coefficientiKferro()
    '		Ec2_coefficientiKbucoFerro()
    '		Ec2_coefficientiKForo()
    '		Ec2_coefficientiKappa
    '
    ' FUNZIONI DI CALCOLO PER DENSITA' DI ARMATURA
    '		Utl_SigmaVertice_
    '		Utl_SigmaMinMaxContorno
    '
    '	DIMENSIONI E ALLOCAZIONE DINAMICA - Dim MaxVertici, MaxFerri
    '	_____________________________________________________________________
    Public EC2001 AS INTEGER '(#) Numero massimo di vertici in ciascun contorno
    Public EC2002 AS INTEGER '(#) Numero massimo di vertici in ciascun contorno per appoggio array di appoggio
    Public EC2003 AS INTEGER '(#) Numero massimo di ferri
    Public EC2004 AS INTEGER '(#) Numero massimo di contorni
    Public EC2005 AS INTEGER '(#) Numero massimo di materiali
    Public EC2006 AS INTEGER '(#) Numero massimo di vertici in ciascuna curva materiale
    ' INSIEME DI DEFINIZIONI
    ' ______________ Sezioni in CLS

    Public jacobiana(3,3) AS DOUBLE
    
    
    ' 
    Public nrocon_ec2 AS INTEGER = 0 '(I) Numero di contorni [nrocon_ec2%]
    ' 
    Public nrover_ec2() AS INTEGER '(I) Numero di vertici in ciascun contorno [nrover_ec2%()]
    ' 
    Public punmaa_ec2() AS INTEGER '(I) Puntatore al materiale in ciascun contorno [punmaa_ec2%()]
    ' 
    Public defima_ec2(,) AS Double '(I) Deformazione impresse relative al baricentro del cls [defima_ec2#](puncon,3)
    '                                     (mux, muy, costante)
    ' 
    Public defela_ec2(,) AS Double '(O) Deformazione elastiche relative al baricentro del cls [defela_ec2#](puncon,3)
    '                                     (mux, muy, costante)
    ' 
    Public zsez_ec2(,) AS Double '(I) Coordinate spaziale Z su matrici [zsez_ec2](puncon,punver)
    ' 
    Public ysez_ec2(,) AS Double '(I) Coordinate spaziale Y su matrici [ysez_ec2](puncon,punver)
    ' 
    ' ______________ Sezioni Materiali
    Public nrofer_ec2 AS INTEGER = 0 '(I) Numero di ferri nella sezione [nrofer_ec2%]
    ' 
    Public zfer_ec2() AS Double '(I) Coordinate Z dei ferri [zfer_ec2#()]
    ' 
    Public yfer_ec2() AS Double '(I) Coordinate Y dei ferri [yfer_ec2#()]
    ' 
    Public afer_ec2() AS Double '(I) Area dei ferri [afer_ec2#()]
    ' 
    Public punmaf_ec2() AS INTEGER '(I) Puntatore al materiale per ciascun ferro [punmaf_ec2%()]
    ' 
    Public puncof_ec2() AS INTEGER '(I) Puntatore al contorno per ferro inglobato [puncof_ec2%()]
    ' 
    Public defimf_ec2() AS Double '(I) Deformazione impressa per ciascun ferro [defimf_ec2#()]
    ' 
    ' ______________ Sezioni Fori
    Public nrofor_ec2 AS INTEGER = 0 '(I) Numero di fori nella sezione cls [nrofor_ec2%]
    ' 
    Public zfor_ec2() AS Double '(I) Coordinate Z dei fori [zfor_ec2#()]
    ' 
    Public yfor_ec2() AS Double '(I) Coordinate Y dei fori [yfor_ec2#()]
    ' 
    Public afor_ec2() AS Double '(I) Area dei fori [afor_ec2#()]
    ' 
    Public puncfr_ec2() AS INTEGER '(I) Puntatore al contorno per ciascun foro [puncfr_ec2%()]
    ' 
    ' ______________ Dati per la risultante azioni normali N
    Public npnt_ec2 AS INTEGER = 0 '(I) Punto di applicazione di N
    '                             (0=baricentro sez.cls, 1=punto definito da utente, 3=origine assi utente)
    ' 
    Public zsn_ec2 AS DOUBLE '(I) Ascissa punto di app. N [zsn_ec2#] - modificata internamente
    ' 
    Public ysn_ec2 AS DOUBLE '(I) Ordinata punto di app. N [ysn_ec2#] - modificata internamente
    ' 
    ' ______________ Posizione baricentro area compressa del CLS
    Public zbcls_ec2 AS DOUBLE '(O) Ascissa del baric. area compressa [zbcls_ec2#]
    ' 
    Public ybcls_ec2 AS DOUBLE '(O) Ordinata del baric. area compressa [ybcls_ec2#]
    ' 
    ' ______________ controllo errori durante il calco. dell'eq.ne
    Public msgerr_ec2 AS INTEGER = 0 '(I) Messaggio di errore [msgerr_ec2%]('=0 no msg.,=1 msg.)
    ' 
    Public errore_ec2 AS INTEGER '(O) Tipo di errore durante ricerca eq. [errore_ec2%]
    '                             (=0,OK; =1,conv.non ragg.; =2,jacobiana sing.; =3,sist.divergente; =4,area nulla)
    ' 
    Public opzion_ec2 AS STRING = "" '(I) Tipo di opzione [opzioni_ec2$] ('s' cond.sig.; ' ' altro tipo di cond.)
    ' 
    Public solage_ec2(3) AS DOUBLE '(I) Soll. ref. iniziale per ric. eq. [solage_ec2#](1/3)
    ' 
    Public tolsol_ec2(3) AS DOUBLE '(I) Tolleranze sulle soll. ref. par. eq. [tolsol_ec2#](1/3)
    ' 
    Public tipoflex_ec2 AS INTEGER = 0 '(I) Tipo di pressoflessione considerata [tipoflex_ec2%]
    '                             (0=deviata, 1=retta)
    ' 
    ' ___ Dati relativi alla denominazione dei materiali
    ' 
    Public nromat_ec2 AS INTEGER = 0 '(I) Numero di materiali differenti [nromat_ec2%]
    ' 
    Public npumat_ec2() AS INTEGER '(I) Numero di punti per ciascun materiale [npumat_ec2%()]
    ' 
    Public desmat_ec2() AS STRING '(I) Descrizione dei vari materiali [desmat_ec2$()]
    ' 
    Public epsmat_ec2(,) AS Double '(I) Lim. infer. e superi. deformazione per ciascun mat. [epsmat_ec2#](mat:punmat,lim:0,n)
    '                                         tratto lineare
    ' 
    Public coemat_ec2(,,) AS Double '(I) Coeff. parab.ne matrici [coemat_ec2#](mat:punmat,tr.lin:punt,coeff:0,2)
    '                                                       coeff.par. eq. (S=a*eps^2+b*eps+c)
    ' 
    Public minmat_ec2() AS Double '(I) Deformazioni minime per ciascun materiale [minmat_ec2#](nrodef:n)
    ' 
    Public maxmat_ec2() AS Double '(I) Deformazioni massime per ciascun materiale [maxmat_ec2#](nrodef:n)
    ' ______________ Risultante e momenti delle sollecitazioni agenti
    Public defoeq_ec2(3) AS DOUBLE '(I,O) Deformazioni relative dell'eq.ne [defoeq_ec2#](muz+muy+lam:0:2
    ' 
    Public rapeps_ec2 AS DOUBLE '(O) Rapporto massimo tra deformazione e deformazione limite [rapeps_ec2#]
    ' 
    Public solrea_ec2(3) AS DOUBLE '(O) sollecitazione reale [solrea_ec2(1/3)]
    ' 
    '
    Public Sub New(Optional ByVal MaxVertici As Integer = 50, Optional ByVal MaxFerri As Integer = 100, Optional ByVal MaxContorni As Integer = 2, Optional ByVal MaxMateriali As Integer = 4, Optional ByVal MaxVertMater As Integer = 10)
        EC2001 = MaxVertici
        ' EC2002 bounds the sub-zone arrays in Ec2_calcoloreazioni. These hold contour vertices,
        ' edge crossing points and the closing copy of the first point. Each edge adds at most two
        ' points, its first vertex and a crossing or two crossings, so 2 * MaxVertici holds them.
        EC2002 = 2 * MaxVertici
        EC2003 = MaxFerri
        EC2004 = MaxContorni
        EC2005 = MaxMateriali
        EC2006 = MaxVertMater
        '
        REDIM nrover_ec2(EC2004)
        REDIM punmaa_ec2(EC2004)
        ' Second index 1..3 holds the three strain components, and index 0 stays unused, as in
        ' defela_ec2, defoeq_ec2, solage_ec2, tolsol_ec2 and solrea_ec2.
        REDIM defima_ec2(EC2004, 3)
        REDIM defela_ec2(EC2004, 3)
        ' Upper bound EC2001 leaves room for the closing vertex at index nrover_ec2.
        REDIM zsez_ec2(EC2004, EC2001)
        REDIM ysez_ec2(EC2004, EC2001)
        '
        REDIM zfer_ec2(EC2003)
        REDIM yfer_ec2(EC2003)
        REDIM afer_ec2(EC2003)
        REDIM punmaf_ec2(EC2003)
        REDIM puncof_ec2(EC2003)
        REDIM defimf_ec2(EC2003)
        '
        REDIM npumat_ec2(EC2005)
        REDIM desmat_ec2(EC2005)
        ' The extra column holds the +9999999 bound at index npumat, and coemat_ec2 needs segments
        ' 0..npumat, so npumat cannot exceed EC2006.
        REDIM epsmat_ec2(EC2005, EC2006)
        REDIM coemat_ec2(EC2005, EC2006, 2)
        REDIM minmat_ec2(EC2005)
        REDIM maxmat_ec2(EC2005)
    End Sub
    '
    '
    ' FUNZIONI DI VARIO GENERE
    ' ========================
    ' 
    Public Sub ec2_rapportiepsilon(Optional ByVal conini As Integer = 0, Optional ByVal confin As Integer = -1, Optional ByVal ferini As Integer = 0, Optional ByVal ferfin As Integer = -1)
        '
        Dim puncon, punver, pun As INTEGER
        Dim dce2, ec2def As Double
        '
        If confin < 0 Then confin = nrocon_ec2 - 1
        ' Negative end indexes mean up to the last contour or bar.
        If ferfin < 0 Then ferfin = nrofer_ec2 - 1
        '
        rapeps_ec2 = -1
        '
        For puncon = conini To confin
            ' Only the stored vertices 0..nrover-1 are checked; the closing copy is excluded.
            For punver = 0 To nrover_ec2(puncon) - 1
                dce2 = Ec2_epsela_(puncon, zsez_ec2(puncon, punver), ysez_ec2(puncon, punver))
                If dce2 < 0 Then
                    ' Both strain and limit are negative under compression, so the ratio is
                    ' positive. Example: -0.0021 against -0.0035 gives 0.6.
                    If minmat_ec2(punmaa_ec2(puncon)) <> 0 Then
                        dce2 = dce2 / minmat_ec2(punmaa_ec2(puncon))
                    Else
                        ' A zero limit makes the vertex contribute the current maximum, i.e. no
                        ' change.
                        dce2 = rapeps_ec2
                    End If
                Else
                    If maxmat_ec2(punmaa_ec2(puncon)) <> 0 Then
                        dce2 = dce2 / maxmat_ec2(punmaa_ec2(puncon))
                    Else
                        dce2 = rapeps_ec2
                    End If
                End If
                ' Starts from -1, so any checked point at or beyond its limit gives a value of 1
                ' or more.
                rapeps_ec2 = Math.Max(rapeps_ec2, dce2)
            Next
        Next
        '
        For pun = ferini To ferfin
            ec2def = Ec2_EpselaFerro_(pun)
            ' Bars use the curve limits of their own material.
            If ec2def < 0 Then ' COMPRESSIONE
                ec2def = ec2def / minmat_ec2(punmaf_ec2(pun))
            Else
                ec2def = ec2def / maxmat_ec2(punmaf_ec2(pun))
            End If
            rapeps_ec2 = Math.Max(rapeps_ec2, ec2def)
        Next pun
    End Sub
    '
    Public Sub Ec2_stampamateriali(ByVal nomfil As String, ByVal nrodiv As INTEGER, ByVal ritorno As INTEGER, Optional ByVal cifre As INTEGER = 6, Optional ByVal punti As INTEGER = 1)
        'XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        'X                                                                                            X
        'X   Stampa le costanti del modello ed i punti calcolati per il diagramma deform.-sollec.     X
        'X   ---------------------------------------------------------------------                    X
        'X                                                                                            X
        'XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        'Cnomfil()  - nome file di out
        'Cnrodiv    - numero di divisioni per calcolo punti
        'Cpunti     - gestione punti
        '             0 - non gestiti punti
        '             1 - gestione punti
        '
        Dim x, passo As Double
        Dim xmax As DOUBLE
        Dim par1(500) As Double
        '
        Dim nummat, pun, fer, fer1 As Integer
        Dim riga As String
        Dim file As System.IO.StreamWriter
        '
        ritorno = 1
        ' False overwrites any existing file.
        file = My.Computer.FileSystem.OpenTextFileWriter(nomfil, False)
        '
        file.WriteLine("Elenco materiali -" & Date.Now)
        file.WriteLine("")
        file.WriteLine("Equazione       : S = a*eps^2 + b*eps + c")
        file.WriteLine("Numero materiali:" & Str(nromat_ec2))
        '
        For nummat = 0 To nromat_ec2 - 1
            file.WriteLine("")
            file.WriteLine("Materiale   : " & Str(nummat) & " ----------------------------------------------------------------------------------")
            file.WriteLine("Descrizione : " & desmat_ec2(nummat))
            file.WriteLine("Numero punti: " & npumat_ec2(nummat))
            file.WriteLine("Limiti      : " & Str(minmat_ec2(nummat)) & " -" & Str(maxmat_ec2(nummat)))
            file.WriteLine("Punto              |  eps              |  a                |  b                |  c                |")
            For pun = 0 To npumat_ec2(nummat) - 1
                riga = StringaLungFissa_(pun, 19) & "|"
                riga = riga & StringaLungFissa_(epsmat_ec2(nummat, pun), 19) & "|"
                For fer = 0 To 2
                    riga = riga & StringaLungFissa_(coemat_ec2(nummat, pun, fer), 19) & "|"
                Next fer
                file.WriteLine(riga)
            Next pun
        Next nummat
        '
        If punti = 1 And nrodiv > 5 Then ' stampa in diagramma sigma-eps
            ' The diagram is written only when punti = 1 and nrodiv exceeds 5.
            For nummat = 0 To nromat_ec2 - 1
                file.WriteLine("")
                riga = "Materiale   :" & Str(nummat) & " - " & desmat_ec2(nummat) & " --------------------"
                file.WriteLine(riga)
                file.WriteLine("Epsilon            |  sigma            |")
                If npumat_ec2(nummat) >= 1 Then
                    ' The plot range extends 10% of the breakpoint span beyond each end. Example:
                    ' breakpoints -0.0035 and 0.01 give -0.00485 to 0.01135.
                    x = epsmat_ec2(nummat, 0) - (epsmat_ec2(nummat, npumat_ec2(nummat) - 1) - epsmat_ec2(nummat, 0)) * 0.1
                    xmax = epsmat_ec2(nummat, npumat_ec2(nummat) - 1) + (epsmat_ec2(nummat, npumat_ec2(nummat) - 1) - epsmat_ec2(nummat, 0)) * 0.1
                    passo = (xmax - x) / (nrodiv - 1)
                    '           mettiamo a punto con punto coincidente
                    fer = nrodiv + 1
                    ' nrodiv + 1 grid points, the last one step past the range end. Breakpoints
                    ' are then appended, so par1 must hold nrodiv + 1 + npumat values (upper bound
                    ' 500).
                    For pun = 0 To fer - 1
                        par1(pun) = x + passo * pun
                    Next pun
                    For pun = 0 To npumat_ec2(nummat) - 1
                        fer = fer + 1
                        par1(fer - 1) = epsmat_ec2(nummat, pun)
                    Next pun
                    ' Sorting puts breakpoints among the grid points so each appears as its own
                    ' row.
                    For pun = 0 To fer - 2
                        For fer1 = pun + 1 To fer - 1
                            If par1(pun) > par1(fer1) Then scambio_double(par1(pun), par1(fer1))
                        Next fer1
                    Next pun
                    '
                    fer1 = 0
                    For pun = 0 To fer - 1
                        ' Stress is evaluated at the strain rounded to 6 decimals, the same value
                        ' that is printed.
                        x = Math.Round(par1(pun), 6)
                        riga = StringaLungFissa_(x, 19) & "|"
                        riga = riga & StringaLungFissa_(Ec2_SigmaMateriale_(x, nummat), 19) & "|"
                        ' Compared unrounded against the exact copies stored in par1. fer1 walks
                        ' the breakpoints in order because par1 is sorted.
                        If par1(pun) = epsmat_ec2(nummat, fer1) Then
                            riga = riga & "----------  " & Str(epsmat_ec2(nummat, fer1))
                            fer1 = fer1 + 1
                        End If
                        file.WriteLine(riga)
                    Next pun
                Else
                    file.WriteLine("")
                End If
            Next nummat
        End If
        file.Close()
    End Sub
    '
    Public Sub Ec2_stampadatabase(ByVal nomfil As String, ByVal ritorno As INTEGER)
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                             X
        ' X   Stampa il database utilizzabile per il postprocessore                                     X
        ' X   --------------------------------------------------                                         X
        ' X                                                                                             X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' |                                             IN/OUT | NOMENCLATURA MODULO
        ' | ----------------------------------------------------| -------------------
        ' | VARIABILI GENERALI RICHIESTE
        ' | ----------------------------
        ' |                                                  In | [nomfil$]
        ' |                                                 Out | [ritorno%]
        ' |   ritorno%       = 1 - stampa terminata con successo
        ' |                    0 - errori durante la stampa
        ' |
        ' | ----------------------------------------------------| -------------------
        ' | VARIABILI SPECIFICHE
        '
        Dim a, b As Integer
        Dim riga As String
        Dim file As System.IO.StreamWriter
        '
        ritorno = 1
        file = My.Computer.FileSystem.OpenTextFileWriter(nomfil, False)
        '
        file.WriteLine("PfdEc2 - Database -" & Date.Now)
        file.WriteLine("")
        file.WriteLine("Numero contorni [nrocon_ec2%](I): " & nrocon_ec2)
        For a = 0 To nrocon_ec2 - 1
            file.WriteLine(" ------------------------------- Contorno" & Str(a))
            file.WriteLine("Puntatatore al materiale [punmaa_ec2](I) : " & punmaa_ec2(a))
            ' Components 1..3 are muz, muy and lambda; index 0 is not used.
            file.WriteLine("Def.impr. (muz,muy,lam)  [defima_ec2#](I): " & Str(defima_ec2(a, 1)) & Str(defima_ec2(a, 2)) & Str(defima_ec2(a, 3)))
            file.WriteLine("Def.elas. (muz,muy,lam)  [defela_ec2#](O): " & Str(defela_ec2(a, 1)) & Str(defela_ec2(a, 2)) & Str(defela_ec2(a, 3)))
            file.WriteLine("Numero vertici           (I): " & nrover_ec2(a))
            file.WriteLine("(cont,vert)        |  Z   [zsez_ec2#]  |  Y   [ysez_ec2#]  |")
            For b = 0 To nrover_ec2(a) - 1
                riga = StringaLungFissa_(a & "-" & b, 19) & "|"
                riga = riga & StringaLungFissa_(zsez_ec2(a, b), 19) & "|"
                riga = riga & StringaLungFissa_(ysez_ec2(a, b), 19) & "|"
                file.WriteLine(riga)
            Next b
        Next a
        file.WriteLine(" ------------------------------- Numero ferri (I): " & nrofer_ec2)
        file.WriteLine("ferro              |  Z    [zfer_ec2#] |  Y   [yfer_ec2#]  |  Af   [afer_ec2#] |  punmaf_ec2%      |  defimf_ec2#      |")
        For a = 0 To nrofer_ec2 - 1
            riga = StringaLungFissa_(a, 19) & "|"
            riga = riga & StringaLungFissa_(zfer_ec2(a), 19) & "|"
            riga = riga & StringaLungFissa_(yfer_ec2(a), 19) & "|"
            riga = riga & StringaLungFissa_(afer_ec2(a), 19) & "|"
            riga = riga & StringaLungFissa_(punmaf_ec2(a), 19) & "|"
            riga = riga & StringaLungFissa_(defimf_ec2(a), 19) & "|"
            file.WriteLine(riga)
        Next a
        file.WriteLine(" ------------------------------- ")
        file.WriteLine("Punto di applicazione di N (I): " & Str(npnt_ec2) & "           (=1 --> N in zsn, ysn ; =0 --> baricentro CLS; 3 --> origine assi utente)")
        file.WriteLine("  [zsn_ec2#-ysn_ec2#]      (I): " & Str(zsn_ec2) & " -" & Str(ysn_ec2))
        file.WriteLine("  [zbcls_ec2#-ybcls_ec2#]  (O): " & Str(zbcls_ec2) & " -" & Str(ybcls_ec2))
        file.WriteLine("  [errore_ec2%]            (O): " & Str(errore_ec2) & "         (0=OK; 1=conv.non ragg.; 2=jacobiana sing.; 3=sist.divergente; 4=Area CLS nulla; 99=non identificato)")
        file.WriteLine("  [tipoflex_ec2%]          (I): " & Str(tipoflex_ec2) & "         (=0 --> Pressoflessione deviata; =1 --> Pressoflessione retta)")
        file.WriteLine("                   |  Mz               |  My               |  N                |")
        ' | solage_ec2#[]  (I) |
        riga = "[solage_ec2#]  (I) |"
        For a = 1 To 3
            riga = riga & StringaLungFissa_(solage_ec2(a), 19) & "|"
        Next
        file.WriteLine(riga)
        ' | tolsol_ec2#[]  (I) |
        riga = "[tolsol_ec2#]  (I) |"
        For a = 1 To 3
            riga = riga & StringaLungFissa_(tolsol_ec2(a), 19) & "|"
        Next
        file.WriteLine(riga)
        ' | defoeq_ec2#[] (I/O) |
        riga = "[defoeq_ec2#](I/O) |"
        For a = 1 To 3
            riga = riga & StringaLungFissa_(defoeq_ec2(a), 19) & "|"
        Next
        file.WriteLine(riga)
        ' | solrea_ec2#[]  (O) |
        riga = "[solrea_ec2#]  (O) |"
        For a = 1 To 3
            riga = riga & StringaLungFissa_(solrea_ec2(a), 19) & "|"
        Next
        file.WriteLine(riga)
        '
        file.Close()
        Exit Sub
    End Sub
    '
    Public Function Utl_ymaxfer_() As Double
        '
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                              X
        ' X   Richiama il ferro piu' distante verso l'alto                                              X
        ' X   -----------------------------------------                                                  X
        ' X                                                                                              X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        Dim a As INTEGER
        Dim ymax As DOUBLE
        '
        '   Prealloca il primo ferro come distante verso l'alto
        ymax = yfer_ec2(0)
        ' With nrofer_ec2 = 0 the loop is skipped and yfer_ec2(0) is returned as stored.
        For a = 1 To (nrofer_ec2 - 1)
            If ymax < yfer_ec2(a) Then
                ymax = yfer_ec2(a)
            End If
        Next
        Utl_ymaxfer_ = ymax
    End Function
    '
    Public Function Utl_ymaxver_(Optional ByVal puncon As INTEGER = -1, Optional ByRef pconmax As INTEGER = 0, Optional ByRef pvermax As INTEGER = 0) As Double
        '
        Utl_ymaxver_ = Utl_MaxoMinCoorVert_(puncon, ysez_ec2, 1, pconmax, pvermax)
        Exit Function
    End Function
    '
    Public Function Utl_yminver_(Optional ByVal puncon As INTEGER = -1, Optional ByRef pconmax As INTEGER = 0, Optional ByRef pvermax As INTEGER = 0) As Double
        '
        Utl_yminver_ = Utl_MaxoMinCoorVert_(puncon, ysez_ec2, -1, pconmax, pvermax)
        Exit Function
    End Function
    '
    Public Function Utl_zmaxver_(Optional ByVal puncon As INTEGER = -1, Optional ByRef pconmax As INTEGER = 0, Optional ByRef pvermax As INTEGER = 0) As Double
        '
        Utl_zmaxver_ = Utl_MaxoMinCoorVert_(puncon, zsez_ec2, 1, pconmax, pvermax)
        Exit Function
    End Function
    '
    Public Function Utl_zminver_(Optional ByVal puncon As INTEGER = -1, Optional ByRef pconmax As INTEGER = 0, Optional ByRef pvermax As INTEGER = 0) As Double
        '
        Utl_zminver_ = Utl_MaxoMinCoorVert_(puncon, zsez_ec2, -1, pconmax, pvermax)
        Exit Function
    End Function
    '
    Private Function Utl_MaxoMinCoorVert_(ByVal puncon As INTEGER, ByVal coordinata(,) As Double, ByVal segno As INTEGER, ByRef pcon As INTEGER, ByRef pver As INTEGER) As Double
        ' Richiama la coordinata di vertice massima (segno=1) o minima (segno=-1)
        Dim con, ver, puncon1, puncon2 As INTEGER
        Dim coormax As DOUBLE
        '
        If puncon = -1 Then
            puncon1 = 0
            puncon2 = nrocon_ec2 - 1
        Else
            puncon1 = puncon
            puncon2 = puncon
        End If
        ' Starts from vertex 0 of the first contour checked. The strict comparison keeps the
        ' earliest vertex on ties.
        coormax = coordinata(puncon1, 0)
        pcon = puncon1
        pver = 0
        For con = puncon1 To puncon2
            For ver = 0 To nrover_ec2(con) - 1
                ' Multiplying by segno makes the same test find a maximum (1) or a minimum (-1).
                ' Example: for 3 against 5 with segno -1, -3 < -5 is false, so 3 stays.
                If coormax * segno < coordinata(con, ver) * segno Then
                    coormax = coordinata(con, ver)
                    pcon = con
                    pver = ver
                End If
            Next
        Next
        Utl_MaxoMinCoorVert_ = coormax
        Exit Function
    End Function
    '
    Public Function Utl_yminfer_() As Double
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                              X
        ' X   Richiama il ferro piu' distante verso il basso                                            X
        ' X   -----------------------------------------                                                  X
        ' X                                                                                              X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        Dim a As INTEGER
        Dim ymin As DOUBLE
        '
        '   Prealloca il primo ferro come distante verso il basso
        ymin = yfer_ec2(0)
        ' With nrofer_ec2 = 0 the loop is skipped and yfer_ec2(0) is returned as stored.
        For a = 1 To (nrofer_ec2 - 1)
            If ymin > yfer_ec2(a) Then
                ymin = yfer_ec2(a)
            End If
        Next
        Utl_yminfer_ = ymin
    End Function
    '
    Public Sub Ec2_aggiungivertice(ByRef z1 As Double, ByRef y1 As Double, ByRef nv As INTEGER, ByVal zv() As Double, ByVal yv() As Double)
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   Aggiunge un punto in coda alle matrici zv,yv                                                     X
        ' X   --------------------------------------------------------------------------------                 X
        ' X   Il punto viene aggiunto solo se non coincide con quello precedente gia' esistente.               X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        ' 	    ---- Dichiarazioni tipi ----
        'Cz1,y1    - coordinate Z,Y del punto da aggiungere come vertice
        'Cnv       - numero di elementi in vertici (zv...)
        'Czv       - vettore coord. Z dei vertici
        'Cyv       - vettore coord. Y dei vertici
        Dim gg As INTEGER
        '
        gg = 1
        If nv > 0 Then
            ' A point within NULLO of the previous one in both coordinates is not added, so a
            ' vertex and a crossing at the same place count once. Only the previous point is
            ' checked.
            If Math.Abs(z1 - zv(nv - 1)) < NULLO And Math.Abs(y1 - yv(nv - 1)) < NULLO Then gg = 0
        End If
        If gg = 1 Then
            nv = nv + 1
            zv(nv - 1) = z1
            yv(nv - 1) = y1
        End If
    End Sub
    '
    Public Sub Ec2_annulladeformazioni()
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                 X
        ' X   Annulla le deformazioni                                                                       X
        ' X   -----------------------                                                                       X
        ' X                                                                                                 X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        defoeq_ec2(1) = 0
        defoeq_ec2(2) = 0
        defoeq_ec2(3) = 0
    End Sub
    '
    Public Sub Ec2_calcolodeformazioni(Optional ByVal annulladef As INTEGER = 1)
        '
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                      X
        ' X   Calcola le deformazioni relative e la direz.della pressoflessione                                 X
        ' X   -----------------------------------------------------------------                                 X
        ' X                                                                                                      X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        Dim sol0(), DMolIma As Double
        Dim solrifrif() As Double
        Dim irete, flessinulli As INTEGER
        Dim eseguia As INTEGER
        '
        REDIM sol0(3)
        REDIM solrifrif(3)
        '
        If annulladef = 1 Then Call Ec2_annulladeformazioni()
        ' Keeps the starting strains (zero when annulladef = 1) so the ramp below can restart from
        ' them.
        Call Matrice_copiavettore_double(defoeq_ec2, solrifrif)
        Do
            ' errore_ec2 is reset on every pass. All three tolerances must be at least NULLO,
            ' because convergence compares absolute differences; otherwise errore 99 is set and a
            ' message is shown whatever msgerr_ec2 says.
            errore_ec2 = 0
            ' CONTROLLO TOLLERANZE
            If tolsol_ec2(1) < NULLO Or tolsol_ec2(2) < NULLO Or tolsol_ec2(3) < NULLO Then
                Call MsgBox("Errore grave sulle tolleranze in Ec2_calcolodeformazioni!", MsgBoxStyle.Critical)
                errore_ec2 = 99
                Exit Sub
            End If
            '
            irete = Ec2_EsistonoDefImpAree_()

            ' Runs with MolIma 0 and GestisciNpnt 0 to get the centroid and the reactions and
            ' Jacobian that the first Newton step uses. Zero area sets flessinulli to 0 and leaves
            ' with errore 4 without retry.
            Ec2_calcoloreazioni(flessinulli, 0, 0)
            '
            If flessinulli = 0 Then Exit Sub
            ' assegnazione sollecitazioni esterne
            If npnt_ec2 = 1 Then ' N in un punto fornito da utente
                ' Moves the target moments to the axes origin so N acts at the chosen point.
                ' Example: Mz = 100, N = -500, ysn = 0.2 gives sol0(1) = 200. The Newton loop then
                ' compares against reactions computed with GestisciNpnt 0.
                sol0(1) = solage_ec2(1) - solage_ec2(3) * ysn_ec2
                sol0(2) = solage_ec2(2) - solage_ec2(3) * zsn_ec2
            ElseIf npnt_ec2 = 0 Then ' N nel baricentro
                sol0(1) = solage_ec2(1) - solage_ec2(3) * ybcls_ec2
                sol0(2) = solage_ec2(2) - solage_ec2(3) * zbcls_ec2
            ElseIf npnt_ec2 = 3 Then ' N nell'origine degli assi utente: momenti non spostati
                sol0(1) = solage_ec2(1)
                sol0(2) = solage_ec2(2)
            End If
            sol0(3) = solage_ec2(3)
            ' Uniaxial bending: no moment about the second axis is sought.
            If tipoflex_ec2 = 1 Then sol0(2) = 0

            ' With no imposed area strains MolIma has no effect, so a single full run is enough.
            If irete = 0 Then
                Call Ec2_CalcoloDefIterazioni(sol0, 1)
                If errore_ec2 <> 0 Then

                End If
            Else

                Call Ec2_CalcoloDefIterazioni(sol0, 1)
                If errore_ec2 <> 0 Then
                    ' The ramp restarts from the saved starting strains, not from the strains of
                    ' the failed run.
                    Call Matrice_copiavettore_double(solrifrif, defoeq_ec2)
                    ' Ramps the imposed area strains through MolIma 0, 0.1, ..., 1.0, each run
                    ' starting from the previous solution. The first failing step stops the ramp
                    ' with its errore_ec2.
                    For eseguia = 0 To 10
                        DMolIma = eseguia * 0.1
                        Call Ec2_CalcoloDefIterazioni(sol0, DMolIma)
                        If errore_ec2 <> 0 Then Exit For
                    Next eseguia
                End If

            End If

            If errore_ec2 = 0 Then
                Exit Sub

            Else

                ' annulladef = 2 allows one retry from zero strains. Any other value ends after
                ' the first failure.
                If annulladef = 2 Then
                    annulladef = 1
                    Call Ec2_annulladeformazioni()
                Else
                    Exit Do
                End If

            End If
        Loop

        ' Reached only after failure. Only codes 1, 2 and 3 produce a message.
        If msgerr_ec2 = 1 Then Call Ec2_CalcoloDefMsgErr()
    End Sub
    '
    Public Sub Ec2_CalcoloDefMsgErr()
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                  X
        ' X   Ritorna un messaggio di errore durante il calcolo delle deformazioni equilibranti             X
        ' X   ------------------------------------------------------------------------------------------     X
        ' X                                                                                                  X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        If errore_ec2 = 3 Then ' divergente
            MsgBox("Sistema divergente!", MsgBoxStyle.Exclamation, "EC2 CALCOLO DEFORMAZIONI")
        ElseIf errore_ec2 = 2 Then ' jacobiana singolare
            MsgBox("Jacobiana singolare!", MsgBoxStyle.Exclamation, "EC2 CALCOLO DEFORMAZIONI")
        ElseIf errore_ec2 = 1 Then
            MsgBox("Convergenza non raggiunta!", MsgBoxStyle.Exclamation, "EC2 CALCOLO DEFORMAZIONI")
        End If
    End Sub
    '
    Public Sub Ec2_CalcoloDefIterazioni(ByVal solageori() As Double, ByVal MolIma As Double)
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                      X
        ' X   Calcola iterativamente le deformazioni relative                                                   X
        ' X   -----------------------------------------------                                                   X
        ' X                                                                                                      X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        ' 	    ---- Dichiarazioni variabili ----
        'Citera   - numero di iterazione
        Dim citera, indice As INTEGER
        Dim errassol() As Double
        Dim compar() As Double
        Dim jacinv(3, 3) As Double
        REDIM errassol(3)
        REDIM compar(3)
        '
        errore_ec2 = 0
        ' The first pass uses jacobiana and solrea_ec2 left by the last Ec2_calcoloreazioni call.
        ' Each later pass checks convergence before taking a step.
        For citera = 0 To MAXITERAZIONI_EC2 - 1
            ' controllo convergenza (non obbligatoria)
            If citera > 0 Then
                For indice = 1 To 3
                    If Math.Abs(solageori(indice) - solrea_ec2(indice)) > tolsol_ec2(indice) Then
                        ' Marks an unmet tolerance. When all three are met, the loop leaves indice at
                        ' 4, which the next test reads as converged.
                        indice = -1
                        Exit For
                    End If
                Next indice

                If indice > -1 Then
                    Exit For
                End If
            End If

            '
            '		controllo deformazioni elevate
            If defoeq_ec2(1) > 99999999 Or defoeq_ec2(2) > 99999999 Or defoeq_ec2(3) > 99999999 Then '
                ' Any strain component above 99999999 stops the run as divergent.
                errore_ec2 = 3 '       ' divergenza
                Exit Sub
            End If

            ' La invertiamo
            '
            If Matrice_inversa3_(jacobiana, jacinv, 1) = 0 Then
                ' A zero return from the inversion is treated as a singular Jacobian.
                errore_ec2 = 2 '       ' jacobiana singolare
                Exit Sub
            End If
            ' differenza delle sollecitazioni
            errassol(1) = -(solrea_ec2(1) - solageori(1))
            errassol(2) = -(solrea_ec2(2) - solageori(2))
            errassol(3) = solrea_ec2(3) - solageori(3)
            '
            ' Applichiamo i Newton
            Call Matrice_matricepervettore(jacinv, errassol, compar, 0)
            ' Newton update: defoeq_ec2 moves by the inverse Jacobian times the residual. The
            ' reactions are then rebuilt at the same MolIma with GestisciNpnt 0.
            Call sottrazione_vettori_spazio(defoeq_ec2, compar, defoeq_ec2, 1)
            ' nuove reazioni Ec/Local
            Call Ec2_calcoloreazioni(0, MolIma, 0)
            '
        Next citera
        ' Only a loop that ran out of passes is reported as no convergence (errore 1).
        If citera >= MAXITERAZIONI_EC2 Then
            errore_ec2 = 1
            Exit Sub
        End If
    End Sub
    ' 
    ' _________________ Calcolo deformazioni equilibrate
    Public Function Ec2_EsistonoDefImpAree_() As INTEGER
        Dim puncon, indice, esiste As Integer
        ' The jump leaves both loops at the first component above EC2_NulloEpsilon.
        esiste = 0
        For puncon = 0 To nrocon_ec2 - 1
            For indice = 1 To 3
                ' Only area imposed strains count; bar imposed strains (defimf_ec2) do not.
                If Math.Abs(defima_ec2(puncon, indice)) > EC2_NulloEpsilon Then
                    esiste = 1
                    GoTo ES1 'appena trovata una seppur minima defimp di area allora esce
                End If
            Next indice
        Next puncon
ES1:
        Ec2_EsistonoDefImpAree_ = esiste
    End Function
    '
    ' Calcolo delle reazioni per le deformazioni dell'equilibrio corrente---------|-------------------
    Public Sub Ec2_calcoloreazioni(ByRef ritorno As INTEGER, Optional ByVal MolIma As Double = 1, Optional ByVal GestisciNpnt As Integer = 1)
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                        X
        ' X   Calcola le reazioni per le deformazioni dell'equilibrio corrente                                     X
        ' X   --------------------------------------------------------------------                                 X
        ' X                                                                                                        X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' 	    ---- Dichiarazioni variabili ----
        'Cdlam1      - Delta lambda per contorni
        'Cdmuz3      - Delta muz per contorni
        'Cdmuy3      - Delta muy per contorni
        Dim puncon, indice, puncof, contrigi As Integer
        Dim x1, x2 As Double
        Dim delbarz, delbary, areasoma As Double
        Dim pun(), appount() As Double
        Dim puntra As Integer
        Dim kappa(,), decimo(,) As Double
        Dim dlam1, dmuy3, dmuz3 As Double
        Dim nv, ii, jj, kk As Integer
        REDIM kappa(6, 3)
        REDIM decimo(3, 6)
        REDIM pun(EC2002)
        REDIM appount(EC2002)
        '
        ritorno = 1
        errore_ec2 = 0
        '
        ' inizializzazioni matrice rigidezza e reazioni
        Call Matrice_azzeramatrice_double(jacobiana, -1, -1, 1)
        areasoma = 0
        delbary = 0
        delbarz = 0
        solrea_ec2(1) = 0
        solrea_ec2(2) = 0
        solrea_ec2(3) = 0
        ' Uniaxial case: the second curvature is forced to zero before elastic strains are formed.
        If tipoflex_ec2 = 1 Then ' PF normale
            defoeq_ec2(2) = 0
        End If
        ' _-------------------------------CONTORNI--------------------------------Determinazione deformazioni elastiche
        For puncon = 0 To nrocon_ec2 - 1
            ' Imposed area strains are scaled by MolIma; 1 applies them in full, 0 ignores them.
            For indice = 1 To 3
                defela_ec2(puncon, indice) = defoeq_ec2(indice) - defima_ec2(puncon, indice) * MolIma
            Next indice
        Next puncon
        '
        For puncon = 0 To nrocon_ec2 - 1
            x1 = -9999999
            ' Writes 9999999 one past the last breakpoint so that segment npumat runs from the
            ' last breakpoint to +9999999. Segment 0 starts from x1 = -9999999, so puntra
            ' 0..npumat covers every strain. This changes shared material data on every call.
            epsmat_ec2(punmaa_ec2(puncon), npumat_ec2(punmaa_ec2(puncon))) = 9999999
            For puntra = 0 To npumat_ec2(punmaa_ec2(puncon))
                x2 = epsmat_ec2(punmaa_ec2(puncon), puntra)
                ' A zero-width segment (repeated breakpoint) holds no area and is skipped.
                If x1 = x2 Then
                    contrigi = 0
                Else
                    ' With both curvatures zero every point has strain lambda, so the sub-zone is
                    ' the whole contour or nothing. Because Ec2_sottozona takes bounds
                    ' inclusively, a lambda sitting exactly on a breakpoint would put the whole
                    ' area in two segments. So a non-negative breakpoint is kept only with the
                    ' segment below it, and a negative one only with the segment above it, the
                    ' same tie rule as Ec2_TrattoMateriale_.
                    If defela_ec2(puncon, 1) = 0 And defela_ec2(puncon, 2) = 0 Then
                        If x1 = defela_ec2(puncon, 3) And x1 >= 0 Then
                            contrigi = 0
                        ElseIf x2 = defela_ec2(puncon, 3) And x2 < 0 Then
                            contrigi = 0
                        Else
                            contrigi = 1
                        End If
                    Else
                        contrigi = 1
                    End If
                End If
                If contrigi = 1 Then 'se il contorno ed il tratto non sono di area nulla
                    Call Ec2_sottozona(puncon, x1, x2, nv, pun, appount)
                    ' Fewer than two points enclose no area.
                    If nv > 1 Then
                        Call Matrice_azzeramatrice_double(decimo, -1, -1, 1)
                        ' Edge jj runs from point jj to jj+1, ending on the closing copy that
                        ' Ec2_sottozona stores at index nv.
                        For jj = 0 To nv - 1 'ciclo area
                            kk = jj + 1
                            Call Ec2_inerziearea(pun(jj), appount(jj), pun(kk), appount(kk), decimo)
                        Next jj
                        ' areasoma adds the sub-zones of every segment, tension ones included, so
                        ' it covers the whole contour area whatever the stresses.
                        areasoma = areasoma + decimo(3, 6)
                        delbary = delbary + decimo(1, 6)
                        delbarz = delbarz + decimo(2, 6)
                        ' Uniaxial case: drops the z*y^2, z^3, z*y and z terms before
                        ' Ec2_inerzievaloriuguali copies them into the other rows. Zeroing after
                        ' the copy would leave the copies in place. The centroid sums above
                        ' already used the unzeroed values.
                        If tipoflex_ec2 = 1 Then ' PF normale
                            decimo(1, 3) = 0
                            decimo(2, 2) = 0
                            decimo(2, 4) = 0
                            decimo(2, 6) = 0
                        End If
                        Call Ec2_inerzievaloriuguali(decimo)
                        Call Ec2_coefficientiKarea(puncon, puntra, kappa)
                        ' Row r of decimo times column 0 of kappa integrates the stress over this
                        ' sub-zone. Row 1 gives the integral of sigma*y dA, row 2 the integral of
                        ' sigma*z dA, row 3 the integral of sigma dA. The row layout set by
                        ' Ec2_inerzievaloriuguali and the kappa row order must stay matched.
                        dlam1 = Matrice_rigapercolonna_(decimo, kappa, 1, 0, 0)
                        dmuy3 = Matrice_rigapercolonna_(decimo, kappa, 2, 0, 0)
                        dmuz3 = Matrice_rigapercolonna_(decimo, kappa, 3, 0, 0)
                        ' Components 1 and 2 take the negated moment integrals and component 3
                        ' takes the force integral. The residual in Ec2_CalcoloDefIterazioni flips
                        ' the same two components to stay consistent with jacobiana.
                        solrea_ec2(1) = solrea_ec2(1) - dlam1
                        solrea_ec2(2) = solrea_ec2(2) - dmuy3
                        solrea_ec2(3) = solrea_ec2(3) + dmuz3
                        For ii = 1 To 3
                            For jj = 1 To 3
                                ' Columns 1..3 of kappa hold d(sigma)/d(component 1..3), so
                                ' jacobiana(ii,jj) is the derivative of the ii-th integral with
                                ' respect to defoeq_ec2(jj). defela_ec2 differs from defoeq_ec2
                                ' only by a constant, so the derivative is the same for both.
                                jacobiana(ii, jj) = jacobiana(ii, jj) + Matrice_rigapercolonna_(decimo, kappa, ii, jj, 0)
                            Next jj
                        Next ii
                    End If
                End If

                x1 = x2
            Next puntra
        Next puncon

        ' Requires the contour orientation that makes decimo(3,6) positive (see Ec2_inerziearea).
        ' Otherwise a non-empty section ends up in the zero-area branch.
        If areasoma > NULLO Then
            zbcls_ec2 = delbarz / areasoma
            ybcls_ec2 = delbary / areasoma
        ElseIf nrocon_ec2 > 0 Or GestisciNpnt = 1 And npnt_ec2 = 0 Then
            If msgerr_ec2 = 1 Then Call MsgBox("Errore! Area nulla.", MsgBoxStyle.Critical, "EC2 CALCOLO REAZIONI")
            errore_ec2 = 4
            ritorno = 0
        Else
            ' Sections made only of bars get the origin as centroid, so the N shift below stays
            ' defined.
            zbcls_ec2 = 0
            ybcls_ec2 = 0
        End If
        '
        '______________________________________________________________________
        For puncon = 0 To nrofer_ec2 - 1 '     per FERRI
            Call Matrice_azzeramatrice_double(decimo, -1, -1, 1)
            Call Ec2_inerzieferro(puncon, decimo)
            If tipoflex_ec2 = 1 Then ' PF normale
                decimo(1, 3) = 0
                decimo(2, 2) = 0
                decimo(2, 4) = 0
                decimo(2, 6) = 0
            End If
            Call Ec2_inerzievaloriuguali(decimo)
            Call Ec2_coefficientiKferro(puncon, kappa)
            dlam1 = Matrice_rigapercolonna_(decimo, kappa, 1, 0, 1)
            dmuy3 = Matrice_rigapercolonna_(decimo, kappa, 2, 0, 1)
            dmuz3 = Matrice_rigapercolonna_(decimo, kappa, 3, 0, 1)
            solrea_ec2(1) = solrea_ec2(1) - dlam1
            solrea_ec2(2) = solrea_ec2(2) - dmuy3
            solrea_ec2(3) = solrea_ec2(3) + dmuz3
            For ii = 1 To 3
                For jj = 1 To 3
                    jacobiana(ii, jj) = jacobiana(ii, jj) + Matrice_rigapercolonna_(decimo, kappa, ii, jj, 1)
                Next jj
            Next ii
            ' A bar lying inside a contour also subtracts the concrete stress at its position
            ' times its area, using that contour's curve.
            If puncof_ec2(puncon) >= 0 Then ' ferro incluso come bucatura
                Call Ec2_coefficientiKbucoFerro(puncon, kappa)
                dlam1 = Matrice_rigapercolonna_(decimo, kappa, 1, 0, 1)
                dmuy3 = Matrice_rigapercolonna_(decimo, kappa, 2, 0, 1)
                dmuz3 = Matrice_rigapercolonna_(decimo, kappa, 3, 0, 1)
                solrea_ec2(1) = solrea_ec2(1) - dlam1
                solrea_ec2(2) = solrea_ec2(2) - dmuy3
                solrea_ec2(3) = solrea_ec2(3) + dmuz3
                For ii = 1 To 3
                    For jj = 1 To 3
                        jacobiana(ii, jj) = jacobiana(ii, jj) + Matrice_rigapercolonna_(decimo, kappa, ii, jj, 1)
                    Next jj
                Next ii
            End If
        Next puncon
        ' _-----------------------------------------------------------------FERRI
        '______________________________________________________________________
        For puncof = 0 To nrofor_ec2 - 1 '     per FORI
            ' Holes with a negative contour pointer are skipped entirely.
            If puncfr_ec2(puncof) >= 0 Then
                Call Matrice_azzeramatrice_double(decimo, -1, -1, 1)
                Call Ec2_inerzieforo(puncof, decimo)
                If tipoflex_ec2 = 1 Then ' PF normale
                    decimo(1, 3) = 0
                    decimo(2, 2) = 0
                    decimo(2, 4) = 0
                    decimo(2, 6) = 0
                End If
                Call Ec2_inerzievaloriuguali(decimo)
                Call Ec2_coefficientiKForo(puncof, kappa)
                dlam1 = Matrice_rigapercolonna_(decimo, kappa, 1, 0, 1)
                dmuy3 = Matrice_rigapercolonna_(decimo, kappa, 2, 0, 1)
                dmuz3 = Matrice_rigapercolonna_(decimo, kappa, 3, 0, 1)
                solrea_ec2(1) = solrea_ec2(1) - dlam1
                solrea_ec2(2) = solrea_ec2(2) - dmuy3
                solrea_ec2(3) = solrea_ec2(3) + dmuz3
                For ii = 1 To 3
                    For jj = 1 To 3
                        jacobiana(ii, jj) = jacobiana(ii, jj) + Matrice_rigapercolonna_(decimo, kappa, ii, jj, 1)
                    Next jj
                Next ii
            End If
        Next puncof
        ' _-----------------------------------------------------------------FORI
        If GestisciNpnt = 1 Then
            ' Transfers the moment of N to the chosen point. The Newton loop passes GestisciNpnt 0
            ' and shifts the target instead.
            If npnt_ec2 = 1 Then ' NORMALE definita nel punto (zsn_ec2,ysn_ec2) nel sistema attuale di rif.
                solrea_ec2(1) = solrea_ec2(1) + solrea_ec2(3) * ysn_ec2
                solrea_ec2(2) = solrea_ec2(2) + solrea_ec2(3) * zsn_ec2
            ElseIf npnt_ec2 = 0 Then ' NORMALE definita nel punto (zbcls_ec2,ybcls_ec2) nel sistema attuale di rif.
                solrea_ec2(1) = solrea_ec2(1) + solrea_ec2(3) * ybcls_ec2
                solrea_ec2(2) = solrea_ec2(2) + solrea_ec2(3) * zbcls_ec2
            End If
        End If
        '**********************************************************************
    End Sub
    '
    Public Sub Ec2_coefficientiKarea(ByRef puncon As Integer, ByRef puntra As Integer, ByVal kappa(,) As Double)
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                      X
        ' X   Calcola i coefficienti della matrice di rigidezza per il tratto corrente del contorno             X
        ' X   ------------------------------------------------------------------------                           X
        ' X                                                                                                      X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        Call Ec2_coefficientiKappa(coemat_ec2(punmaa_ec2(puncon), puntra, 0), coemat_ec2(punmaa_ec2(puncon), puntra, 1), coemat_ec2(punmaa_ec2(puncon), puntra, 2), defela_ec2(puncon, 1), defela_ec2(puncon, 2), defela_ec2(puncon, 3), kappa)
        Exit Sub
    End Sub
    ' -----------------------------------------------------------
    Public Sub Ec2_coefficientiKappa(ByRef aa As Double, ByRef bb As Double, ByRef cc As Double, ByRef muz As Double, ByRef muy As Double, ByRef lambda As Double, ByVal kappa(,) As Double)
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                      X
        ' X   Calcola gli elementi della matrice di rigidezza elastica                                          X
        ' X   ---------------------------------------------------------                                          X
        ' X                                                                                                      X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        ' 	    ---- Dichiarazioni tipi ----
        'Ckappa()(,) - matrice di rigidezza elastica
        'Caa,bb,cc  - coefficienti della legge sigma:eps inseriti in curvamater(coeff:0-2)
        'Cmuz,muy   - def.rel.normali
        'Clambda    - deformazione relativa media
        kappa(1, 0) = aa * muz * muz
        ' Column 0 expands sigma = a*eps^2 + b*eps + c, with eps = muz*y + muy*z + lambda, as
        ' k1*y^2 + k2*z^2 + k3*z*y + k4*y + k5*z + k6 in rows 1..6. Example: a = 0, b = 1000, c =
        ' 0 gives k4 = 1000*muz, k5 = 1000*muy, k6 = 1000*lambda.
        kappa(2, 0) = aa * muy * muy
        kappa(3, 0) = 2 * aa * muz * muy
        kappa(4, 0) = muz * (bb + 2 * aa * lambda)
        kappa(5, 0) = muy * (bb + 2 * aa * lambda)
        kappa(6, 0) = aa * lambda * lambda + bb * lambda + cc
        ' Columns 1, 2 and 3 are d(sigma)/d(muz) = (2a*eps + b)*y, d(sigma)/d(muy) = (2a*eps +
        ' b)*z and d(sigma)/d(lambda) = 2a*eps + b, in the same six-term basis.
        kappa(1, 1) = 2 * aa * muz
        kappa(2, 1) = 0
        kappa(3, 1) = 2 * aa * muy
        kappa(4, 1) = bb + 2 * aa * lambda
        kappa(5, 1) = 0
        kappa(6, 1) = 0
        kappa(1, 2) = 0
        kappa(2, 2) = 2 * aa * muy
        kappa(3, 2) = 2 * aa * muz
        kappa(4, 2) = 0
        kappa(5, 2) = bb + 2 * aa * lambda
        kappa(6, 2) = 0
        kappa(1, 3) = 0
        kappa(2, 3) = 0
        kappa(3, 3) = 0
        kappa(4, 3) = 2 * aa * muz
        kappa(5, 3) = 2 * aa * muy
        kappa(6, 3) = 2 * aa * lambda + bb
    End Sub
    '
    Public Sub Ec2_coefficientiKferro(ByRef punfer As INTEGER, ByVal kappa(,) As Double)
        Dim puntra As INTEGER
        Dim lam, eps As Double
        ' ******************************************************************************************
        '
        ' 						per i ferri
        eps = Ec2_EpselaFerro_(punfer)
        ' The segment comes from the bar's own strain, so one quadratic piece is used at that
        ' point.
        puntra = Ec2_TrattoMateriale_(eps, punmaf_ec2(punfer))
        ' The bar's imposed strain enters only the constant term. The curvatures are the total
        ' ones from defoeq_ec2, matching Ec2_EpselaFerro_.
        lam = defoeq_ec2(3) - defimf_ec2(punfer)
        Call Ec2_coefficientiKappa(coemat_ec2(punmaf_ec2(punfer), puntra, 0), coemat_ec2(punmaf_ec2(punfer), puntra, 1), coemat_ec2(punmaf_ec2(punfer), puntra, 2), defoeq_ec2(1), defoeq_ec2(2), lam, kappa)
        Exit Sub
    End Sub
    '
    Public Sub Ec2_coefficientiKbucoFerro(ByRef punfer As INTEGER, ByVal kappa(,) As Double)
        Dim puncof, punmat, puntra As INTEGER
        Dim muz, muy, lam, eps As Double
        '
        puncof = puncof_ec2(punfer)
        If puncof < 0 Then
            Call MsgBox("Ferro: puntatore a contorno non corretto.", MsgBoxStyle.Critical)
            Exit Sub
        End If
        punmat = punmaa_ec2(puncof)
        ' Strain uses the contour's elastic deformation at the bar position, not the bar's own
        ' strain.
        eps = Ec2_epsela_(puncof, zfer_ec2(punfer), yfer_ec2(punfer))
        puntra = Ec2_TrattoMateriale_(eps, punmat)
        muz = defela_ec2(puncof, 1)
        muy = defela_ec2(puncof, 2)
        lam = defela_ec2(puncof, 3)
        ' Negated coefficients yield minus the concrete stress, removing the concrete displaced by
        ' the bar.
        Call Ec2_coefficientiKappa(-coemat_ec2(punmat, puntra, 0), (-coemat_ec2(punmat, puntra, 1)), (-coemat_ec2(punmat, puntra, 2)), muz, muy, lam, kappa)
        Exit Sub
    End Sub
    '
    Public Sub Ec2_coefficientiKForo(ByRef punfor As INTEGER, ByVal kappa(,) As Double)
        Dim puncor, punmat, puntra As INTEGER
        Dim muz, muy, lam, eps As Double
        '
        puncor = puncfr_ec2(punfor)
        If puncor < 0 Then
            Call MsgBox("Foro: puntatore a contorno non corretto.", MsgBoxStyle.Critical)
            Exit Sub
        End If
        punmat = punmaa_ec2(puncor)
        eps = Ec2_epsela_(puncor, zfor_ec2(punfor), yfor_ec2(punfor))
        puntra = Ec2_TrattoMateriale_(eps, punmat)
        muz = defela_ec2(puncor, 1)
        muy = defela_ec2(puncor, 2)
        lam = defela_ec2(puncor, 3)
        ' Same removal as for embedded bars, with the hole area.
        Call Ec2_coefficientiKappa(-coemat_ec2(punmat, puntra, 0), (-coemat_ec2(punmat, puntra, 1)), (-coemat_ec2(punmat, puntra, 2)), muz, muy, lam, kappa)
    End Sub
    ' ***********************************************************************************************************************************************************************************************************************
    Public Sub Ec2_DeforMassime(ByRef dmincls As Double, ByRef dmaxcls As Double, ByRef dabscls As Double, ByRef dminfer As Double, ByRef dmaxfer As Double, ByRef dabsfer As Double, ByRef opzioni As String, Optional ByVal conini As Integer = 0, Optional ByVal confin As Integer = -1)
        '
        Dim puncon, punver, pun As Integer
        Dim dce2_def As Double
        '
        If confin = -1 Then confin = nrocon_ec2 - 1
        ' Extremes start at zero, so dmincls is never positive and dmaxcls never negative.
        dmincls = 0
        dmaxcls = 0
        For puncon = conini To confin
            For punver = 0 To nrover_ec2(puncon) - 1
                dce2_def = Ec2_epsela_(puncon, zsez_ec2(puncon, punver), ysez_ec2(puncon, punver))
                If dmincls > dce2_def Then dmincls = dce2_def
                If dmaxcls < dce2_def Then dmaxcls = dce2_def
            Next
        Next
        ' The signed value with the larger magnitude is kept, and ties keep the maximum.
        If Math.Abs(dmincls) > Math.Abs(dmaxcls) Then
            dabscls = dmincls
        Else
            dabscls = dmaxcls
        End If
        '
        dminfer = 0
        dmaxfer = 0
        For pun = 0 To nrofer_ec2 - 1
            dce2_def = Ec2_EpselaFerro_(pun)
            If dminfer > dce2_def Then dminfer = dce2_def
            If dmaxfer < dce2_def Then dmaxfer = dce2_def
        Next pun
        If Math.Abs(dminfer) > Math.Abs(dmaxfer) Then
            dabsfer = dminfer
        Else
            dabsfer = dmaxfer
        End If
    End Sub
    '
    Public Function Ec2_epsela_(ByVal puncon As INTEGER, ByVal z1 As Double, ByVal y1 As Double) As Double
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   Deformazione elastica nel punto (z1,y1) del contorno puncon                                      X
        ' X   ------------------------------------------------------------                                     X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        Ec2_epsela_ = defela_ec2(puncon, 1) * y1 + defela_ec2(puncon, 2) * z1 + defela_ec2(puncon, 3)
    End Function
    '
    Public Function Ec2_equilibrio_(ByVal z1 As Double, ByVal y1 As Double) As Double
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   Calcola deformazione equilibrata per le coordinate z1,y1 : defoeq(z1,y1,)                        X
        ' X   --------------------------------------------------                                                 X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' 	    ---- Dichiarazioni tipi ----
        'Cz1,y1     - coordinate spaziali del punto in esame (Z,Y)
        '
        Ec2_equilibrio_ = defoeq_ec2(1) * y1 + defoeq_ec2(2) * z1 + defoeq_ec2(3)
    End Function
    '
    ' calcola la deformazione nel ferro puntuale di coordinate (zfer_ec2#,yfer_ec2#)
    Public Function Ec2_EpselaFerro_(ByVal punfer As INTEGER) As Double
        '
        Ec2_EpselaFerro_ = Ec2_equilibrio_(zfer_ec2(punfer), yfer_ec2(punfer)) - defimf_ec2(punfer)
    End Function
    '
    Public Function Ec2_ForzaFerro_(ByVal punfer As INTEGER) As Double
        '
        Ec2_ForzaFerro_ = Ec2_SigmaFerro_(punfer) * afer_ec2(punfer)
    End Function
    '
    Public Sub Ec2_inerzieferro(ByRef punfer As INTEGER, ByVal rig(,) As Double)
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   Calcola rig(i,j) per il ferro punfer                                                             X
        ' X   --------------------------------                                                                   X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        Ec2_inerziepuntuali(zfer_ec2(punfer), yfer_ec2(punfer), afer_ec2(punfer), rig)
    End Sub
    ' 																		          			 |
    Public Sub Ec2_inerzieforo(ByRef punfor As Integer, ByVal rig(,) As Double)
        Ec2_inerziepuntuali(zfor_ec2(punfor), yfor_ec2(punfor), afor_ec2(punfor), rig)
    End Sub
    '
    Public Sub Ec2_inerziepuntuali(ByRef zpun As Double, ByRef ypun As Double, ByRef apun As Double, ByVal rig(,) As Double)
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                X
        ' X   Calcola rig(i,j) per punto puntuale o area elementare                                          X
        ' X   -------------------------------------------------                                              X
        ' X                                                                                                X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' 	    ---- Dichiarazioni tipi ----
        'Czpun,ypun   - coordinate del punto
        'Capun        - area del punto
        'Crig()(,)    - matrice delle inerzie
        '
        rig(3, 6) = rig(3, 6) + apun
        rig(1, 6) = rig(1, 6) + apun * ypun
        rig(2, 6) = rig(2, 6) + apun * zpun

        rig(1, 4) = rig(1, 4) + apun * ypun * ypun
        rig(2, 5) = rig(2, 5) + apun * zpun * zpun
        rig(2, 4) = rig(2, 4) + apun * zpun * ypun
        rig(2, 3) = rig(2, 3) + apun * zpun * zpun * ypun
        rig(1, 3) = rig(1, 3) + apun * zpun * ypun * ypun
        rig(2, 2) = rig(2, 2) + apun * zpun * zpun * zpun
        rig(1, 1) = rig(1, 1) + apun * ypun * ypun * ypun
    End Sub
    '
    Public Sub Ec2_inerzievaloriuguali(rig(,) AS Double)
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                      X
        ' X   Copia valori triangoli identici                                                                    X
        ' X   -------------------------------                                                                    X
        ' X                                                                                                      X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        rig(1, 2) = rig(2, 3)
        ' After this, row 1 holds (y^3, z^2*y, z*y^2, y^2, z*y, y), row 2 holds (z*y^2, z^3,
        ' z^2*y, z*y, z^2, z) and row 3 holds (y^2, z^2, z*y, y, z, A). Each row is one weight (y,
        ' z or 1) times the six kappa terms.
        rig(1, 5) = rig(2, 4)
        rig(2, 1) = rig(1, 3)
        rig(3, 1) = rig(1, 4)
        rig(3, 2) = rig(2, 5)
        rig(3, 3) = rig(2, 4)
        rig(3, 4) = rig(1, 6)
        rig(3, 5) = rig(2, 6)
    End Sub
    '
    Public Sub Ec2_inerziearea(ByRef z1 As Double, ByRef y1 As Double, ByRef z2 As Double, ByRef y2 As Double, ByVal rig(,) As Double)
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                      X
        ' X   Calcola rig(i,j) su inerzie areali del lato (z1,y1)-(z2,y2)                                        X
        ' X   --------------------------------                                                                   X
        ' X                                                                                                      X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        If Math.Abs(z2 - z1) < 0.000000000001 Then Exit Sub
        Dim y1_2, y1_3, y1_4, y2_2, y2_3, y2_4 As Double
        Dim z1_2 As Double = z1 * z1
        Dim z1_3 As Double = z1_2 * z1
        Dim z1_4 As Double = z1_3 * z1
        y1_2 = y1 * y1
        y1_3 = y1_2 * y1
        y1_4 = y1_3 * y1
        Dim z2_2 As Double = z2 * z2
        Dim z2_3 As Double = z2_2 * z2
        Dim z2_4 As Double = z2_3 * z2
        y2_2 = y2 * y2
        y2_3 = y2_2 * y2
        y2_4 = y2_3 * y2
        ' Edge contribution to the area, (z2 - z1)*(y1 + y2)/2. Every term here is an integral
        ' along the edge in z, so a vertical edge adds nothing, which is why the routine returns
        ' at once when z2 is within 1e-12 of z1. With z to the right and y up, the order
        ' (0,0),(0,1),(2,1),(2,0) sums to +2, and the reverse order sums to -2.
        rig(3, 6) = rig(3, 6) + (-z1 * y2 - y1 * z1 + z2 * y2 + y1 * z2) / 2
        rig(1, 6) = rig(1, 6) + (-z1 * y2_2 - z1 * y2 * y1 - z1 * y1_2 + y2_2 * z2 + y2 * y1 * z2 + y1_2 * z2) / 6
        rig(2, 6) = rig(2, 6) + (-z1_2 * y2 - 2 * z1_2 * y1 + y1 * z2 * z1 - z1 * y2 * z2 + 2 * z2_2 * y2 + z2_2 * y1) / 6
        rig(1, 4) = rig(1, 4) + (-z1 * y2_3 - z1 * y2_2 * y1 - z1 * y2 * y1_2 - z1 * y1_3 + y2_3 * z2 + y2_2 * y1 * z2 + y1_2 * z2 * y2 + y1_3 * z2) / 12
        rig(2, 5) = rig(2, 5) + (-z1_3 * y2 - 3 * z1_3 * y1 + z1_2 * y1 * z2 - z1_2 * z2 * y2 + z1 * z2_2 * y1 - z2_2 * z1 * y2 + 3 * z2_3 * y2 + z2_3 * y1) / 12
        rig(2, 4) = rig(2, 4) - 0.08333333333333333 * z1_2 * y2 * y1 - 0.041666666666666664 * z1_2 * y2_2 - 0.125 * z1_2 * y1_2 + 0.08333333333333333 * z1 * y1_2 * z2 - 0.08333333333333333 * y2_2 * z2 * z1 + 0.125 * y2_2 * z2_2 + 0.041666666666666664 * y1_2 * z2_2 + 0.08333333333333333 * y1 * z2_2 * y2
        rig(2, 3) = rig(2, 3) - 0.05 * z1_3 * y2 * y1 - 0.016666666666666666 * z1_3 * y2_2 - 0.1 * z1_3 * y1_2 + 0.05 * z1_2 * y1_2 * z2 - 0.016666666666666666 * z1_2 * y2 * y1 * z2 - 0.03333333333333333 * z1_2 * y2_2 * z2 + 0.03333333333333333 * y1_2 * z2_2 * z1 + 0.016666666666666666 * z2_2 * y1 * z1 * y2 - 0.05 * y2_2 * z2_2 * z1 + 0.1 * z2_3 * y2_2 + 0.016666666666666666 * z2_3 * y1_2 + 0.05 * z2_3 * y2 * y1
        rig(1, 3) = rig(1, 3) - 0.016666666666666666 * y2_3 * z1_2 - 0.06666666666666667 * z1_2 * y1_3 - 0.03333333333333333 * y1 * z1_2 * y2_2 - 0.05 * z1_2 * y2 * y1_2 + 0.016666666666666666 * y1_2 * z2 * z1 * y2 - 0.016666666666666666 * y2_2 * y1 * z2 * z1 + 0.05 * z1 * y1_3 * z2 - 0.05 * z1 * z2 * y2_3 + 0.06666666666666667 * z2_2 * y2_3 + 0.03333333333333333 * y1_2 * z2_2 * y2 + 0.016666666666666666 * y1_3 * z2_2 + 0.05 * y1 * z2_2 * y2_2
        rig(2, 2) = rig(2, 2) + (-z1_4 * y2 - 4 * z1_4 * y1 + z1_3 * y1 * z2 - z1_3 * z2 * y2 + z1_2 * z2_2 * y1 - z1_2 * z2_2 * y2 + z1 * z2_3 * y1 - z2_3 * z1 * y2 + 4 * z2_4 * y2 + z2_4 * y1) / 20
        rig(1, 1) = rig(1, 1) + (-z1 * y2_3 * y1 - z1 * y2_4 - z1 * y1_4 - z1 * y2_2 * y1_2 - z1 * y2 * y1_3 + y2_3 * y1 * z2 + y2_4 * z2 + y1_4 * z2 + y2_2 * y1_2 * z2 + y2 * y1_3 * z2) / 20
    End Sub
    '
    Public Sub Ec2_ParametriMateriale(ByRef punmat As INTEGER, ByRef Nropun As INTEGER, ByRef Eini As Double, ByVal xm() As Double, ByVal ym() As Double, ByVal xp() As Double, ByVal yp() As Double, ByRef Efin As Double, ByRef ritorno As INTEGER)
        '
        Dim ss As Integer
        Dim pip(2), ppi(2) As Double
        Dim par() As Double
        REDIM par(2)
        '
        ' Materiale progressivo punmat
        pip(0) = xm(0) - 1.0
        ' Segment 0 is the line through (xm(0), ym(0)) with slope Eini, fixed by a point one unit
        ' to the left. Example: Eini = 0 gives a constant ym(0) below xm(0).
        ppi(0) = ym(0) - Eini
        pip(1) = xm(0)
        ppi(1) = ym(0)
        pip(2) = pip(1)
        ppi(2) = ppi(1)
        Call Ec2_parametriparabola(pip, ppi, par, ritorno)
        coemat_ec2(punmat, 0, 0) = par(0)
        coemat_ec2(punmat, 0, 1) = par(1)
        coemat_ec2(punmat, 0, 2) = par(2)
        '
        For ss = 0 To Nropun - 2
            pip(0) = xm(ss)
            ppi(0) = ym(ss)
            pip(1) = xm(ss + 1)
            ppi(1) = ym(ss + 1)
            pip(2) = xp(ss + 1)
            ppi(2) = yp(ss + 1)
            Call Ec2_parametriparabola(pip, ppi, par, ritorno)
            If ritorno = 0 Then Exit Sub
            epsmat_ec2(punmat, ss) = xm(ss)
            coemat_ec2(punmat, ss + 1, 0) = par(0)
            coemat_ec2(punmat, ss + 1, 1) = par(1)
            coemat_ec2(punmat, ss + 1, 2) = par(2)
        Next ss
        ' Breakpoints 0..Nropun-1 and segments 0..Nropun, so Nropun must not exceed EC2006.
        npumat_ec2(punmat) = Nropun
        epsmat_ec2(punmat, Nropun - 1) = xm(Nropun - 1)
        '
        pip(0) = xm(Nropun - 1)
        ' The last segment is the line leaving the last breakpoint with slope Efin.
        ppi(0) = ym(Nropun - 1)
        pip(1) = xm(Nropun - 1) + 1.0
        ppi(1) = ym(Nropun - 1) + Efin
        pip(2) = pip(1)
        ppi(2) = ppi(1)
        Call Ec2_parametriparabola(pip, ppi, par, ritorno)
        coemat_ec2(punmat, Nropun, 0) = par(0)
        coemat_ec2(punmat, Nropun, 1) = par(1)
        coemat_ec2(punmat, Nropun, 2) = par(2)
    End Sub
    '
    Public Sub Ec2_parametriparabola(ByVal x1() As Double, ByVal y1() As Double, ByVal par() As Double, ByRef ritorno As INTEGER)
        ' 	    ---- Dichiarazioni variabili ----
        ' legge parabolica passante per tre punti
        Dim ii As Integer
        Dim Aa(2, 2) As Double
        Dim Ainv(2, 2) As Double
        ritorno = 1
        ' A third point equal to the second makes a line through the first two. Equal x for those
        ' two sets ritorno to 0.
        If Math.Abs(x1(1) - x1(2)) < EC2_NulloEpsilon And Math.Abs(y1(1) - y1(2)) < NULLO Then
            ' terzo punto coincidente con il secondo: retta passante per x1(0),y1(0) e x1(1),y1(1)
            If Math.Abs(x1(1) - x1(0)) < EC2_NulloEpsilon Then
                ritorno = 0
                Exit Sub
            End If
            par(0) = 0
            par(1) = (y1(1) - y1(0)) / (x1(1) - x1(0))
            par(2) = -x1(0) * par(1) + y1(0)
        Else
            '
            ' creazione array
            For ii = 0 To 2
                ' Rows (x^2, x, 1), so par comes out as (a, b, c) of S = a*eps^2 + b*eps + c.
                ' Example: points (0,0), (1,1), (2,4) give (1, 0, 0).
                Aa(ii, 0) = x1(ii) * x1(ii)
                Aa(ii, 1) = x1(ii)
                Aa(ii, 2) = 1.0
            Next ii
            ' Repeated x values make the matrix singular; ritorno 0 is then returned.
            If Matrice_inversa3_(Aa, Ainv, 0) = 0 Then
                ritorno = 0
                Exit Sub
            Else
                Call Matrice_matricepervettore(Ainv, y1, par, 0)
            End If
        End If
    End Sub
    '
    Public Function Ec2_SigmaMateriale_(ByVal eps As Double, ByVal punmat As Integer) As Double
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   Calcola tensione nel punto corrente, sovraccarica funzione                                      X
        ' X   --------------------------------------------------------                                         X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        Dim puntra As INTEGER
        '
        puntra = Ec2_TrattoMateriale_(eps, punmat)
        Ec2_SigmaMateriale_ = Ec2_SigmaMateriale_(eps, punmat, puntra)
    End Function
    '
    Public Function Ec2_SigmaMateriale_(ByVal eps As Double, ByVal punmat As Integer, ByVal puntra As Integer) As Double
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   Calcola tensione nel punto corrente                                                             X
        ' X   --------------------------------------------------------                                         X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        Ec2_SigmaMateriale_ = coemat_ec2(punmat, puntra, 0) * eps * eps + coemat_ec2(punmat, puntra, 1) * eps + coemat_ec2(punmat, puntra, 2)
    End Function
    '
    Public Function Ec2_TrattoMateriale_(ByVal eps As Double, ByVal punmat As Integer) As Integer
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   Trova il tratto dove eps e` compreso                                                            X
        ' X   -------------------------------------                                                            X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        Dim puntra, pun2 As Integer
        Dim eps1, eps2 As Double
        eps1 = -9999999
        ' Same sentinel as in Ec2_calcoloreazioni. Segment k spans epsmat(k-1)..epsmat(k), with
        ' -9999999 below breakpoint 0 and +9999999 above the last.
        epsmat_ec2(punmat, npumat_ec2(punmat)) = 9999999
        For pun2 = 0 To npumat_ec2(punmat)
            eps2 = epsmat_ec2(punmat, pun2)
            '				!intervallo defelas
            If eps < eps1 Or eps > eps2 Then
            ElseIf eps > eps1 And eps < eps2 Then
                ' Strictly inside the segment.
                puntra = pun2
                Ec2_TrattoMateriale_ = puntra
                Exit Function
            ElseIf eps1 = eps2 Then
            ElseIf eps = eps1 And eps1 < 0 Then
                ' A negative breakpoint goes to the segment above it. With breakpoints -0.0035 and
                ' 0, eps = -0.0035 gets segment 1.
                puntra = pun2
                Ec2_TrattoMateriale_ = puntra
                Exit Function
            ElseIf eps = eps2 And eps2 >= 0 Then
                ' A non-negative breakpoint goes to the segment below it, so with the same
                ' breakpoints eps = 0 also gets segment 1.
                puntra = pun2
                Ec2_TrattoMateriale_ = puntra
                Exit Function
            End If
            eps1 = eps2
        Next pun2
        ' Only strains beyond the sentinels reach here: above +9999999 they take the last segment,
        ' anything else segment 0.
        If eps > 9999999 Then
            puntra = npumat_ec2(punmat)
        Else
            puntra = 0
        End If
        Ec2_TrattoMateriale_ = puntra
    End Function
    '
    Public Function Utl_TrattoDaSigma_(ByVal sig As Double, ByVal punmat As Integer, ByRef supunto As Integer, ByVal ritorno As Integer) As Integer
        ' | Utl_TrattoDaSigma_    | Trova il tratto dove sig e` compresa | sovraccarica funzione
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   Trova il tratto dove sig e` compresa                                                             X
        ' X   ----------------------------------------------------                                             X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' 	    ---- Dichiarazioni tipi ----
        'in           - sig=tensione obiettivo
        'in           - punmat=puntatore al materiale considerato
        'out          - risult=puntatore al tratto contenente sig
        'out          - supunto%=1 sig corrisponde ad un estremo punto trovato
        '
        ' 	    ---- Dichiarazioni variabili ----
        Dim sig2, sig1 As Double
        Dim eps1, eps2 As Double
        Dim indice As INTEGER
        Dim pun As Integer
        ritorno = 1
        supunto = 0
        '
        ' 						Cicla sui punti del materiale
        indice = -1
        For pun = 0 To npumat_ec2(punmat) - 1
            ' For breakpoint pun, sig1 is the stress from the segment ending there and sig2 from
            ' the segment starting there. A jump or an equal value at the breakpoint both count as
            ' a hit within NULLO.
            sig1 = Ec2_SigmaMateriale_(epsmat_ec2(punmat, pun), punmat, pun)
            sig2 = Ec2_SigmaMateriale_(epsmat_ec2(punmat, pun), punmat, pun + 1)
            If sig > sig1 - NULLO And sig < sig2 + NULLO Or sig < sig1 + NULLO And sig > sig2 - NULLO Then
                ' trovato il tratto
                If indice <> -1 Then
                    ' When several breakpoints match, the one with the smallest absolute strain
                    ' wins.
                    If Math.Abs(epsmat_ec2(punmat, pun)) < Math.Abs(epsmat_ec2(punmat, indice)) Then indice = pun
                Else
                    indice = pun
                End If
            End If
        Next pun
        If indice <> -1 Then
            supunto = 1
            Utl_TrattoDaSigma_ = indice
            Exit Function
        End If
        'Cicla sui tratti del materiale
        eps1 = -9999999
        ' Second pass over the open segments. Segment 0 is evaluated at -9999999 and the last one
        ' at +9999999. If nothing matches, the function returns 0 with supunto 0.
        epsmat_ec2(punmat, npumat_ec2(punmat)) = 9999999
        For pun = 0 To npumat_ec2(punmat)
            eps2 = epsmat_ec2(punmat, pun)
            'intervallo defelas
            sig1 = Ec2_SigmaMateriale_(eps1, punmat, pun)
            sig2 = Ec2_SigmaMateriale_(eps2, punmat, pun)
            If sig > sig1 And sig < sig2 Or sig < sig1 And sig > sig2 Then
                Utl_TrattoDaSigma_ = pun
                Exit Function
            End If
            eps1 = eps2
        Next pun
    End Function
    '
    Public Function Utl_EpsilonDaSigma_(ByVal sig As Double, ByVal punmat As Integer, ByRef ritorno As Integer) As Double
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   Calcola la deformazione corrispondente alla tensione sig                                         X
        ' X   -----------------------------------------                                                        X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        ' 	    ---- Dichiarazioni tipi ----
        'in           - sig=tensione obiettivo
        'in           - punmat=puntatore al materiale considerato
        'out          - ritorno%=0 errore; 1 trovato
        '
        ' 	    ---- Dichiarazioni variabili ----
        Dim puntra As INTEGER
        Dim supunto As Integer
        Dim aa, bb, cc, discr As Double
        '
        ritorno = 1
        puntra = Utl_TrattoDaSigma_(sig, punmat, supunto, ritorno)
        If ritorno = 0 Then
            Utl_EpsilonDaSigma_ = 0
            Exit Function
        End If
        ' supunto = 1 means sig matched a breakpoint, so its strain is returned directly.
        If supunto = 1 Then ' corrisponde a punto trovato
            Utl_EpsilonDaSigma_ = epsmat_ec2(punmat, puntra)
            Exit Function
        End If
        '
        ' trovato intervallo
        aa = coemat_ec2(punmat, puntra, 0)
        bb = coemat_ec2(punmat, puntra, 1)
        cc = coemat_ec2(punmat, puntra, 2)
        ' A flat segment has no unique strain. End segments return their inner breakpoint, and
        ' inner ones return the bounding breakpoint closer to zero.
        If Math.Abs(aa) < NULLO And Math.Abs(bb) < NULLO Then
            If puntra = 0 Then
                Utl_EpsilonDaSigma_ = epsmat_ec2(punmat, 0)
            ElseIf puntra = npumat_ec2(punmat) Then
                Utl_EpsilonDaSigma_ = epsmat_ec2(punmat, npumat_ec2(punmat) - 1)
            ElseIf Math.Abs(epsmat_ec2(punmat, puntra)) < Math.Abs(epsmat_ec2(punmat, puntra - 1)) Then
                Utl_EpsilonDaSigma_ = epsmat_ec2(punmat, puntra)
            Else
                Utl_EpsilonDaSigma_ = epsmat_ec2(punmat, puntra - 1)
            End If
        ElseIf Math.Abs(aa) < NULLO Then
            ' Linear segment: eps = (sig - c)/b. Example: b = 200000, c = 0, sig = 400 gives
            ' 0.002.
            Utl_EpsilonDaSigma_ = (sig - cc) / bb
        Else
            ' Quadratic segment. Example: a = 1, b = 0, c = 0, sig = 4 gives roots +2 and -2. A
            ' negative discriminant sets ritorno to 0.
            discr = bb * bb - 4.0 * aa * (cc - sig)
            If discr < 0 Then
                ritorno = 0
                Utl_EpsilonDaSigma_ = 0
                Exit Function
            End If
            Utl_EpsilonDaSigma_ = (-bb + Math.Sqrt(discr)) / (2.0 * aa)
            discr = (-bb - Math.Sqrt(discr)) / (2.0 * aa)
            ' The minus root replaces the plus root only when it lies within the segment's
            ' breakpoints. This test reads epsmat(puntra - 1), so the branch assumes puntra is at
            ' least 1.
            If discr >= epsmat_ec2(punmat, puntra - 1) And discr <= epsmat_ec2(punmat, puntra) Then
                Utl_EpsilonDaSigma_ = discr
            End If
        End If
    End Function
    ' -------------------------------------------------
    Public Sub Ec2_sottozona(ByRef puncon As INTEGER, ByRef eps1 As Double, ByRef eps2 As Double, ByRef nv As INTEGER, ByVal zv() As Double, ByVal yv() As Double)
        '
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   calcola la sottozona avente eps1<eps(z,y)<eps2                                                 X
        ' X   ---------------------------------------------------------------------------------------------- X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' 	    ---- Dichiarazioni tipi ----
        'Cpuncon    - puntatore al contorno
        'Ceps1,eps2 - intervallo di deformazione
        '
        Dim pun, quant As Integer
        Dim z2, y2, eps3, eps4, delti, deltz As Double
        '
        nv = 0
        For pun = 0 To nrover_ec2(puncon) - 1
            eps3 = Ec2_epsela_(puncon, zsez_ec2(puncon, pun), ysez_ec2(puncon, pun))
            ' Reads vertex pun + 1 for the last edge, so the contour must hold a copy of vertex 0
            ' at index nrover_ec2(puncon).
            eps4 = Ec2_epsela_(puncon, zsez_ec2(puncon, pun + 1), ysez_ec2(puncon, pun + 1))
            ' Bounds are inclusive, so a vertex exactly on a limit belongs to both adjacent
            ' segments; Ec2_aggiungivertice drops consecutive repeats.
            If eps3 >= eps1 And eps3 <= eps2 Then
                Call Ec2_aggiungivertice(zsez_ec2(puncon, pun), ysez_ec2(puncon, pun), nv, zv, yv)
            End If
            ' An edge with rising strain is tested against eps1 first and then eps2; a falling
            ' edge is tested in the reverse order. Either way, crossing points are added in their
            ' order along the edge, which keeps the sub-zone polygon simple.
            For quant = 0 To 1
                If quant = 0 And eps3 < eps4 Or quant = 1 And eps3 > eps4 Then
                    delti = eps1
                Else
                    delti = eps2
                End If
                If eps3 < delti And eps4 > delti Or eps3 > delti And eps4 < delti Then
                    ' Il lato attraversa il limite di deformazione
                    deltz = (delti - eps3) / (eps4 - eps3)
                    ' deltz is the fraction t from vertex pun toward pun+1 where the strain equals
                    ' the limit, and delti is reused as 1 - t. Example: eps3 = -0.002, eps4 =
                    ' 0.001, limit 0 gives t = 0.667, i.e. two thirds of the way along.
                    delti = (eps4 - delti) / (eps4 - eps3)
                    z2 = zsez_ec2(puncon, pun) * delti + zsez_ec2(puncon, pun + 1) * deltz
                    y2 = ysez_ec2(puncon, pun) * delti + ysez_ec2(puncon, pun + 1) * deltz
                    Call Ec2_aggiungivertice(z2, y2, nv, zv, yv)
                End If
            Next quant
        Next pun
        ' Closes the sub-zone with a copy of its first point at index nv. The edge loop in
        ' Ec2_calcoloreazioni reads up to that index.
        zv(nv) = zv(0)
        yv(nv) = yv(0)
    End Sub
    '
    Public Function Utl_SigmaVertice_(ByVal puncon As Integer, ByVal punver As INTEGER) As Double
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   Calcola sigma in un vertice di un contorno                                                       X
        ' X   -----------------------------------------                                                        X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        '
        Utl_SigmaVertice_ = Ec2_SigmaMateriale_(Ec2_epsela_(puncon, zsez_ec2(puncon, punver), ysez_ec2(puncon, punver)), punmaa_ec2(puncon))
    End Function
    '
    Public Sub Utl_SigmaMinMaxContorno(ByVal Puncon As INTEGER, ByRef Minimo As Double, ByRef VerMin As Integer, ByRef Massimo As Double, ByRef VerMax As Integer)
        '
        Dim punver As INTEGER
        Dim sigma As Double
        '
        ' Prealloca il primo vertice come max e minimo
        sigma = Utl_SigmaVertice_(Puncon, 0)
        Minimo = sigma
        VerMin = 0
        Massimo = sigma
        VerMax = 0
        '
        ' Cicla sui rimanenti vertici
        For punver = 1 To nrover_ec2(Puncon) - 1
            sigma = Utl_SigmaVertice_(Puncon, punver)
            ' Ties keep the first vertex found.
            If Minimo > sigma Then
                Minimo = sigma
                VerMin = punver
            End If
            If Massimo < sigma Then
                Massimo = sigma
                VerMax = punver
            End If
        Next
        '
    End Sub
    '
    Public Sub Utl_InserMaterElastCompress(Optional ByVal epsmin As Double = -0.01, Optional ByVal Yang As Double = 300000, Optional ByVal punmat As Integer = -2, Optional ByVal descr As String = "CLS", Optional ByVal descri As String = "elastico_solocompressione")
        '
        ' inserisce un materiale elastico reagente solo a compressione
        '
        ' se punmat=-1 il materiale viene aggiunto in coda
        ' se punmat=-2 il materiale sovrascrive il primo materiale e diventa l'unico
        '
        Dim Nmat As Integer
        '
        Nmat = punmat
        ' -1 appends after the existing materials and -2 resets the list to this single material.
        ' Any other value writes at that index without changing nromat_ec2.
        If Nmat = -1 Then
            nromat_ec2 = nromat_ec2 + 1
            punmat = nromat_ec2 - 1
        ElseIf Nmat = -2 Then
            nromat_ec2 = 1
            punmat = 0
        End If
        ' Breakpoints epsmin and 0 give three segments. Segments 0 and 1 are linear with modulus
        ' Yang, so there is no cap below epsmin.
        npumat_ec2(punmat) = 2
        desmat_ec2(punmat) = descr
        epsmat_ec2(punmat, 0) = epsmin
        epsmat_ec2(punmat, 1) = 0
        coemat_ec2(punmat, 0, 0) = 0
        coemat_ec2(punmat, 0, 1) = Yang
        coemat_ec2(punmat, 0, 2) = 0
        coemat_ec2(punmat, 1, 0) = 0
        coemat_ec2(punmat, 1, 1) = Yang
        coemat_ec2(punmat, 1, 2) = 0
        ' trazione non reagente
        coemat_ec2(punmat, 2, 0) = 0
        ' Segment 2 (tension) is all zero, so positive strain carries no stress.
        coemat_ec2(punmat, 2, 1) = 0
        coemat_ec2(punmat, 2, 2) = 0
        ' min e max deformazioni
        minmat_ec2(punmat) = epsmat_ec2(punmat, 0)
        ' A zero tension limit makes ec2_rapportiepsilon skip tension vertices of contours using
        ' this material.
        maxmat_ec2(punmat) = 0

        desmat_ec2(punmat) = descri
        Exit Sub
    End Sub

    '
    Public Sub Utl_InserMaterElastico(Optional ByVal epsmin As Double = -0.01, Optional ByVal epsmax As Double = 0.01, Optional ByVal Yang As Double = 2050000, Optional ByVal punmat As Integer = -2, Optional ByVal descri As String = "elastico_trazioneecompressione")
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' X                                                                                                    X
        ' X   Utl_InserMaterElastico(materiale elastico tra epsmin ed epsmax,                                  X
        ' X   Optional Yang As DOUBLE=2050000,Optional punmat=-2)                                             X
        ' X   --------------------------------------------------------------------------------------------     X
        ' X                                                                                                    X
        ' XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX
        ' 	    ---- Dichiarazioni tipi ----
        'in  epsmin,epsmax
        'in  punmat = -1 aggiunge un nuovo materiale; -2 sovrascrive il primo materiale (default)
        Dim Nmat As Integer
        '
        Nmat = punmat
        ' Same -1 and -2 handling as Utl_InserMaterElastCompress.
        If Nmat = -1 Then
            nromat_ec2 = nromat_ec2 + 1
            punmat = nromat_ec2 - 1
        ElseIf Nmat = -2 Then
            nromat_ec2 = 1
            punmat = 0
        End If
        ' Breakpoints epsmin, 0 and epsmax with four linear segments of the same modulus, so
        ' stress keeps growing past both limits.
        npumat_ec2(punmat) = 3
        epsmat_ec2(punmat, 0) = epsmin
        epsmat_ec2(punmat, 1) = 0
        epsmat_ec2(punmat, 2) = epsmax
        coemat_ec2(punmat, 0, 0) = 0
        coemat_ec2(punmat, 0, 1) = Yang
        coemat_ec2(punmat, 0, 2) = 0
        coemat_ec2(punmat, 1, 0) = 0
        coemat_ec2(punmat, 1, 1) = Yang
        coemat_ec2(punmat, 1, 2) = 0
        coemat_ec2(punmat, 2, 0) = 0
        coemat_ec2(punmat, 2, 1) = Yang
        coemat_ec2(punmat, 2, 2) = 0
        coemat_ec2(punmat, 3, 0) = 0
        coemat_ec2(punmat, 3, 1) = Yang
        coemat_ec2(punmat, 3, 2) = 0
        ' min e max deformazioni
        minmat_ec2(punmat) = epsmat_ec2(punmat, 0)
        maxmat_ec2(punmat) = epsmat_ec2(punmat, 2)
        desmat_ec2(punmat) = descri
    End Sub
    '
    Public Function Ec2_SigmaFerro_(ByVal punfer As INTEGER) As Double
        '
        Ec2_SigmaFerro_ = Ec2_SigmaMateriale_(Ec2_EpselaFerro_(punfer), punmaf_ec2(punfer))
    End Function
End Class
