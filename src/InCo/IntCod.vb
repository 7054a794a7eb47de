' Runs a small line-by-line script language read from a text file. esegui loads the lines through
' leggicodice and walks them once from top to bottom. Along the way it declares variables from
' dim/const lines, switches off the lines of whichever if/else branch is not taken, and evaluates
' assignments. Every expression passes through valutaespressione_. It substitutes constants and
' variable values, collapses parenthesised groups innermost first (applying math functions on the
' way), and leaves a flat sum and product to valutaEsprNumerisecchi_. The va1_ table is shared by
' all these methods and persists between runs, while each leggicodice call replaces the stored
' lines; failures show a message box and set ritorno to 0, which every caller checks before going
' on.
Imports NormeBex.generali.Module1_pubbliche
Imports NormeBex.generali.Module1_private
Imports System.IO

Namespace InCo
Public Class IntCod
    '
    ' Interpreta codice
    '
    Private Const TITOLOSPAZIO As String = "Interpreta codice"
    '
    '-----------------------------------------------------------------------
    ' Variabili pubbliche ====================================================
    '-----------------------------------------------------------------------
    '
    Public DIM001 As Integer = 300 ' variabili dimensionate
    Public DIM002 As Integer = 1000 ' codice
    ''' <summary>
    ''' Caps the parenthesised groups resolved in one expression; valutaespressione_ reads it on
    ''' each call, so a change applies to the next evaluation.
    ''' </summary>
    Public DIM003 As Integer = 20 ' variabili di lavoro
    ''' <summary>
    ''' Caps the operators found in one flat expression; valutaEsprNumerisecchi_ sizes its local
    ''' arrays from it on every call.
    ''' </summary>
    Public DIM004 As Integer = 20 ' variabili di lavoro
    Public DIM005 As Integer = 50 ' nr massimo di variabili stringa
    '
    Public va1_numero As Integer = 0
    ''' <summary>
    ''' These arrays are sized from DIM001 and DIM005 when the object is built, so changing those
    ''' fields later does not resize them; VB bounds are inclusive, so each holds DIM+1 entries.
    ''' Index i in every va1_ array describes the same variable, for i from 0 to va1_numero - 1.
    ''' </summary>
    Public va1_nome(DIM001) As String
    Public va1_tipo(DIM001) As Integer '0=integer, 1=double
    Public va1_lettur(DIM001) As Integer '1= solo lettura
    Public va1_locglo(DIM001) As Integer ' 0=locale  1=globale
    Public va1_valore(DIM001) As Double
    Public va1_nrostr As Integer = 0
    Public va1_nomstr(DIM005) As String
    Public va1_valstr(DIM005) As String
    ''' <summary>
    ''' Count of lines held in co1_testo, set by leggicodice and read by esegui.
    ''' </summary>
    Private co1_nrorig As Integer
    Private co1_testo(DIM002) As String
    '
    '-----------------------------------------------------------------------

    Sub esegui(ByVal NomFil As String, Optional ByVal ritorno As Integer = 1)
        ' One flag per code line: 1 means the line runs, 0 means an if block has switched it off,
        ' so the single forward pass needs no jumps.
        Dim riga(DIM002) As Integer
        Dim p1 As Integer
        Dim t2 As String = ""
        ritorno = 1
        leggicodice(NomFil, ritorno)
        If ritorno = 0 Then Exit Sub

        For p1 = 0 To (co1_nrorig - 1) : riga(p1) = 1 : Next
        Dim t1 As String
        For p1 = 0 To (co1_nrorig - 1)
            If riga(p1) = 1 Then ' solo se la riga e' attiva
                ' Lines are lowercased before parsing, so keywords, variable names and function
                ' names are all case-insensitive.
                t1 = Trim(LCase(co1_testo(p1)))
                If t1 = "exit sub" Then
                    Exit Sub
                End If
                Dim l1 As Integer = Len(t1)
                ' Lines shorter than two characters, blank ones included, are skipped without
                ' error.
                If l1 >= 2 Then
                    If Left(t1, 1) = "'" Then Continue For ' commento con apice - oppure
                    If t1 = "rem" Or l1 > 3 AndAlso Left(t1, 4) = "rem " Then Continue For
                    '
                    If l1 > 5 AndAlso Left(t1, 6) = "const " Then
                    ElseIf l1 > 3 AndAlso Left(t1, 4) = "dim " Then
                    Else
                        ' Anything other than a declaration goes on to the if and assignment
                        ' handling at label 50.
                        GoTo 50
                    End If
                    ' Declarations made from script lines are always local (last argument 0); a
                    ' non-zero ritorno means the variable was added.
                    DimVariabiledatesto(t1, ritorno, 0)
                    If ritorno <> 0 Then
                        Continue For
                    End If
                    GoTo 60
