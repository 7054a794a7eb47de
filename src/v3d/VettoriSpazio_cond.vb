Namespace v3d
''' <summary>
''' Helpers for three-component vectors held in Double arrays. Most of them write their result into
''' an array the caller passes in.
''' </summary>
Public Module VettoriSpazio_cond

    ''' <summary>
    ''' One tolerance serves as the zero length, the parallel test and the slack on segment bounds,
    ''' although these quantities have different units.
    ''' </summary>
    Private Nullo_v3d As Double = 0.0001
    ''' <summary>
    ''' Returns 0, with ritorno 0, when the product of the two lengths is below Nullo_v3d. For
    ''' example, lengths 0.005 and 0.005 give 0.000025, so only ritorno tells it from a right angle.
    ''' </summary>
    Public Function CosenoTraDueVettoriSpazio_(ByVal u() As Double, ByVal v() As Double, Optional ByRef ritorno As Integer = 1) As Double
        '
        'ritorno 1 = associabile ad angolo compreso tra 0 e pgreco
        '        0 = associabile ad angolo compreso tra pgreco e 2pgreco
        '
        Dim ModuliProdotto As Double
        ModuliProdotto = modulo_vettore_spazio_(u) * modulo_vettore_spazio_(v)
        If ModuliProdotto < Nullo_v3d Then
            ritorno = 0
            CosenoTraDueVettoriSpazio_ = 0
            Exit Function
        End If
        CosenoTraDueVettoriSpazio_ = ProdottoScalareSpazio_(u, v) / ModuliProdotto
    End Function
    Public Sub InvertiVersoVettoreSpazio(ByVal t() As Double)
        t(0) = -t(0)
        t(1) = -t(1)
        t(2) = -t(2)
    End Sub
    ''' <summary>
    ''' Rescales t in place to length lungh. For example, (3, 4, 0) with lungh 10 uses factor 2 and
    ''' gives (6, 8, 0). A negative lungh also reverses the direction. A near-zero t is left as it
    ''' is, with ritorno 0.
    ''' </summary>
    Public Sub fissa_lunghezza_vettore_spazio(ByVal t() As Double, ByRef lungh As Double, ByRef ritorno As Integer)
        Dim modulo As Double

        modulo = modulo_vettore_spazio_(t)
        If Math.Abs(modulo) < Nullo_v3d Then
            ritorno = 0
            Exit Sub
        End If
        ritorno = 1
        modulo = lungh / modulo
        t(0) = t(0) * modulo
        t(1) = t(1) * modulo
        t(2) = t(2) * modulo
    End Sub

    Public Function modulo_vettore_spazio_(ByVal t() As Double) As Double
        modulo_vettore_spazio_ = Math.Sqrt((t(0) * t(0)) + (t(1) * t(1)) + (t(2) * t(2)))
    End Function
    ''' <summary>
    ''' dadove shifts all three arrays, so each needs at least dadove + 3 elements. t may be the
    ''' same array as u or v, since each component is read before it is written.
    ''' </summary>
    Public Sub sottrazione_vettori_spazio(ByVal u() As Double, ByVal v() As Double, ByVal t() As Double, Optional ByVal dadove As Integer = 0)
        t(dadove) = u(dadove) - v(dadove)
        t(dadove + 1) = u(dadove + 1) - v(dadove + 1)
        t(dadove + 2) = u(dadove + 2) - v(dadove + 2)
    End Sub
    Public Sub somma_vettori_spazio(ByVal u() As Double, ByVal v() As Double, ByVal t() As Double, Optional ByVal dadove As Integer = 0)
        t(dadove) = u(dadove) + v(dadove)
        t(dadove + 1) = u(dadove + 1) + v(dadove + 1)
        t(dadove + 2) = u(dadove + 2) + v(dadove + 2)
    End Sub
    Public Sub AssegnaVettoreSpazio(ByVal v1 As Double, ByVal v2 As Double, ByVal v3 As Double, ByVal t() As Double)
        t(0) = v1
        t(1) = v2
        t(2) = v3
    End Sub
    Public Sub CopiaVettoreSpazio(ByVal u() As Double, ByVal t() As Double)
        t(0) = u(0)
        t(1) = u(1)
        t(2) = u(2)
    End Sub
    ''' <summary>
    ''' The plane is a x + b y + c z + d = 0 and the segment runs from point 1 to point 2.
    ''' </summary>
    Public Function IntersezioneSegmentoPiano_(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double,
                                             ByVal x2 As Double, ByVal Y2 As Double, ByVal z2 As Double,
                                             ByVal a As Double, ByVal b As Double, ByVal c As Double, ByVal d As Double,
                                             ByRef xInt As Double, ByRef yInt As Double, ByRef zInt As Double) As Integer
        'ritorno = 0
        'punto su retta parallela al piano
        'ritorno = -1
        'punto su retta antiparallela al piano( sull'estensione del segmento)
        'ritorno = 1
        'punto interno al segmento
        Dim t(3) As Double
        Dim p(3) As Double
        Dim m As Double
        t(0) = x2 - x1
        t(1) = Y2 - y1
        t(2) = z2 - z1
        p(0) = a
        p(1) = b
        p(2) = c
        'determina parallelismo tra retta e piano
        m = ProdottoScalareSpazio_(p, t)
        ' The test uses the raw dot product, so it depends on the lengths of the normal and the
        ' segment, not only on the angle.
        If Math.Abs(m) < Nullo_v3d Then
            'sono paralleli
            IntersezioneSegmentoPiano_ = 0
            Exit Function
        End If
        'coordinate di intersezione: xInt,yInt,zInt
        'qui primo punto:x1,y1,z1
        m = (-p(0) * x1 - p(1) * y1 - p(2) * z1 - d) / m
        ' m is the position along point 1 to point 2: 0 at the first, 1 at the second. Segment
        ' (0,0,0)-(0,0,2) and plane z - 1 = 0 give m = 0.5, the point (0,0,1) and result 1.
        xInt = x1 + t(0) * m
        yInt = y1 + t(1) * m
        zInt = z1 + t(2) * m
        '
        If xInt < x1 - Nullo_v3d And xInt < x2 - Nullo_v3d Or
           xInt > x1 + Nullo_v3d And xInt > x2 + Nullo_v3d Then
            IntersezioneSegmentoPiano_ = -1 'fuori estremi
            Exit Function
        End If
        ' And binds before Or, so each axis test reads "below both ends, or above both ends". A
        ' point outside the span on any single axis gives -1.
        If yInt < y1 - Nullo_v3d And yInt < Y2 - Nullo_v3d Or
         yInt > y1 + Nullo_v3d And yInt > Y2 + Nullo_v3d Then
            IntersezioneSegmentoPiano_ = -1 'fuori estremi
            Exit Function
        End If
        If zInt < z1 - Nullo_v3d And zInt < z2 - Nullo_v3d Or
         zInt > z1 + Nullo_v3d And zInt > z2 + Nullo_v3d Then
            IntersezioneSegmentoPiano_ = -1 'fuori estremi
            Exit Function
        End If
        IntersezioneSegmentoPiano_ = 1
    End Function
    Public Function ProdottoScalareSpazio_(ByVal t() As Double, ByVal v() As Double) As Double
        ProdottoScalareSpazio_ = (t(0) * v(0)) + (t(1) * v(1)) + (t(2) * v(2))
    End Function
    ''' <summary>
    ''' Ris must be a different array from u and v, because Ris(0) is written before Ris(1) and
    ''' Ris(2) read u(0) and v(0).
    ''' </summary>
    Public Sub ProdottoVettorialeSpazio(ByVal u() As Double, ByVal v() As Double, ByVal Ris() As Double)
        Ris(0) = (u(1) * v(2)) - (u(2) * v(1))
        Ris(1) = (u(2) * v(0)) - (u(0) * v(2))
        Ris(2) = (u(0) * v(1)) - (u(1) * v(0))
    End Sub
    ''' <summary>
    ''' pv is p0 moved by the normal (p1 - p0) x (p2 - p0), not the normal itself. For example, p0
    ''' (0,0,0), p1 (1,0,0) and p2 (0,1,0) give pv (0,0,1).
    ''' </summary>
    Public Sub ProdottoVettorialeDaPunti(ByVal p0() As Double, ByVal p1() As Double, ByVal p2() As Double, ByVal pv() As Double)
        Dim u(2) As Double
        Dim v(2) As Double
        Dim t(2) As Double

        'genera due vettori appoggio
        sottrazione_vettori_spazio(p1, p0, u, 0)
        sottrazione_vettori_spazio(p2, p0, v, 0)
        'prodotto vettoriale
        ProdottoVettorialeSpazio(u, v, t)
        somma_vettori_spazio(p0, t, pv, 0)
    End Sub
    ''' <summary>
    ''' Vectors no longer than Nullo_v3d stay unnormalised, so callers cannot rely on unit length
    ''' afterwards.
    ''' </summary>
    Public Sub VersoreDaVettoreSpazio(ByVal Vett() As Double)
        Dim modo As Double
        modo = Math.Sqrt(Math.Pow(Vett(0), 2) + Math.Pow(Vett(1), 2) + Math.Pow(Vett(2), 2))
        If modo > Nullo_v3d Then
            Vett(0) = Vett(0) / modo
            Vett(1) = Vett(1) / modo
            Vett(2) = Vett(2) / modo
        End If
    End Sub
    ''' <summary>
    ''' tipo 0 projects the point onto U1, V1, W1 around the origin; tipo 1 maps it back. tipo 1
    ''' only undoes tipo 0 when the three axes are unit length and mutually perpendicular. Any other
    ''' tipo leaves all outputs unchanged. For example, with U1 (0,1,0), V1 (-1,0,0), W1 (0,0,1) and
    ''' origin (1,1,0), the point (1,3,0) becomes (2,0,0), and back.
    ''' </summary>
    Public Sub CambiaSistRifSpazio(ByVal U1() As Double, ByVal V1() As Double, ByVal W1() As Double,
                                   ByRef xOri As Double, ByRef yOri As Double, ByRef zOri As Double, ByRef tipo As Integer,
                                   ByRef x0 As Double, ByRef y0 As Double, ByRef z0 As Double, ByRef x1 As Double, ByRef y1 As Double, ByRef z1 As Double)

        If tipo = 0 Then
            '0 = da generici xyz owcs a nuovo sist locale x1y1z1
            x1 = U1(0) * (x0 - xOri) + U1(1) * (y0 - yOri) + U1(2) * (z0 - zOri)
            y1 = V1(0) * (x0 - xOri) + V1(1) * (y0 - yOri) + V1(2) * (z0 - zOri)
            z1 = W1(0) * (x0 - xOri) + W1(1) * (y0 - yOri) + W1(2) * (z0 - zOri)
        ElseIf tipo = 1 Then
            '1 = da sistema locale x3y3z3 a assoluto xyz owcs
            x0 = U1(0) * x1 + V1(0) * y1 + W1(0) * z1 + xOri
            y0 = U1(1) * x1 + V1(1) * y1 + W1(1) * z1 + yOri
            z0 = U1(2) * x1 + V1(2) * y1 + W1(2) * z1 + zOri
        End If
    End Sub
    ''' <summary>
    ''' Gives aa x + bb y + cc z + dd = 0 with normal (p3 - p1) x (p2 - p1), so the point order sets
    ''' the sign. For example, (0,0,0), (1,0,0), (0,1,0) give 0, 0, -1, 0. Collinear points give an
    ''' all-zero plane.
    ''' </summary>
    Public Sub PianoDaTrePunti(ByVal p1() As Double, ByVal p2() As Double, ByVal p3() As Double,
    ByRef aa As Double, ByRef bb As Double, ByRef cc As Double, ByRef dd As Double)
        Dim u(2) As Double
        Dim v(2) As Double

        sottrazione_vettori_spazio(p3, p1, u, 0)
        sottrazione_vettori_spazio(p2, p1, v, 0)
        aa = (u(1) * v(2)) - (u(2) * v(1))
        bb = (u(2) * v(0)) - (u(0) * v(2))
        cc = (u(0) * v(1)) - (u(1) * v(0))
        dd = (-p1(0) * aa) - (p1(1) * bb) - (p1(2) * cc)

    End Sub
    Public Sub IntersezioneRettaPianoDaPunti(ByVal pp1() As Double, ByVal pp2() As Double, ByVal pp3() As Double,
           ByVal pr1() As Double, ByVal pr2() As Double, ByVal pi() As Double, Optional ByRef ritorno As Integer = 1)
        'restituisce nullo se ritorno=0 quando il vettore normale della retta è complanare al piano
        '
        'Il piano è definito attraverso tre punti
        'La retta attraverso due punti
        'restituisce il punto di intersenzione retta piano
        '
        'definisce array di lavoro
        Dim vNorRet(2) As Double
        Dim aa As Double
        Dim bb As Double
        Dim cc As Double
        Dim dd As Double
        Dim nn As Double

        'definisce il vettore normale della retta
        sottrazione_vettori_spazio(pr2, pr1, vNorRet, 0)
        'definisce i parametri della retta
        PianoDaTrePunti(pp1, pp2, pp3, aa, bb, cc, dd)
        'definisce i denominatori comuni
        nn = (aa * vNorRet(0)) + (bb * vNorRet(1)) + (cc * vNorRet(2))
        ' nn is not normalised, so the parallel threshold scales with the plane normal and the
        ' line length. When it triggers, pi is a copy of pp1.
        If Math.Abs(nn) < Nullo_v3d Then
            ritorno = 0
            'retta complanare al piano
            CopiaVettoreSpazio(pp1, pi) 'restituisce il punto pp0 in caso di parallelismo tra piano e retta
            Exit Sub
        End If
        'ritorna le tre coordinate ove la retta è trasversale al piano
        nn = -((aa * pr1(0)) + (bb * pr1(1)) + (cc * pr1(2)) + dd) / nn
        ' nn is now the parameter along pr1 to pr2, 0 at pr1 and 1 at pr2. Values outside 0..1 are
        ' accepted, as the line is unbounded.
        VettorePerScalare(nn, vNorRet) 'restituisce un vettore moltiplicato per uno scalare
        somma_vettori_spazio(pr1, vNorRet, pi, 0) 'ritorna la somma di due vettori
    End Sub
    Public Sub VettorePerScalare(ByVal sc As Double, ByVal u() As Double)
        u(0) = u(0) * sc
        u(1) = u(1) * sc
        u(2) = u(2) * sc
    End Sub

End Module
End Namespace
