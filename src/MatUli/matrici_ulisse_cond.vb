' Solves square linear systems and inverts square matrices in double precision. matrice_fattor_lu
' factors a block that starts at row and column pi into one combined LU array with partial
' pivoting and a list of pivot rows. matrice_fattlu_soluzione then replays those swaps and
' substitutions on a right-hand side, and matrice_inversadalu turns the same factors into a full
' inverse. matrice_inversaiterativadamatriceapprossimata refines an approximate inverse by
' repeated products. Failures are reported through the ByRef ritorno flag, 1 for success and 0 for
' failure; the factorization and the solve also show a message box.
Imports NormeBex.generali.Module1_private
Imports NormeBex.matrici.Matrici_cond

Namespace MatUli
Public Module Matrici_ulisse_cond
    ''' <summary>
    ''' Threshold below which a pivot or diagonal value counts as zero in the factorization and in
    ''' matrice_inversadalu.
    ''' </summary>
    Private Const Nullo_muc As Double = 10 ^ -6
    ''' <summary>
    ''' Title shown on most of the singular-system message boxes.
    ''' </summary>
    Private TITOLOPROG As String = "MIDEVAN"


    ''' <summary>
    ''' Returns 1 when the indices match and 0 otherwise, which lets callers add or subtract the
    ''' identity element by element.
    ''' </summary>
    Public Function kronecker_(ByVal i As Integer, ByVal j As Integer) As Double

        If (i = j) Then
            kronecker_ = 1
        Else
            kronecker_ = 0
        End If

    End Function
    ''' <summary>
    ''' Writes the first nr entries of vettore into column col of matrice, rows 0 to nr-1, so
    ''' vettore needs at least nr entries.
    ''' </summary>
    Public Sub matrice_copiacolonnasuvettore(ByVal vettore() As Double, ByVal matrice(,) As Double, ByVal col As Integer, _
                                           ByVal nr As Integer)

        Dim i As Integer
        For i = 0 To nr - 1
            matrice(i, col) = vettore(i)
        Next i

    End Sub

    ''' <summary>
    ''' Copies the nr-by-nr top-left block of mori into mdest, starting at index 0. It is used to
    ''' snapshot the current iterate before products overwrite it.
    ''' </summary>
    Public Sub matrice_copiaquadrata(ByVal mori(,) As Double, ByVal mdest(,) As Double, ByVal nr As Integer)
        Dim i, j As Integer

        For i = 0 To nr - 1
            For j = 0 To nr - 1
                mdest(i, j) = mori(i, j)
            Next j
        Next i

    End Sub
    ''' <summary>
    ''' Factors the nr-by-nr block of mf_A starting at (pi, pi) in mf_UL. On success the upper
    ''' triangle, including the diagonal, holds U, the entries below hold the elimination
    ''' multipliers, and mf_P(i) records the row swapped with row i at step i. Example with pi 0 and
    ''' A = [[1,2],[3,4]]: column 0 picks row 1, so P(0)=1 and the rows swap to [[3,4],[1,2]]. The
    ''' multiplier 1/3 goes to UL(1,0), and UL(1,1) becomes 2 - 4/3 = 2/3.
    ''' </summary>
    Public Sub matrice_fattor_lu(ByVal pi As Integer, _
                                  ByVal mf_A(,) As Double, ByVal mf_UL(,) As Double, ByVal mf_P() As Integer, _
                                  ByVal mf_nr As Integer, ByRef ritorno As Integer)

        Dim i, k, indice_pivot As Integer
        Dim Pivot, Pivot_a11 As Double
        ritorno = 1
        ' Detects whether mf_A and mf_UL are the same array. Writing 1 into one and 2 into the
        ' other leaves them unequal only when they are distinct, and only then is the block copied
        ' into mf_UL. Either way the saved element is restored.
        Pivot_a11 = mf_A(pi, pi)
        mf_A(pi, pi) = 1
        mf_UL(pi, pi) = 2

        If (mf_A(pi, pi) <> mf_UL(pi, pi)) Then
            mf_A(pi, pi) = Pivot_a11
            matrice_copiamatricequadrata(pi, mf_A, mf_UL, mf_nr)
        Else
            mf_A(pi, pi) = Pivot_a11
        End If


        ' One elimination step for each column except the last, which has nothing below its
        ' diagonal. The last diagonal element is checked only by the solve.
        For i = pi To mf_nr + pi - 2

            Pivot = 0
            ' Partial pivoting takes the row with the largest absolute value in column i at or
            ' below the diagonal. On ties the first such row wins, because the test is strict.
            For k = i To mf_nr + pi - 1
                If (System.Math.Abs(mf_UL(k, i)) > Pivot) Then
                    indice_pivot = k
                    Pivot = System.Math.Abs(mf_UL(k, i))
                End If
            Next k

            ' When even the best pivot is under Nullo_muc, the column is numerically zero from the
            ' diagonal down. The factorization then stops with ritorno 0 and mf_UL only partly
            ' reduced.
            If ((System.Math.Abs(Pivot)) < Nullo_muc) Then
                MsgBox("SISTEMA SINGOLARE.", MsgBoxStyle.OkOnly, "ERRORE !")
                ritorno = 0
                Exit Sub
            End If

            mf_P(i) = indice_pivot

            ' Only columns from i onward are swapped, and multipliers already stored to the left
            ' stay in place. This matches the solve, which applies each swap just before its own
            ' elimination step.
            If (indice_pivot <> i) Then
                For k = i To mf_nr + pi - 1
                    scambio_double(mf_UL(indice_pivot, k), mf_UL(i, k))
                Next k
            End If

            For k = i + 1 To mf_nr + pi - 1
                ' Entries below 1e-8 are treated as already eliminated: the multiplier is stored
                ' as 0 and the row is left alone.
                If ((System.Math.Abs(mf_UL(k, i))) > 0.00000001) Then
                    Pivot = mf_UL(k, i) / mf_UL(i, i)
                    mf_UL(k, i) = Pivot
                    For j = i + 1 To mf_nr + pi - 1
                        mf_UL(k, j) = mf_UL(k, j) - Pivot * mf_UL(i, j)
                    Next j
                Else
                    mf_UL(k, i) = 0
                End If
            Next k

            If (mf_UL(i, i) = 0) Then
                MsgBox("SISTEMA SINGOLARE.", MsgBoxStyle.Critical, TITOLOPROG)
                ritorno = 0
                Exit Sub
            End If
        Next i

    End Sub
    ''' <summary>
    ''' Solves A·x = b from the output of matrice_fattor_lu, given the same pi and mf_nr, and
    ''' overwrites mf_b with the permuted, forward-reduced right-hand side. Continuing the factor
    ''' example with b = [5, 11]: the swap gives [11, 5], then b(1) = 5 - 11/3 = 4/3. Back
    ''' substitution gives x(1) = (4/3)/(2/3) = 2 and x(0) = (11 - 4·2)/3 = 1.
    ''' </summary>
    Public Sub matrice_fattlu_soluzione(ByVal pi As Integer, ByVal mf_UL(,) As Double, ByVal mf_P() As Integer, _
                                     ByVal mf_b() As Double, ByVal mf_x() As Double, ByVal mf_nr As Integer, ByRef ritorno As Integer)

        Dim i, j As Integer

        'soluzione del sistema
        '----------------------

        ritorno = 1
        ' sostituzioni avanti
        For i = pi To mf_nr + pi - 2
            ' Each swap and reduction uses the pivot row recorded at step i, in the
            ' factorization's order, so the multipliers in column i line up with the rows they
            ' were computed for.
            If (mf_P(i) <> i) Then
                scambio_double(mf_b(mf_P(i)), mf_b(i))
            End If
            For j = i + 1 To mf_nr + pi - 1
                mf_b(j) = mf_b(j) - mf_b(i) * mf_UL(j, i)
            Next j
        Next i

        ' sostituzioni indietro

        If ((mf_nr) > 0) Then
            ' The factorization never checks the last diagonal element, so an exact zero there is
            ' caught here before the division.
            If (mf_UL(mf_nr + pi - 1, mf_nr + pi - 1) = 0) Then
                MsgBox("SISTEMA SINGOLARE.", MsgBoxStyle.Exclamation, TITOLOPROG)
                ritorno = 0
                Exit Sub
            End If
            mf_x(mf_nr + pi - 1) = mf_b(mf_nr + pi - 1) / mf_UL(mf_nr + pi - 1, mf_nr + pi - 1)
        End If

        ' Back substitution runs upward from the second-to-last row, and each x(i) uses the
        ' already computed x(j) for j > i.
        For i = mf_nr + pi - 2 To pi Step -1
            If (mf_UL(i, i) = 0) Then
                MsgBox("SISTEMA SINGOLARE.", MsgBoxStyle.Exclamation, TITOLOPROG)
                ritorno = 0
                Exit Sub
            End If
            mf_x(i) = 0
            For j = i + 1 To mf_nr + pi - 1
                mf_x(i) = mf_x(i) + mf_UL(i, j) * mf_x(j)
            Next j
            mf_x(i) = (mf_b(i) - mf_x(i)) / mf_UL(i, i)
        Next i

    End Sub
    Public Sub matrice_copiavettoresucolonna(ByVal matrice(,) As Double, ByVal vettore() As Double, ByVal pcol As Integer, _
                                        ByVal nrig As Integer)

        Dim i As Integer
        For i = 0 To nrig - 1
            matrice(i, pcol) = vettore(i)
        Next i

    End Sub
    ''' <summary>
    ''' Inverse from the LU factors as U⁻¹ · L⁻¹ · P, the row swaps taken in the solve's order.
    ''' Indices are 0-based here, whatever pi the factorization used. y and z are workspaces. The
    ''' clearing call treats mf_nr as an inclusive index, so they need indices up to mf_nr.
    ''' </summary>
    Public Sub matrice_inversadalu(ByVal mf_UL(,) As Double, ByVal mf_P() As Integer, ByVal mf_nr As Integer, _
                                    ByVal mf_Ainv(,) As Double, ByVal y(,) As Double, ByVal z(,) As Double, ByRef ritorno As _
                                    Integer)
        Dim i, j, k As Integer

        ritorno = 1

        Matrice_azzeramatrice_double(y, mf_nr, mf_nr, 0)
        For j = 0 To mf_nr - 1
            y(j, j) = 1
        Next j
        ' y = L⁻¹ · P, built as the solve does: for each step k, rows k and mf_P(k) are swapped,
        ' then the rows below k are reduced with the multipliers of column k.
        For k = 0 To mf_nr - 2
            For j = 0 To mf_nr - 1
                ' Each column j is swapped and reduced on its own, which gives the same result as
                ' whole-row operations. When mf_P(k) equals k, the swap changes nothing.
                scambio_double(y(mf_P(k), j), y(k, j))
                For i = k + 1 To mf_nr - 1
                    y(i, j) = y(i, j) - mf_UL(i, k) * y(k, j)
                Next i
            Next j
        Next k

        Matrice_azzeramatrice_double(z, mf_nr, mf_nr, 0)
        ' z becomes U⁻¹ column by column. For column j the rows run from j up to 0, and each entry
        ' solves U(i,i)·z(i,j) = δ(i,j) − Σ U(i,k)·z(k,j) for k from i+1 to j. Entries below the
        ' diagonal stay zero from the clearing.
        For j = 0 To mf_nr - 1
            For i = j To 0 Step -1
                For k = i + 1 To j
                    z(i, j) = z(i, j) - mf_UL(i, k) * z(k, j)
                Next k
                ' A near-zero diagonal ends the routine with ritorno 0 and no message, leaving
                ' mf_Ainv unchanged.
                If ((System.Math.Abs(mf_UL(i, i))) < Nullo_muc) Then
                    ritorno = 0
                    Exit Sub
                End If
                z(i, j) = (z(i, j) + kronecker_(i, j)) / mf_UL(i, i)
            Next i
        Next j

        ' mf_Ainv must be a different array from z and y, because the product clears each output
        ' element before summing.
        matrice_prodottodimatriciquadrate(z, y, mf_Ainv, mf_nr)

    End Sub
    ''' <summary>
    ''' Refines the approximate inverse passed in mf_xk1 with the step X ← X + X·(I − A·X) and
    ''' returns the result in mf_xk1; mf_xk0 and mf_R are workspaces. Scalar example with A = 2 and
    ''' X = 0.4: the residual 1 − 0.8 = 0.2 gives X = 0.4 + 0.4·0.2 = 0.48. The next residual is
    ''' 0.04, giving X = 0.4992.
    ''' </summary>
    Public Sub matrice_inversaiterativadamatriceapprossimata(ByVal mf_A(,) As Double, _
                                                           ByVal mf_xk1(,) As Double, _
                                                           ByVal mf_nr As Integer, _
                                        ByVal maxcicli As Integer, ByVal errore As Double, _
                                         ByVal mf_xk0(,) As Double, ByVal mf_R(,) As Double, ByRef ritorno As Integer)

        Dim cicli, irig, icol, primoerr As Integer

        ritorno = 1

        For cicli = 0 To maxcicli - 1
            ' The snapshot is required because the product routine cannot write into one of its
            ' own inputs.
            matrice_copiaquadrata(mf_xk1, mf_xk0, mf_nr)
            matrice_prodottodimatriciquadrate(mf_A, mf_xk0, mf_R, mf_nr)
            For irig = 0 To mf_nr - 1
                For icol = 0 To mf_nr - 1
                    mf_R(irig, icol) = kronecker_(irig, icol) - mf_R(irig, icol)
                Next icol
            Next irig

            matrice_prodottodimatriciquadrate(mf_xk0, mf_R, mf_xk1, mf_nr)
            matrice_sommadimatriciquadrate(mf_xk1, mf_xk0, mf_xk1, mf_nr)

            ' Convergence test: X·A must match the identity element by element within errore.
            matrice_prodottodimatriciquadrate(mf_xk1, mf_A, mf_R, mf_nr)

            primoerr = 0
            For irig = 0 To mf_nr - 1
                For icol = 0 To mf_nr - 1
                    If ((System.Math.Abs(mf_R(irig, icol) - kronecker_(irig, icol))) > errore) Then
                        primoerr = 1
                        Exit For
                    End If
                Next icol
                If (primoerr = 1) Then
                    Exit For
                End If
            Next irig

            If (primoerr = 0) Then
                Exit Sub
            End If
        Next cicli
        ' Reached only when maxcicli rounds pass without meeting the tolerance, including when
        ' maxcicli is zero or less. mf_xk1 then holds the last iterate.
        ritorno = 0
    End Sub
    ''' <summary>
    ''' Computes vetdest = matrice · vetori over the first nr rows and columns. vetdest must be a
    ''' different array from vetori, since each entry is zeroed before the sum reads the input.
    ''' </summary>
    Public Sub matrice_matricequadratapervettore(ByVal matrice(,) As Double, ByVal vetori() As Double, _
                                          ByVal vetdest() As Double, ByVal nr As Integer)

        Dim irig, icol As Integer

        For irig = 0 To nr - 1
            vetdest(irig) = 0
            For icol = 0 To nr - 1
                vetdest(irig) = vetdest(irig) + matrice(irig, icol) * vetori(icol)
            Next icol
        Next irig

    End Sub
    ''' <summary>
    ''' Computes mp = m1 · m2 for nr-by-nr blocks from index 0. mp must not share storage with m1 or
    ''' m2, because each mp(i,j) is reset to 0 before the products that would read it.
    ''' </summary>
    Public Sub matrice_prodottodimatriciquadrate(ByVal m1(,) As Double, ByVal m2(,) As Double, ByVal mp(,) As Double, ByVal nr As Integer)
        Dim i, j, k As Integer

        For i = 0 To nr - 1
            For j = 0 To nr - 1
                mp(i, j) = 0
                For k = 0 To nr - 1
                    mp(i, j) = mp(i, j) + m1(i, k) * m2(k, j)
                Next k
            Next j
        Next i

    End Sub
    ''' <summary>
    ''' The sum is element by element, so mdest may be the same array as an input, as the iterative
    ''' inverse relies on.
    ''' </summary>
    Public Sub matrice_sommadimatriciquadrate(ByVal m1(,) As Double, ByVal m2(,) As Double, ByVal mdest(,) As Double, _
                          ByVal nrig As Integer)

        Dim irig, icol As Integer

        For irig = 0 To nrig - 1
            For icol = 0 To nrig - 1
                mdest(irig, icol) = m1(irig, icol) + m2(irig, icol)
            Next icol
        Next irig
    End Sub
    ''' <summary>
    ''' Copies the nrig-by-nrig block starting at (pi, pi), the layout the LU routines use.
    ''' </summary>
    Public Sub matrice_copiamatricequadrata(ByVal pi As Integer, ByVal origine(,) As Double, ByVal destinazione(,) As Double, _
                           ByVal nrig As Integer)

        Dim irig, icol As Integer

        For irig = pi To nrig + pi - 1
            For icol = pi To nrig + pi - 1
                destinazione(irig, icol) = origine(irig, icol)
            Next icol
        Next irig
    End Sub

End Module
End Namespace