50:                 If l1 > 10 AndAlso Left(t1, 3) = "if " Then
                        ' comando di test
                        Dim p2 As Integer = InStr(t1, "then")
                        ' "then" must start at character 8 or later: in "if a=b then" it is at 8
                        ' and the condition read below is "a=b ".
                        If p2 < 8 Then GoTo 60
                        ' verifica che sia formattata bene    if ... then (8 caratteri minimo)
                        Dim testocondizione As String = Mid(t1, 4, p2 - 4)
                        'estrae il testo della condizione
                        Dim i2 As Integer = 0 ' punatore per la clausola else
                        Dim i3 As Integer = -1 ' punatore per il finesele
                        ' The first end if or endif after the if ends the scan, and the last else
                        ' seen before it is taken as the else, so blocks do not nest.
                        For p2 = p1 + 1 To (co1_nrorig - 1)
                            If Trim(LCase(co1_testo(p2))) = "else" Then
                                i2 = p2
                                Continue For
                            End If
                            If Trim(LCase(co1_testo(p2))) = "end if" Then
                                i3 = p2
                                Exit For
                            End If
                            If Trim(LCase(co1_testo(p2))) = "endif" Then
                                i3 = p2
                                Exit For
                            End If
                        Next
                        If i3 = -1 Then
                            t2 = "Non e' stato trovato l' endif di chiusura."
                            GoTo 60
                        End If
                        ' The else and end if lines are switched off so they are not later read as
                        ' unrecognised lines.
                        riga(i2) = 0 : riga(i3) = 0
                        ' p2 is reused to hold the test result, 1 for true and 0 for false.
                        p2 = valutatest_(testocondizione, ritorno)
                        If ritorno = 0 Then GoTo 60
                        If p2 = 1 Then
                            ' test vero
                            If i2 > 0 Then
                                ' True test: the lines from else through end if are switched off,
                                ' so only the then branch runs.
                                For p2 = i2 To i3 : riga(p2) = 0 : Next
                            End If
                        Else
                            ' test FALSO
                            If i2 > 0 Then i3 = i2
                            For p2 = p1 To i3 : riga(p2) = 0 : Next
                        End If
                    Else
                        ' Any other line holding "=" is an assignment; the first "=" separates
                        ' name from expression.
                        If InStr(t1, "=") > 0 Then
                            ' assegnazione di variabile
                            assegnazionevariabile(t1, ritorno)
                            If ritorno <> 0 Then Continue For
                            GoTo 60
                        Else
                            t2 = "Riga non riconosciuta."
                            GoTo 60
                        End If
                    End If
                End If
            End If
        Next
        Exit Sub
