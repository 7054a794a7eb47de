' Array helpers for the matrix code. Fill routines set every element, or a chosen range, of
' integer, double and string arrays to a value; alongside them are a vector copy, explicit 3-by-3
' cofactor, determinant and inverse routines, and row-by-column and matrix-vector products. The
' 3-by-3 routines chain together: Matrice_inversa3_ gets the determinant from
' Matrice_determinante3_, which expands along a row with Matrice_complementoalgebrico3_, and then
' divides each cofactor by it. Most routines take their extents from the array bounds, and the
' optional primoindice shifts the first index of the block used.
Imports NormeBex.generali.Module1_private
Imports System.Math


Namespace matrici
Public Module Matrici_cond

    ''' <summary>
    ''' Sets every element of the three-dimensional integer array, over its full bounds, to valore.
    ''' </summary>
    Public Sub Matrice_azzeramatrice_3d_intero(ByVal matrice(,,) As Integer, Optional ByVal valore As Integer = 0)
        Dim i, j, k As Integer
        For i = LBound(matrice, 1) To UBound(matrice, 1)
            For j = LBound(matrice, 2) To UBound(matrice, 2)
                For k = LBound(matrice, 3) To UBound(matrice, 3)
                    matrice(i, j, k) = valore
                Next k
            Next j
        Next i
    End Sub
    ''' <summary>
    ''' Clears every element of the vector over its full bounds.
    ''' </summary>
    Public Sub Matrice_azzeravettore_double(ByVal vettore() As Double)
        Dim i As Integer
        For i = LBound(vettore, 1) To UBound(vettore, 1)
            vettore(i) = 0
        Next i
    End Sub
    ''' <summary>
    ''' An inizio of -999 means the whole array, and valore is then forced to 0 whatever the caller
    ''' passed. If inizio is given but fine is left at -999, the loop from inizio down to -999 runs
    ''' no times for any inizio above -999.
    ''' </summary>
    Public Sub Matrice_azzeravettore_intero(ByVal vettore() As Integer, Optional ByVal inizio As Integer = -999, Optional ByVal fine As Integer = -999, Optional ByVal valore As Integer = 0)
        Dim i As Integer
        If inizio = -999 Then
            inizio = LBound(vettore, 1)
            fine = UBound(vettore, 1)
            valore = 0
        End If
        For i = inizio To fine
            vettore(i) = valore
        Next i
    End Sub
    ''' <summary>
    ''' The copy runs over the source's bounds, so vetdes needs at least those indices.
    ''' </summary>
    Public Sub Matrice_copiavettore_double(ByVal vetori() As Double, ByVal vetdes() As Double)
        Dim i As Integer
        For i = LBound(vetori) To UBound(vetori)
            vetdes(i) = vetori(i)
        Next i
    End Sub


    ''' <summary>
    ''' nr and nc are the last row and column cleared, inclusive, and default to the upper bounds.
    ''' With nr 3 and primoindice 0, rows 0 to 3 are cleared, so the array must reach index nr.
    ''' </summary>
    Public Sub Matrice_azzeramatrice_double(ByVal matrice(,) As Double, Optional ByVal nr As Integer = -1, Optional ByVal nc As Integer = -1, Optional ByVal primoindice As Integer = 0)
        Dim irig, icol As Integer

        If nr = -1 Then nr = UBound(matrice, 1)
        If nc = -1 Then nc = UBound(matrice, 2)

        For irig = primoindice To nr
            For icol = primoindice To nc
                matrice(irig, icol) = 0
            Next icol
        Next irig
    End Sub
    ''' <summary>
    ''' Cofactor of element (rig, col) in the 3-by-3 block starting at primoindice. The 2-by-2 minor
    ''' is gathered by skipping that row and column, then its determinant is taken and its sign set
    ''' by the parity of the 1-based positions.
    ''' </summary>
    Public Function Matrice_complementoalgebrico3_(ByVal mt1(,) As Double, _
                                                 ByVal rig As Integer, _
                                                  ByVal col As Integer, _
                                          Optional ByVal primoindice As Integer = 0) As Double

        Dim i, j, nrminori As Integer
        Dim uplimit As Integer
        Dim Complementoalgebrico3_ As Double
        Dim sottodeterminante(,) As Double

        uplimit = primoindice + 2

        ReDim sottodeterminante(1, 1)
        nrminori = -1
        For i = primoindice To uplimit
            If (i = rig) Then Continue For
            nrminori += 1
            j = -1
            For n = primoindice To uplimit
                If (n = col) Then Continue For
                j += 1
                sottodeterminante(nrminori, j) = mt1(i, n)
            Next n
        Next i

        ' Converts to 1-based positions within the block. For rig 0, col 1 and primoindice 0 the
        ' sum is 3, which is odd, so the minor is negated.
        rig = rig + 1 - primoindice
        col = col + 1 - primoindice

        Complementoalgebrico3_ = sottodeterminante(0, 0) * sottodeterminante(1, 1) - sottodeterminante(0, 1) * sottodeterminante(1, 0)
        If ((rig + col) Mod 2) Then
            Complementoalgebrico3_ = -Complementoalgebrico3_
        End If

        Return Complementoalgebrico3_

    End Function

    ''' <summary>
    ''' Laplace expansion along array row 1: the sum of each element in that row times its cofactor.
    ''' </summary>
    Public Function Matrice_determinante3_(ByVal mt1(,) As Double, ByVal Optional primoindice As Integer = 0) As Double
        Dim i As Integer
        Dim uplimit As Integer
        Dim elemento0, Determinante_ As Double

        uplimit = primoindice + 2

        Determinante_ = 0
        For i = primoindice To uplimit
            elemento0 = mt1(1, i)
            Determinante_ += elemento0 * Matrice_complementoalgebrico3_(mt1, 1, i, primoindice)
        Next i
        Return Determinante_
    End Function

    ''' <summary>
    ''' Inverse as adjugate over determinant. Returns 1 on success, or 0 with mt2 untouched when the
    ''' determinant's magnitude is below 1e-20.
    ''' </summary>
    Public Function Matrice_inversa3_(ByVal mt1(,) As Double, ByVal mt2(,) As Double, Optional ByVal primoindice As Integer = 0) As Integer
        Dim i, j, uplimit, ritorno As Integer
        Dim determ As Double

        uplimit = primoindice + 2

        ritorno = 1
        determ = Matrice_determinante3_(mt1, primoindice)
        If (Abs(determ) < 0.00000000000000000001) Then
            ritorno = 0
        Else
            For i = primoindice To uplimit
                For j = primoindice To uplimit
                    ' The indices are transposed because the inverse's element (j, i) is cofactor
                    ' (i, j) over the determinant. For diag(2,2,2) the determinant is 8 and each
                    ' diagonal cofactor is 4, giving 0.5.
                    mt2(j, i) = Matrice_complementoalgebrico3_(mt1, i, j, primoindice) / determ
                Next j
            Next i
        End If
        Return ritorno
    End Function
    ''' <summary>
    ''' Dot product of row rig of mt1 with column col of mt2, from primoindice to the upper bound of
    ''' mt1's second dimension. When that bound differs from mt2's first upper bound, a message is
    ''' shown and 0 is returned.
    ''' </summary>
    Public Function Matrice_rigapercolonna_(ByVal mt1(,) As Double, ByVal mt2(,) As Double, ByVal rig As Integer, ByVal col As Integer, Optional ByVal primoindice As Integer = 0) As Double
        Dim i As Integer

        Dim Rigapercolonna_ As Double = 0

        If UBound(mt1, 2) <> UBound(mt2, 1) Then
            MsgBox("Errore grave in Matrice_rigapercolonna_ !", MsgBoxStyle.Critical)
            Return Rigapercolonna_
        End If

        For i = primoindice To UBound(mt1, 2)
            Rigapercolonna_ = Rigapercolonna_ + (mt1(rig, i) * mt2(i, col))
        Next i

        Return Rigapercolonna_
    End Function
    ''' <summary>
    ''' Computes vt2 = mt1 · vt1 over mt1's bounds from primoindice. The two counters advance in
    ''' step with i and j, so vt1 needs indices up to mt1's second upper bound and vt2 up to its
    ''' first.
    ''' </summary>
    Public Sub Matrice_matricepervettore(ByVal mt1(,) As Double, ByVal vt1() As Double, ByVal vt2() As Double, Optional ByVal primoindice As Integer = 0)
        Dim i, j, topvt1, topvt2 As Integer

        topvt2 = primoindice - 1
        For i = primoindice To UBound(mt1, 1)
            topvt2 += 1
            vt2(topvt2) = 0
            topvt1 = primoindice - 1
            For j = primoindice To UBound(mt1, 2)
                topvt1 += 1
                vt2(topvt2) += mt1(i, j) * vt1(topvt1)
            Next j
        Next i

    End Sub
    ''' <summary>
    ''' The azzera overloads set every element of a one-, two- or three-dimensional Double, Integer
    ''' or String array, over its full bounds, to the given value; the numeric ones default to 0.
    ''' </summary>
    Public Sub azzera(ByVal mat() As Double, Optional ByVal valore As Double = 0)
        Dim i As Integer
        For i = LBound(mat, 1) To UBound(mat, 1)
            mat(i) = valore
        Next i
    End Sub

    Public Sub azzera(ByVal mat(,) As Double, Optional ByVal valore As Double = 0)
        Dim i, j As Integer
        For i = LBound(mat, 1) To UBound(mat, 1)
            For j = LBound(mat, 2) To UBound(mat, 2)
                mat(i, j) = valore
            Next j
        Next i
    End Sub

    Public Sub azzera(ByVal mat(,,) As Double, Optional ByVal valore As Double = 0)
        Dim i, j, k As Integer
        For i = LBound(mat, 1) To UBound(mat, 1)
            For j = LBound(mat, 2) To UBound(mat, 2)
                For k = LBound(mat, 3) To UBound(mat, 3)
                    mat(i, j, k) = valore
                Next k
            Next j
        Next i
    End Sub
    Public Sub azzera(ByVal mat() As Integer, Optional ByVal valore As Integer = 0)
        Dim i As Integer
        For i = LBound(mat, 1) To UBound(mat, 1)
            mat(i) = valore
        Next i
    End Sub

    Public Sub azzera(ByVal mat(,) As Integer, Optional ByVal valore As Integer = 0)
        Dim i, j As Integer
        For i = LBound(mat, 1) To UBound(mat, 1)
            For j = LBound(mat, 2) To UBound(mat, 2)
                mat(i, j) = valore
            Next j
        Next i
    End Sub

    Public Sub azzera(ByVal mat(,,) As Integer, Optional ByVal valore As Integer = 0)
        Dim i, j, k As Integer
        For i = LBound(mat, 1) To UBound(mat, 1)
            For j = LBound(mat, 2) To UBound(mat, 2)
                For k = LBound(mat, 3) To UBound(mat, 3)
                    mat(i, j, k) = valore
                Next k
            Next j
        Next i
    End Sub
    Public Sub azzera(ByVal mat() As String, Optional ByVal stringa As String = "")
        Dim i As Integer
        For i = LBound(mat, 1) To UBound(mat, 1)
            mat(i) = stringa
        Next i
    End Sub

    Public Sub azzera(ByVal mat(,) As String, Optional ByVal stringa As String = "")
        Dim i, j As Integer
        For i = LBound(mat, 1) To UBound(mat, 1)
            For j = LBound(mat, 2) To UBound(mat, 2)
                mat(i, j) = stringa
            Next j
        Next i
    End Sub

    Public Sub azzera(ByVal mat(,,) As String, Optional ByVal stringa As String = "")
        Dim i, j, k As Integer
        For i = LBound(mat, 1) To UBound(mat, 1)
            For j = LBound(mat, 2) To UBound(mat, 2)
                For k = LBound(mat, 3) To UBound(mat, 3)
                    mat(i, j, k) = stringa
                Next k
            Next j
        Next i
    End Sub


End Module
End Namespace
