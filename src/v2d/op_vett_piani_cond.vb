Namespace v2d
''' <summary>
''' Helpers for plane vectors held in Double arrays at indices 0 and 1, the plane sibling of
''' v3d.VettoriSpazio_cond. Most of them write their result into an array the caller passes in.
''' </summary>
Public Module op_vett_piani_cond

    ''' <summary>
    ''' Zero length for fissa_lunghezza_vettore, as Nullo_v3d in the space module.
    ''' </summary>
    Private Nullo_v2d As Double = 0.0001

    ''' <summary>
    ''' v runs from the start point (x1, y1) to the end point (x2, y2).
    ''' </summary>
    Public Sub vettore_da_segmento(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal v() As Double)
        v(0) = x2 - x1
        v(1) = y2 - y1
    End Sub

    Public Function modulo_vettore_(ByVal v() As Double) As Double
        modulo_vettore_ = Math.Sqrt((v(0) * v(0)) + (v(1) * v(1)))
    End Function

    ''' <summary>
    ''' t may be the same array as u or v.
    ''' </summary>
    Public Sub somma_vettori(ByVal u() As Double, ByVal v() As Double, ByVal t() As Double)
        t(0) = u(0) + v(0)
        t(1) = u(1) + v(1)
    End Sub

    Public Sub invertiversovettore(ByVal v() As Double)
        v(0) = -v(0)
        v(1) = -v(1)
    End Sub

    ''' <summary>
    ''' Rescales v in place to length lungh; a negative lungh also reverses it. A near-zero v is
    ''' left as it is, with ritorno 0.
    ''' </summary>
    Public Sub fissa_lunghezza_vettore(ByVal v() As Double, ByRef lungh As Double, ByRef ritorno As Integer)
        Dim modulo As Double

        modulo = modulo_vettore_(v)
        If Math.Abs(modulo) < Nullo_v2d Then
            ritorno = 0
            Exit Sub
        End If
        ritorno = 1
        modulo = lungh / modulo
        v(0) = v(0) * modulo
        v(1) = v(1) * modulo
    End Sub

    ''' <summary>
    ''' vor is v turned by +90 degrees: (x, y) gives (-y, x). vor must be a different array from v.
    ''' </summary>
    Public Sub vettoreortogonale(ByVal v() As Double, ByVal vor() As Double)
        vor(0) = -v(1)
        vor(1) = v(0)
    End Sub

    ''' <summary>
    ''' Angle of v from the x axis, in radians, between -pi and pi.
    ''' </summary>
    Public Function angolo_vettore_(ByVal v() As Double) As Double
        angolo_vettore_ = Math.Atan2(v(1), v(0))
    End Function

    Public Function Lunghezza_Segmento_Piano_(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Lunghezza_Segmento_Piano_ = Math.Sqrt((x2 - x1) ^ 2 + (y2 - y1) ^ 2)
    End Function

    ''' <summary>
    ''' 1 when the point (xp, yp) lies within toll of the segment from (x1, y1) to (x2, y2), ends
    ''' included, else 0.
    ''' </summary>
    Public Function puntosusegmento_(ByVal xp As Double, ByVal yp As Double, ByVal x1 As Double, ByVal y1 As Double,
                                     ByVal x2 As Double, ByVal y2 As Double, ByVal toll As Double) As Integer
        Dim t As Double = 0
        Dim l2 As Double = (x2 - x1) ^ 2 + (y2 - y1) ^ 2
        ' t is the position of the foot of the perpendicular, 0 at the start and 1 at the end,
        ' held within the segment.
        If l2 > 0 Then t = Math.Max(0, Math.Min(1, ((xp - x1) * (x2 - x1) + (yp - y1) * (y2 - y1)) / l2))
        If Lunghezza_Segmento_Piano_(xp, yp, x1 + t * (x2 - x1), y1 + t * (y2 - y1)) <= toll Then Return 1
        Return 0
    End Function

End Module
End Namespace