60:     ritorno = 0
        ' p1 is the zero-based index of the failing line; Str adds a leading space before it.
        t1 = "Errore alla riga" & Str(p1) & " :" & Chr(13) & co1_testo(p1)
        If t2 <> "" Then t1 = t1 & Chr(13) & Chr(13) & t2
        MsgBox(t1, MsgBoxStyle.Exclamation, TITOLOSPAZIO)
    End Sub
    ''' <summary>
    ''' Returns 1 when the comparison in testo holds and 0 otherwise. It splits testo at the
    ''' operator into a left and a right expression, evaluates each with valutaespressione_, and
    ''' compares the two with a tolerance of 0.000001.
    ''' </summary>
    Function valutatest_(ByVal testo As String, ByRef ritorno As Integer) As Integer
        ritorno = 1
        Dim p1, p2, OP As Integer
        OP = 0
        p1 = InStr(testo, ">=")
        ' p1 marks the first character of the operator and p2 its last, so the right operand
        ' starts at p2 + 1.
        If p1 > 0 Then p2 = p1 + 1 : OP = 1
        ' The first operator found is kept, the two-character ones before the one-character ones.
        If OP = 0 Then p1 = InStr(testo, "<=")
        If OP = 0 And p1 > 0 Then p2 = p1 + 1 : OP = 2
        If OP = 0 Then p1 = InStr(testo, ">")
        If OP = 0 And p1 > 0 Then p2 = p1 : OP = 3
        If OP = 0 Then p1 = InStr(testo, "<")
        If OP = 0 And p1 > 0 Then p2 = p1 : OP = 4
        If OP = 0 Then p1 = InStr(testo, "=")
        If OP = 0 And p1 > 0 Then p2 = p1 : OP = 5
        ' The test is rejected when it has no operator, when nothing follows the operator, or when
        ' nothing precedes it.
        If OP = 0 Or p2 > Len(testo) - 1 Or p1 < 2 Then
            MsgBox("Errore:" & Chr(13) & testo, MsgBoxStyle.Exclamation, "Valutazione test")
            ritorno = 0
            Return 0
        End If
        Dim sinistro, destro As Double
        sinistro = valutaespressione_(Left(testo, p1 - 1), ritorno)
        If ritorno = 0 Then Return 0

        destro = valutaespressione_(Right(testo, Len(testo) - p2), ritorno)
        If OP = 1 Then ' maggiore o uguale
            ' With the tolerance, 2.9999995 >= 3 counts as true, while > needs the left side to
            ' exceed the right by more than 0.000001.
            If sinistro > destro - 0.000001 Then Return 1
            Return 0
        End If
        If OP = 2 Then ' minore o uguale
            If sinistro < destro + 0.000001 Then Return 1
            Return 0
        End If
        If OP = 3 Then ' maggiore
            If sinistro > destro + 0.000001 Then Return 1
            Return 0
        End If
        If OP = 4 Then ' minore
            If sinistro < destro - 0.000001 Then Return 1
            Return 0
        End If
        If OP = 5 Then ' uguale
            If Math.Abs(sinistro - destro) < 0.000001 Then Return 1
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Stores into an existing, writable variable the value of the expression to the right of the
    ''' first "=". The name may be written plain or as vr(name), because OrdinaVariabile_ reduces
    ''' both forms to the stored name.
    ''' </summary>
    Sub assegnazionevariabile(ByVal testo As String, ByRef ritorno As Integer)
        ritorno = 1
        Dim p1 As Integer
        p1 = InStr(testo, "=")
        If p1 < 2 Or p1 > Len(testo) - 1 Then
            MsgBox("Errore: formato non corretto.", MsgBoxStyle.Exclamation, "Assegnazione variabile")
            ritorno = 0
            Exit Sub
        End If
        Dim nom1 As String = Left(testo, p1 - 1)
        OrdinaVariabile_(nom1, 1, 1)
        Dim p2 As Integer = punvar_(nom1)
        If p2 = -1 Then
            MsgBox("Errore: variabile non trovata (" & nom1 & ")", MsgBoxStyle.Exclamation, "Assegnazione variabile")
            ritorno = 0
            Exit Sub
        End If
        If va1_lettur(p2) = 1 Then
            MsgBox("Errore: variabile di sola lettura (" & nom1 & ")", MsgBoxStyle.Exclamation, "Assegnazione variabile")
            ritorno = 0
            Exit Sub
        End If
        ' The value is stored as a Double whatever va1_tipo says; a failed evaluation stores 0 and
        ' passes ritorno 0 back to esegui.
        va1_valore(p2) = valutaespressione_(Right(testo, Len(testo) - p1), ritorno)
    End Sub
    ''' <summary>
    ''' Reduces an expression to one Double. Constants and variables are replaced with their values
    ''' first. Then each pass takes the innermost group, evaluates it flat, applies any function
    ''' named before it, and writes the result back as text, until no parentheses remain.
    ''' </summary>
    Function valutaespressione_(ByVal testo As String, ByRef ritorno As Integer) As Double
        ritorno = 1
        Dim t1, t2, t3 As String
        t1 = "math.pi"
        ' Str writes numbers with the "." that Val reads, whatever the locale.
        t2 = Str(Math.PI)
        Dim p1, p2, p3, p4 As Integer
        Dim valore As Double
        sostituisci_stringa(testo, t1, t2, 0, 0, 0)
        ' Every vr(name) is replaced by the variable's value before the groups are evaluated.
        If InStr(testo, "vr(") > 0 Then
            For p2 = 0 To (va1_numero - 1)
                t1 = "vr(" & va1_nome(p2) & ")"
                ' Str always uses "." as decimal separator, which Val reads back regardless of
                ' locale.
                t3 = Str(va1_valore(p2))
                sostituisci_stringa(testo, t1, t3, 0, 0, 0)
            Next
            If InStr(testo, "vr(") > 0 Then
                ritorno = 0
                MsgBox("Errore: variabile non trovata." & Chr(13) & testo, MsgBoxStyle.Exclamation, "Valuta espressione")
                Return 0
            End If
        End If
        For p1 = 0 To DIM003
            ' Cerca l'ultima parentesi aperta e la prima chiusa dopo di essa
            p3 = ultimaricorrenza_(testo, "(")
            ' Taking the last "(" and the first ")" after it always yields a group with no
            ' parentheses inside.
            p4 = InStr(p3 + 1, testo, ")")
            If p3 = 0 And p4 <> 0 Or p3 <> 0 And p4 = 0 Then GoTo 98
            If p3 = 0 Then Exit For
            ' Empty parentheses such as "()" are an error.
            If p4 <= p3 + 1 Then GoTo 98
            t2 = Mid(testo, p3 + 1, p4 - p3 - 1) ' t2 = testo tra parentesi
            ' pulisce il testo dalle parentesi e dice ipotesi che al v'interno ci siano solo numeri
            valore = valutaEsprNumerisecchi_(t2, ritorno)
            If ritorno = 0 Then Return 0
            ' Risolve la funzione precedente (se ce n'e' una)
            risolvifunzione_(testo, p3, valore, ritorno)
            If ritorno = 0 Then Return 0
            ' sostituisce il lavoro fatto
            testo = Left(testo, p3 - 1) & Str(valore) & Right(testo, Len(testo) - p4)
        Next
        ' p1 is the number of groups resolved when the loop exits, or DIM003 + 1 when every pass
        ' found a group; a zero result stops the evaluation.
        ritorno = controllodimensionamentomassimo_(p1 + 1, DIM003, "numero massimo di parentesi ( " & testo & " )", 1, 0)
        If ritorno = 0 Then Return 0

        valore = valutaEsprNumerisecchi_(testo, ritorno)
        If ritorno = 0 Then Return 0
        Return valore
98:     ritorno = 0
        MsgBox("Errore sulle parentesi:" & Chr(13) & testo, MsgBoxStyle.Exclamation, "Valuta espressione")

    End Function
    ''' <summary>
    ''' PunCar points at an opening parenthesis. If the 8, 9 or 10 characters just before it spell a
    ''' known function, it applies that function to valore and moves PunCar to where the name
    ''' begins. For "math.sin(0)", PunCar 9 matches characters 1 to 8, valore becomes 0 and PunCar
    ''' becomes 1.
    ''' </summary>
    Sub risolvifunzione_(ByVal testo As String, ByRef PunCar As Integer, ByRef valore As Double, ByRef ritorno As Integer)
        ritorno = 1
        Dim l1 As Integer
        ' The length check guarantees the name fits inside testo; the trigonometric functions use
        ' radians, as Math does.
        If PunCar > 8 Then
            l1 = 8
            If Mid(testo, PunCar - l1, l1) = "math.sin" Then
                valore = Math.Sin(valore)
                PunCar = PunCar - l1
                Exit Sub
            End If
            If Mid(testo, PunCar - l1, l1) = "math.cos" Then
                valore = Math.Cos(valore)
                PunCar = PunCar - l1
                Exit Sub
            End If
            If Mid(testo, PunCar - l1, l1) = "math.tan" Then
                valore = Math.Tan(valore)
                PunCar = PunCar - l1
                Exit Sub
            End If
            If Mid(testo, PunCar - l1, l1) = "math.abs" Then
                valore = Math.Abs(valore)
                PunCar = PunCar - l1
                Exit Sub
            End If
        End If
        If PunCar > 9 Then
            l1 = 9
            If Mid(testo, PunCar - l1, l1) = "math.asin" Then
                valore = Math.Asin(valore)
                PunCar = PunCar - l1
                Exit Sub
            End If
            If Mid(testo, PunCar - l1, l1) = "math.acos" Then
                valore = Math.Acos(valore)
                PunCar = PunCar - l1
                Exit Sub
            End If
            If Mid(testo, PunCar - l1, l1) = "math.atan" Then
                valore = Math.Atan(valore)
                PunCar = PunCar - l1
                Exit Sub
            End If
            If Mid(testo, PunCar - l1, l1) = "math.sqrt" Then
                valore = Math.Sqrt(valore)
                PunCar = PunCar - l1
                Exit Sub
            End If
        End If
        If PunCar > 10 Then
            l1 = 10
            If Mid(testo, PunCar - l1, l1) = "math.round" Then
                valore = Math.Round(valore)
                PunCar = PunCar - l1
                Exit Sub
            End If
        End If
    End Sub
    ''' <summary>
    ''' Evaluates text made only of numbers and + - * / operators. It records each operator
    ''' position, reads the number after each operator as a signed coefficient, then merges
    ''' multiplications and divisions left to right before additions. Example "2+3*4" becomes
    ''' "+2+3*4": 2, 3 and 4 are linked by +, * and nothing, so 3*4 gives 12 and then 2+12 gives 14.
    ''' </summary>
    Function valutaEsprNumerisecchi_(ByVal testo As String, ByRef ritorno As Integer) As Double
        Dim p1, p2, p3 As Integer
        Dim poscoe As Integer = 0 ' numero di coefficienti
        Dim poscoe_(DIM004) As Integer ' puntatore al simbolo
        Dim coeffic(DIM004) As Double ' valore del coefficiente
        Dim tipolega(DIM004) As Integer ' tipo di legame 0=+-  1=* 2=/
        ritorno = 1
        If testo = "" Then Return 0
        ' A leading sign makes every number follow an operator, so coefficient i is always the
        ' text between operator i and operator i + 1.
        If Left(testo, 1) <> "+" And Left(testo, 1) <> "-" Then testo = "+" & testo
        ' cerca gli operatori
        For p1 = 1 To Len(testo)
            ' elimina le "e" preceduta da un numero
            If Mid(testo, p1, 1) = "*" Or Mid(testo, p1, 1) = "/" Or Mid(testo, p1, 1) = "+" Or Mid(testo, p1, 1) = "-" Then
                ' A + or - right after "e" or "E" is an exponent sign, so "1e-5" and Str's "1E-05"
                ' stay one number, and one right after another operator is the sign of the number
                ' after it, as in "2*-5".
                If p1 = 1 OrElse InStr("eE+-*/", Mid(testo, p1 - 1, 1)) = 0 Then
                    ' poscoe is the count after agg_indice, so the new position is stored at
                    ' poscoe - 1.
                    agg_indice(poscoe, DIM004 - 1, "numero massimo di operatori (" & testo & ")", ritorno, 1)
                    If ritorno = 0 Then Return 0
                    poscoe_(poscoe - 1) = p1
                End If
            End If
        Next p1
        ' A sentinel one past the end lets the last coefficient run to the end of the text.
        poscoe_(poscoe) = Len(testo) + 1
        For p1 = 0 To poscoe - 1
            p2 = poscoe_(p1) + 1
            p3 = poscoe_(p1 + 1) - poscoe_(p1) - 1
            If Mid(testo, poscoe_(p1), 1) = "-" Then
                ' Val reads up to the first character that is not part of a number, and the
                ' operator's sign is applied here.
                coeffic(p1) = -Val(Mid(testo, p2, p3))
            Else
                coeffic(p1) = Val(Mid(testo, p2, p3))
            End If
            If p1 <= poscoe - 1 Then
                If Mid(testo, poscoe_(p1 + 1), 1) = "+" Then
                    ' Plus and minus share link type 0 because the minus is already carried in the
                    ' sign of the next coefficient.
                    tipolega(p1) = 0
                ElseIf Mid(testo, poscoe_(p1 + 1), 1) = "-" Then
                    tipolega(p1) = 0
                ElseIf Mid(testo, poscoe_(p1 + 1), 1) = "*" Then
                    tipolega(p1) = 1
                ElseIf Mid(testo, poscoe_(p1 + 1), 1) = "/" Then
                    tipolega(p1) = 2
                End If
            End If
        Next p1

        ' moltiplicazioni e divisioni
        p1 = 0
        Do Until (p1 >= poscoe - 1)
            If tipolega(p1) = 1 Then
                ' A merge keeps p1 in place so that a chain like 2*3*4 collapses into one
                ' coefficient before moving on.
                coeffic(p1) = coeffic(p1) * coeffic(p1 + 1)
                tipolega(p1) = tipolega(p1 + 1)
                eliminavalore(p1 + 1, poscoe, tipolega, coeffic)
            ElseIf tipolega(p1) = 2 Then
                ' Double division by zero gives infinity or NaN rather than raising an error.
                coeffic(p1) = coeffic(p1) / coeffic(p1 + 1)
                tipolega(p1) = tipolega(p1 + 1)
                eliminavalore(p1 + 1, poscoe, tipolega, coeffic)
            Else
                p1 = p1 + 1
            End If
        Loop
        ' addizioni e sottrazioni
        p1 = 0
        Do Until (p1 >= poscoe - 1)
            If tipolega(p1) = 0 Then
                coeffic(p1) = coeffic(p1) + coeffic(p1 + 1)
                eliminavalore(p1 + 1, poscoe, tipolega, coeffic)
            Else
                p1 = p1 + 1
            End If
        Loop
        If poscoe <> 1 Then
            ritorno = 0
            MsgBox("Errore:" & Chr(13) & testo, MsgBoxStyle.Exclamation, "espressione di soli numeri")
            Return 0
        End If
        Return coeffic(0)
    End Function
    ''' <summary>
    ''' Removes entry punval from both parallel arrays by shifting later entries down one place and
    ''' decreasing nroval. The arrays are passed ByVal, but that passes their reference, so the
    ''' shift lands in the caller's arrays.
    ''' </summary>
    Sub eliminavalore(ByVal punval As Integer, ByRef nroval As Integer, ByVal opesuc() As Integer, ByVal valore() As Double)
        If nroval <= 1 Then Exit Sub
        For p1 As Integer = punval To (nroval - 2)
            opesuc(p1) = opesuc(p1 + 1)
            valore(p1) = valore(p1 + 1)
        Next
        nroval = nroval - 1
    End Sub
    ''' <summary>
    ''' Adds a variable from code instead of script text, by default a writable global double. The
    ''' name is normalised but not looked up first, so a duplicate takes a new slot and punvar_
    ''' keeps finding the earlier one.
    ''' </summary>
    Sub DimVariabileDiretta(ByVal nomvar As String, ByVal valore As Double, ByRef ritorno As Integer, Optional ByVal tipo As Integer = 1, Optional ByVal lettura As Integer = 0, Optional ByVal logglo As Integer = 1)
        ''''''''''''''''''''''
        OrdinaVariabile_(nomvar, ritorno, 1)
        If ritorno = 0 Then Exit Sub
        ''''''''''''''''''
        agg_indice(va1_numero, DIM001, "numero variabili.", ritorno, 1)
        If ritorno = 0 Then Exit Sub
        va1_nome(va1_numero - 1) = nomvar
        va1_tipo(va1_numero - 1) = tipo
        va1_lettur(va1_numero - 1) = lettura
        va1_locglo(va1_numero - 1) = logglo
        va1_valore(va1_numero - 1) = valore
    End Sub
    Sub DimVariabiledatesto(ByVal testo As String, ByRef ritorno As Integer, Optional ByVal locglo As Integer = 0)
        ' dimensiona da un testo che indica un' espressione
        Dim messaggio As String = ""
        ' Checked before anything is written, because the fields below fill slot va1_numero ahead
        ' of the count being raised at the end; a rejected line leaves data in that free slot for
        ' the next declaration to overwrite.
        ritorno = controllodimensionamentomassimo_(va1_numero + 1, DIM001, "numero variabili.", 1, 0)
        If ritorno = 0 Then Exit Sub
        '
        Dim t1, t2 As String
        Dim p1 As Integer
        Dim t0 As String = LCase(testo)
        ' Valore_ reads the words of t0 in turn: keyword, name, "as", type.
        t1 = Valore_(t0, " ")
        If t1 = "const" Then
            va1_lettur(va1_numero) = 1
        ElseIf t1 = "dim" Then
            va1_lettur(va1_numero) = 0
        Else
            GoTo 90
        End If
        ' elabora il nome della variabile
        p1 = InStr(t0, "=")
        If p1 > 0 AndAlso p1 < Len(t0) Then
            ' The initial value is a literal read with Val, not an expression: "= 2*3" stores 2.
            va1_valore(va1_numero) = Val(Right(t0, Len(t0) - p1))
            t0 = Trim(Left(t0, p1 - 1))
        Else
            va1_valore(va1_numero) = 0 ' default date un valore nullo
        End If
        t2 = Valore_(t0, " ") ' prenede il nome della variabile fermandosi ad uno zpazio
        OrdinaVariabile_(t2, 1, 1)
        If Len(t2) < 1 Then GoTo 90 ' controllo sulllo stare della variabile stessa
        ' controllo che la variabile non esista
        If punvar_(t2) <> -1 Then
            messaggio = "Si e' tentato di dimensionare una variabile gia' esistente."
            GoTo 90
        End If
        va1_nome(va1_numero) = t2
        ' elabora il tipo della variabile
        t1 = Valore_(t0, " ")
        If t1 <> "as" Then GoTo 90
        t1 = Valore_(t0, " ")
        If t1 = "integer" Then
            va1_tipo(va1_numero) = 0
        ElseIf t1 = "double" Then
            va1_tipo(va1_numero) = 1
        Else
            GoTo 90
        End If
        va1_locglo(va1_numero) = locglo
        va1_numero = va1_numero + 1
        Exit Sub
