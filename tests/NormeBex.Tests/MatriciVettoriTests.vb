Imports NUnit.Framework
Imports NormeBex.matrici.Matrici_cond
Imports NormeBex.MatUli.Matrici_ulisse_cond
Imports NormeBex.v3d.VettoriSpazio_cond

' J15 and J16: matrix and space-vector utilities.
<TestFixture>
Public Class MatriciVettoriTests
    ' det 18; needs a row swap for LU: see Sistema.
    Private Shared ReadOnly A3 As Double(,) = {{2, 1, 0}, {1, 3, 1}, {0, 1, 4}}

    ' The 3x3 block of m starting at primo, times A3, rounded.
    Private Shared Function PerA3(ByVal m As Double(,), ByVal primo As Integer) As Double(,)
        Dim p(2, 2) As Double
        For i As Integer = 0 To 2
            For j As Integer = 0 To 2
                For k As Integer = 0 To 2 : p(i, j) += A3(i, k) * m(k + primo, j + primo) : Next
                p(i, j) = Math.Round(p(i, j), 9) + 0.0
            Next
        Next
        Return p
    End Function

    Private Shared ReadOnly Identita As Double(,) = {{1, 0, 0}, {0, 1, 0}, {0, 0, 1}}

    '---------------------------------------------------------------- J15

    <TestCase(0)>
    <TestCase(1)>
    Public Sub DeterminanteEInversa3(ByVal primo As Integer)
        Dim m(primo + 2, primo + 2), inv(primo + 2, primo + 2) As Double
        For i As Integer = 0 To 2
            For j As Integer = 0 To 2 : m(i + primo, j + primo) = A3(i, j) : Next
        Next
        Assert.AreEqual(18, Matrice_determinante3_(m, primo), 0.000000001)
        Assert.AreEqual(1, Matrice_inversa3_(m, inv, primo))
        Assert.AreEqual(Identita, PerA3(inv, primo))
    End Sub

    <Test>
    Public Sub InversaDiUnaMatriceSingolare()
        Dim s As Double(,) = {{1, 2, 3}, {2, 4, 6}, {1, 1, 1}}
        Dim inv(2, 2) As Double
        inv(0, 0) = 7
        Assert.AreEqual(0, Matrice_inversa3_(s, inv))
        Assert.AreEqual(7, inv(0, 0))
    End Sub

    <Test>
    Public Sub ProdottiEComplemento()
        Dim v As Double() = {1, 2, 3}, w(2) As Double
        Matrice_matricepervettore(A3, v, w)
        Assert.AreEqual({4.0, 10.0, 14.0}, w)
        Assert.AreEqual(5, Matrice_rigapercolonna_(A3, A3, 1, 0))
        Assert.AreEqual(-4, Matrice_complementoalgebrico3_(A3, 0, 1))
        Assert.AreEqual(11, Matrice_complementoalgebrico3_(A3, 0, 0))
        Dim b(1, 2) As Double
        Dialoghi.Azzera()
        Assert.AreEqual(0, Matrice_rigapercolonna_(A3, b, 0, 0))
        Assert.AreEqual(1, Dialoghi.Visti().Length)
    End Sub

    <Test>
    Public Sub Azzeramenti()
        Dim d(2, 1) As Double, i3(1, 1, 1) As Integer, s(1) As String, vi As Integer() = {1, 2, 3, 4}
        azzera(d, 5)
        Assert.AreEqual({{5.0, 5.0}, {5.0, 5.0}, {5.0, 5.0}}, d)
        Matrice_azzeramatrice_double(d, 1, 1, 1)
        Assert.AreEqual({{5.0, 5.0}, {5.0, 0.0}, {5.0, 5.0}}, d)
        azzera(i3, 2)
        Matrice_azzeramatrice_3d_intero(i3, 3)
        Assert.IsTrue(i3.Cast(Of Integer).All(Function(x) x = 3))
        azzera(s)
        Assert.AreEqual({"", ""}, s)
        Matrice_azzeravettore_intero(vi, 1, 2, 9)
        Assert.AreEqual({1, 9, 9, 4}, vi)
        Matrice_azzeravettore_intero(vi, , , 9)
        Assert.AreEqual({0, 0, 0, 0}, vi)
        Dim dv As Double() = {1, 2}, copia(1) As Double
        Matrice_copiavettore_double(dv, copia)
        Matrice_azzeravettore_double(dv)
        Assert.AreEqual({0.0, 0.0, 1.0, 2.0}, dv.Concat(copia).ToArray())
    End Sub

    ' A system whose first pivot is zero, with solution (1, 2, 3).
    Private Shared Function Sistema() As Double(,)
        Return {{0, 2, 1}, {1, 1, 1}, {2, 1, 0}}
    End Function

    <Test>
    Public Sub FattorizzazioneLuESoluzione()
        Dim a As Double(,) = Sistema(), ul(2, 2) As Double, p(2) As Integer, x(2) As Double, r As Integer
        matrice_fattor_lu(0, a, ul, p, 3, r)
        Assert.AreEqual(1, r)
        Assert.AreEqual(Sistema(), a)
        matrice_fattlu_soluzione(0, ul, p, New Double() {7, 6, 4}, x, 3, r)
        Assert.AreEqual({1.0, 2.0, 3.0}, x.Select(Function(v) Math.Round(v, 9)).ToArray())
        ' In place.
        matrice_fattor_lu(0, a, a, p, 3, r)
        matrice_fattlu_soluzione(0, a, p, New Double() {7, 6, 4}, x, 3, r)
        Assert.AreEqual({1.0, 2.0, 3.0}, x.Select(Function(v) Math.Round(v, 9)).ToArray())
        ' A null column stops the factorisation; a null last pivot stops the solution.
        Dialoghi.Azzera()
        matrice_fattor_lu(0, New Double(,) {{0, 1, 2}, {0, 3, 4}, {0, 5, 6}}, ul, p, 3, r)
        Assert.AreEqual(0, r)
        matrice_fattor_lu(0, New Double(,) {{1, 2, 3}, {2, 4, 6}, {1, 1, 1}}, ul, p, 3, r)
        matrice_fattlu_soluzione(0, ul, p, New Double() {1, 1, 1}, x, 3, r)
        Assert.AreEqual(0, r)
        Assert.AreEqual({"ERRORE !", "MIDEVAN"}, Dialoghi.Visti())
    End Sub

    <Test>
    Public Sub InverseDaLuEIterativa()
        Dim ul(2, 2), inv(2, 2), y(3, 3), z(3, 3) As Double, p(2) As Integer, r As Integer
        matrice_fattor_lu(0, A3, ul, p, 3, r)
        matrice_inversadalu(ul, p, 3, inv, y, z, r)
        Assert.AreEqual(1, r)
        Assert.AreEqual(Identita, PerA3(inv, 0))
        ' Pivots from rows 1 and 2: swaps at both steps.
        Dim b As Double(,) = {{1, 1, 0}, {4, 3, 0}, {2, 0, 2}}, invb(2, 2) As Double
        matrice_fattor_lu(0, b, ul, p, 3, r)
        matrice_inversadalu(ul, p, 3, inv, y, z, r)
        Assert.AreEqual({1, 2}, {p(0), p(1)})
        For i As Integer = 0 To 2
            For j As Integer = 0 To 2
                For k As Integer = 0 To 2 : invb(i, j) += inv(i, k) * b(k, j) : Next
                invb(i, j) = Math.Round(invb(i, j), 9) + 0.0
            Next
        Next
        Assert.AreEqual(Identita, invb)
        Dim esatta(2, 2), xk(2, 2), x0(2, 2), rr(2, 2) As Double
        Matrice_inversa3_(A3, esatta)
        For i As Integer = 0 To 2
            For j As Integer = 0 To 2 : xk(i, j) = esatta(i, j) * 1.05 : Next
        Next
        matrice_inversaiterativadamatriceapprossimata(A3, xk, 3, 20, 0.0000000001, x0, rr, r)
        Assert.AreEqual(1, r)
        Assert.AreEqual(Identita, PerA3(xk, 0))
        For i As Integer = 0 To 2
            For j As Integer = 0 To 2 : xk(i, j) = esatta(i, j) * 1.5 : Next
        Next
        matrice_inversaiterativadamatriceapprossimata(A3, xk, 3, 2, 0.0000000001, x0, rr, r)
        Assert.AreEqual(0, r)
    End Sub

    '---------------------------------------------------------------- J16

    <Test>
    Public Sub ProdottiEVersori()
        Dim u As Double() = {1, 2, 3}, t(2) As Double
        Assert.AreEqual(32, ProdottoScalareSpazio_(u, New Double() {4, 5, 6}))
        ProdottoVettorialeSpazio(New Double() {1, 0, 0}, New Double() {0, 1, 0}, t)
        Assert.AreEqual({0.0, 0.0, 1.0}, t)
        ProdottoVettorialeDaPunti(New Double() {1, 1, 1}, New Double() {2, 1, 1}, New Double() {1, 2, 1}, t)
        Assert.AreEqual({1.0, 1.0, 2.0}, t)
        Dim v As Double() = {3, 4, 0}, piccolo As Double() = {0.00001, 0, 0}
        VersoreDaVettoreSpazio(v)
        VersoreDaVettoreSpazio(piccolo)
        Assert.AreEqual({0.6, 0.8, 0.0}, v)
        Assert.AreEqual(0.00001, piccolo(0))
        Assert.AreEqual(Math.Sqrt(0.5), CosenoTraDueVettoriSpazio_(New Double() {1, 0, 0}, New Double() {1, 1, 0}), 0.000000001)
        Assert.AreEqual(0, CosenoTraDueVettoriSpazio_(piccolo, u))
    End Sub

    <Test>
    Public Sub FissaLunghezza()
        Dim v As Double() = {3, 4, 0}, nullo(2) As Double, r As Integer
        fissa_lunghezza_vettore_spazio(v, 10, r)
        Assert.AreEqual({6.0, 8.0, 0.0}, v)
        Assert.AreEqual(1, r)
        fissa_lunghezza_vettore_spazio(v, -5, r)
        Assert.AreEqual({-3.0, -4.0, 0.0}, v)
        fissa_lunghezza_vettore_spazio(nullo, 10, r)
        Assert.AreEqual(0, r)
        Assert.AreEqual({0.0, 0.0, 0.0}, nullo)
    End Sub

    <Test>
    Public Sub PianiERette()
        Dim a, b, c, d As Double
        Dim p1 As Double() = {0, 0, 5}, p2 As Double() = {1, 0, 5}, p3 As Double() = {0, 1, 5}
        PianoDaTrePunti(p1, p2, p3, a, b, c, d)
        Assert.AreEqual({0.0, 0.0, -1.0, 5.0}, {a, b, c, d})
        Dim pi(2) As Double, r As Integer = 1
        IntersezioneRettaPianoDaPunti(p1, p2, p3, New Double() {1, 2, 0}, New Double() {1, 2, 1}, pi, r)
        Assert.AreEqual(1, r)
        Assert.AreEqual({1.0, 2.0, 5.0}, pi)
        IntersezioneRettaPianoDaPunti(p1, p2, p3, New Double() {0, 0, 0}, New Double() {1, 0, 0}, pi, r)
        Assert.AreEqual(0, r)
        Assert.AreEqual(p1, pi)
    End Sub

    <Test>
    Public Sub IntersezioneSegmentoPiano()
        Dim x, y, z As Double
        Assert.AreEqual(1, IntersezioneSegmentoPiano_(0, 0, 0, 0, 0, 2, 0, 0, 1, -1, x, y, z))
        Assert.AreEqual({0.0, 0.0, 1.0}, {x, y, z})
        Assert.AreEqual(-1, IntersezioneSegmentoPiano_(0, 0, 0, 0, 0, 2, 0, 0, 1, -3, x, y, z))
        Assert.AreEqual(3.0, z)
        Assert.AreEqual(0, IntersezioneSegmentoPiano_(0, 0, 0, 1, 0, 0, 0, 0, 1, -1, x, y, z))
    End Sub

    <Test>
    Public Sub CambioDiRiferimento()
        Dim u As Double() = {0, 1, 0}, v As Double() = {-1, 0, 0}, w As Double() = {0, 0, 1}
        Dim x0 As Double = 1, y0 As Double = 3, z0 As Double = 0, x1, y1, z1 As Double
        CambiaSistRifSpazio(u, v, w, 1, 1, 0, 0, x0, y0, z0, x1, y1, z1)
        Assert.AreEqual({2.0, 0.0, 0.0}, {x1, y1, z1})
        x0 = 0 : y0 = 0
        CambiaSistRifSpazio(u, v, w, 1, 1, 0, 1, x0, y0, z0, x1, y1, z1)
        Assert.AreEqual({1.0, 3.0, 0.0}, {x0, y0, z0})
    End Sub
End Class