90:     ritorno = 0
        t1 = "Errore nel dimensionamento di una nuova variabile da testo."
        t1 = t1 & Chr(13) & "Testo  : " & testo
        If locglo = 0 Then
            t1 = t1 & Chr(13) & "Origine: variabile locale"
        Else
            t1 = t1 & Chr(13) & "Origine: variabile globale"
        End If
        If messaggio <> "" Then
            t1 = t1 & Chr(13) & Chr(13) & messaggio
        End If
        MsgBox(t1, MsgBoxStyle.Exclamation, TITOLOSPAZIO)

    End Sub
    ''' <summary>
    ''' Linear search returning the first slot whose stored name matches exactly, or -1. Names are
    ''' stored lowercased without spaces, so callers pass them through OrdinaVariabile_ first.
    ''' </summary>
    Function punvar_(ByVal nomvar As String) As Integer
        For p1 As Integer = 0 To (va1_numero - 1)
            If va1_nome(p1) = nomvar Then Return p1
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Normalises a variable reference in place: lowercases it, trims it, removes spaces, and, when
    ''' toglisuffisso is 1, keeps only the text inside a vr(...) wrapper. "vr(ab)" becomes "ab"; the
    ''' length check needs at least one character inside. ritorno is always set to 1.
    ''' </summary>
    Sub OrdinaVariabile_(ByRef testo As String, Optional ByRef ritorno As Integer = 1, Optional ByVal toglisuffisso As Integer = 1)
        ritorno = 1
        testo = LCase(Trim(testo))
        sostituisci_stringa(testo, " ", "", 0, 0, 0)
        Dim p1 As Integer
        If toglisuffisso = 1 Then
            If Len(testo) > 4 Then
                If Left(testo, 3) = "vr(" Then
                    p1 = ultimaricorrenza_(testo, ")")
                    testo = Mid(testo, 4, p1 - 4)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Writes the variable table to nomfil as fixed-width columns separated by "|", with one row
    ''' per variable under a timestamped header; passing False to OpenTextFileWriter replaces any
    ''' existing file.
    ''' </summary>
    Sub SalvaVariabiliSuFile(ByVal nomfil As String)
        Dim riga As String
        Dim sw As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(nomfil, False)
        sw.WriteLine("Interpreta codice - elenco variabili -" & DateTime.Now)
        sw.WriteLine("")
        sw.WriteLine("Numero |Nome (testo)       |  valore           |0=integer 1=double |  1= solo lettura  |0=locale 1=locale  |")
        For p1 As Integer = 0 To (va1_numero - 1)
            riga = StringaLungFissa_(p1, 7) & "|"
            riga = riga & StringaLungFissa_(va1_nome(p1), 19) & "|"
            riga = riga & StringaLungFissa_(va1_valore(p1), 19) & "|"
            riga = riga & StringaLungFissa_(va1_tipo(p1), 19) & "|"
            riga = riga & StringaLungFissa_(va1_lettur(p1), 19) & "|"
            riga = riga & StringaLungFissa_(va1_locglo(p1), 19) & "|"
            sw.WriteLine(riga)
        Next
        sw.Close()
    End Sub
    ''' <summary>
    ''' Loads the script lines into co1_testo, up to its upper bound. The count is reset first, so
    ''' each call replaces the previous code. The loop body runs before EndOfStream is tested, so an
    ''' empty file stores one line. Any read failure, such as a missing file, is caught, sets
    ''' ritorno to 0 and shows the message.
    ''' </summary>
    Sub leggicodice(ByVal nomfil As String, Optional ByRef ritorno As Integer = 1)
        Dim testo As String = ""
        ritorno = 1
        co1_nrorig = 0
        Try
            Using reader As StreamReader = New StreamReader(nomfil)
                Do
                    testo = reader.ReadLine
                    agg_indice(co1_nrorig, UBound(co1_testo), "numero righe del file " & nomfil, ritorno, 1)
                    If ritorno = 0 Then Exit Do
                    co1_testo(co1_nrorig - 1) = testo
                Loop Until reader.EndOfStream
                reader.Close()
                ' Leaving from inside Using still disposes the reader.
                Exit Sub
            End Using
        Catch ex As Exception
            ritorno = 0
            MsgBox("Errore in lettura del file " & nomfil & Chr(13) & "Try: " & ex.Message, MsgBoxStyle.Information, TITOLOSPAZIO)
        End Try
    End Sub
End Class
End Namespace
