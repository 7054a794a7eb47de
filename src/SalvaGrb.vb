' Collects a 2D drawing in memory and writes it out as a GRB text file. Lines, circles or arcs,
' texts, dimensions, bars and bar vertices do not hold their own coordinates: each stores indices
' into one shared coordinate table. dp2_puntacoordinata_ reuses an existing entry when a point
' lies within TOLLCOORDINATE of it, and otherwise appends a new one. Each add method reserves a
' slot through agg_indice, checked against the capacity set in the constructor, fills the parallel
' arrays at index count - 1 and reports failure through ritorno. dp2_salvagrb is called last and
' writes the header, levels, limits, coordinates and each entity section in a fixed order, with
' each section led by its count.
Imports NormeBex.generali.Module1_private
Imports NormeBex.generali.Module1_pubbliche

Public Class SalvaGrb
    Private TITOLOPROG As String = "SCRIVI GRB"
    ''' <summary>
    ''' Points closer than this on both axes share one coordinate index. For example, (1.0, 2.0) and
    ''' (1.000005, 2.0) differ by 0.000005 and map to the same entry.
    ''' </summary>
    Private TOLLCOORDINATE As Double = 0.00001
    'costanti massimi
    Private DP1001 As Integer
    Private DP1002 As Integer
    Private DP1003 As Integer
    Private DP1004 As Integer
    Private DP1005 As Integer
    Private DP1006 As Integer
    Private DP1007 As Integer
    Private DP1008 As Integer
    Private DP1009 As Integer
    'dimensioni
    Private num_liv As Integer

    'Descrizioni
    Private des_liv(DP1001) As String
    'coordinate
    Private n_coor As Integer = 0
    ''' <summary>
    ''' x_coor and y_coor are parallel arrays: index i holds one point, and only the first n_coor
    ''' entries are meaningful.
    ''' </summary>
    Private x_coor() As Double
    Private y_coor() As Double
    'punti
    Private num_pun As Integer = 0
    Private coor_pun() As Integer
    Private colo_pun() As Integer
    Private tipo_pun() As Integer
    Private pLiv_pun() As Integer
    'linee
    Private num_lin As Integer = 0
    ''' <summary>
    ''' Both ends are indices into x_coor and y_coor, not coordinates.
    ''' </summary>
    Private p_c1_lin() As Integer
    Private p_c2_lin() As Integer
    Private colo_lin() As Integer
    Private tipo_lin() As Integer
    Private pLiv_lin() As Integer

    Private num_CerAr As Integer = 0
    ''' <summary>
    ''' Three coordinate indices per circle or arc, kept in the order they were passed to
    ''' dp2_CerchioArco.
    ''' </summary>
    Private p_c1_CerAr() As Integer
    Private p_c2_CerAr() As Integer
    Private p_c3_CerAr() As Integer
    Private colo_CerAr() As Integer
    Private tipo_CerAr() As Integer
    Private pLiv_CerAr() As Integer
    'testi
    Private num_txt As Integer = 0
    Private p_coo_txt() As Integer
    Private p_stl_txt() As Integer
    Private incli_txt() As Double
    Private p_Liv_txt() As Integer
    Private allin_txt() As Integer
    Private testo_txt() As String
    'quote
    Private num_quo As Integer = 0
    Private p_c1_quo() As Integer
    Private p_c2_quo() As Integer
    Private p_c3_quo() As Integer
    ''' <summary>
    ''' The direction string is written unchanged into the dimension record. p_c3_quo holds -1 when
    ''' the dimension has no text point.
    ''' </summary>
    Private direz_quo() As String
    Private p_stl_quo() As Integer
    Private dista_quo() As Double
    Private p_Liv_quo() As Integer
    Private testo_quo() As String
    'dichiarazione dei ferri(frasi indentificate con il tag <rebar>)
    Private num_fer As Integer = 0
    Private p_stile___fer() As Integer
    Private p_formato_fer() As Integer
    Private num_ferr1_fer() As Integer
    Private num_ferr2_fer() As Integer
    Private diametro__fer() As Double
    Private passo_____fer() As Double
    ''' <summary>
    ''' dp2_aggiungiferronuovo_ sets this to -1 for every bar it creates.
    ''' </summary>
    Private lung_Fer__fer() As Double
    Private num_ripet_fer() As Integer
    Private p_livello_fer() As Integer
    ''' <summary>
    ''' Index of the bar's starting coordinate; the further vertices go in p_coorFin_fer.
    ''' </summary>
    Private p_cooIniz_fer() As Integer
    'tratti del ferro(frasi indentificate con il tag /*/<rebpath>)
    Private num_tratt_fer() As Integer
    ''' <summary>
    ''' Row ll holds bar ll's vertex coordinate indices in call order, and num_tratt_fer(ll) says
    ''' how many of its columns are filled.
    ''' </summary>
    Private p_coorFin_fer(,) As Integer
    '
    Public Sub New(Optional ByVal MaxLivelli As Integer = 10, Optional ByVal MaxCoordinate As Integer = 1000, Optional ByVal MaxPunti As Integer = 100, Optional ByVal MaxLinee As Integer = 1000, Optional ByVal MaxTesti As Integer = 200, Optional ByVal MaxCerchi As Integer = 200, Optional ByVal MaxFerri As Integer = 300, Optional ByVal MaxVertFerro As Integer = 15, Optional ByVal MaxQuot As Integer = 300)
        ' ReDim x(N) gives indices 0 to N, so each array below holds N + 1 entries. The field
        ' declaration of des_liv runs while DP1001 is still 0, and the ReDim below replaces it.
        DP1001 = MaxLivelli
        DP1002 = MaxCoordinate
        DP1003 = MaxPunti
        DP1004 = MaxLinee
        DP1005 = MaxCerchi
        DP1006 = MaxTesti
        DP1007 = MaxFerri
        DP1008 = MaxVertFerro
        DP1009 = MaxQuot
        'livelli
        ReDim des_liv(DP1001)
        'coordinate
        ReDim x_coor(DP1002)
        ReDim y_coor(DP1002)
        'punti
        ReDim coor_pun(DP1003)
        ReDim colo_pun(DP1003)
        ReDim tipo_pun(DP1003)
        ReDim pLiv_pun(DP1003)
        'linee
        ReDim p_c1_lin(DP1004)
        ReDim p_c2_lin(DP1004)
        ReDim colo_lin(DP1004)
        ReDim tipo_lin(DP1004)
        ReDim pLiv_lin(DP1004)
        'cerchi e ArcoData
        ReDim p_c1_CerAr(DP1005)
        ReDim p_c2_CerAr(DP1005)
        ReDim p_c3_CerAr(DP1005)
        ReDim colo_CerAr(DP1005)
        ReDim tipo_CerAr(DP1005)
        ReDim pLiv_CerAr(DP1005)
        'testi
        ReDim p_coo_txt(DP1006)
        ReDim p_stl_txt(DP1006)
        ReDim incli_txt(DP1006)
        ReDim p_Liv_txt(DP1006)
        ReDim allin_txt(DP1006)
        ReDim testo_txt(DP1006)
        'quote
        ReDim p_c1_quo(DP1009)
        ReDim p_c2_quo(DP1009)
        ReDim p_c3_quo(DP1009)
        ReDim direz_quo(DP1009)
        ReDim p_stl_quo(DP1009)
        ReDim dista_quo(DP1009)
        ReDim p_Liv_quo(DP1009)
        ReDim testo_quo(DP1009)
        'dichiarazione dei ferri(frasi indentificate con il tag <rebar>)
        ReDim p_stile___fer(DP1007)
        ReDim p_formato_fer(DP1007)
        ReDim num_ferr1_fer(DP1007)
        ReDim num_ferr2_fer(DP1007)
        ReDim diametro__fer(DP1007)
        ReDim passo_____fer(DP1007)
        ReDim lung_Fer__fer(DP1007)
        ReDim num_ripet_fer(DP1007)
        ReDim p_livello_fer(DP1007)
        ReDim p_cooIniz_fer(DP1007)
        'tratti del ferro(frasi indentificate con il tag /*/<rebpath>)
        ReDim num_tratt_fer(DP1007)
        ReDim p_coorFin_fer(DP1007, DP1008)

    End Sub




    Public Sub dp2_salvagrb(ByVal nomfil As String, ByRef ritorno As Integer, Optional ByVal scalagrb As Double = 50)
        Dim ll As Integer
        Dim mm As Integer
        Dim ris1 As String
        Dim x_max As Double
        Dim y_Min As Double
        Dim y_max As Double
        Dim x_Min As Double
        Dim legCoorFin As String

        ' ritorno stays 1 unless writing throws. In that case the catch sets it to 0 and shows a
        ' message box instead of letting the exception propagate.
        ritorno = 1
        Try
            Using fileh As IO.StreamWriter = New IO.StreamWriter(nomfil)
                '== Scrittura del file
                fileh.WriteLine("                   4")
                ' The scale passed by the caller, 50 by default, goes into the header record.
                ris1 = recordperfile_(scalagrb, 1, 0, "", "", 0) 'con riferimenti testi TRUE
                fileh.WriteLine(ris1)
                fileh.WriteLine("                   0")
                fileh.WriteLine("                   0")
                fileh.WriteLine("                   0")
                fileh.WriteLine("                   0")
                fileh.WriteLine("                   0")
                '
                '
                'disegno
                '
                'livelli
                fileh.WriteLine(Str(num_liv))
                For ll = 0 To num_liv - 1
                    fileh.WriteLine(des_liv(ll))
                Next ll
                'limiti
                x_Min = x_coor(0)
                x_max = x_coor(0)
                y_Min = y_coor(0)
                y_max = y_coor(0)
                For ll = 1 To n_coor - 1
                    x_Min = Math.Min(x_Min, x_coor(ll))
                    x_max = Math.Max(x_max, x_coor(ll))
                    y_Min = Math.Min(y_Min, y_coor(ll))
                    y_max = Math.Max(y_max, y_coor(ll))
                Next ll
                ris1 = recordperfile_(x_Min, x_max, "", "", "", 0)
                fileh.WriteLine(ris1)
                ris1 = recordperfile_(y_Min, y_max, "", "", "", 0)
                fileh.WriteLine(ris1)
                '
                'coordinate
                fileh.WriteLine(Str(n_coor))
                For ll = 0 To n_coor - 1
                    ris1 = recordperfile_(x_coor(ll), y_coor(ll), "", "", "", 0)
                    fileh.WriteLine(ris1)
                Next ll
                'Punti
                fileh.WriteLine(Str(num_pun))
                For ll = 0 To num_pun - 1
                    ris1 = recordperfile_(coor_pun(ll), colo_pun(ll), tipo_pun(ll), pLiv_pun(ll), "", 0)
                    fileh.WriteLine(ris1)
                Next ll
                'linee
                fileh.WriteLine(Str(num_lin))
                ' Each line takes two records: its two coordinate indices, then its colour, line
                ' type and level.
                For ll = 0 To num_lin - 1
                    ris1 = recordperfile_(p_c1_lin(ll), p_c2_lin(ll), "", "", "", 0)
                    fileh.WriteLine(ris1)
                    ris1 = recordperfile_(colo_lin(ll), tipo_lin(ll), pLiv_lin(ll), "", "", 0)
                    fileh.WriteLine(ris1)
                Next ll
                'Cerchi e ArcoData
                fileh.WriteLine(Str(num_CerAr))
                For ll = 0 To num_CerAr - 1
                    ris1 = recordperfile_(p_c1_CerAr(ll), p_c2_CerAr(ll), p_c3_CerAr(ll), "", "", 0)
                    fileh.WriteLine(ris1)
                    ris1 = recordperfile_(colo_CerAr(ll), tipo_CerAr(ll), pLiv_CerAr(ll), "", "", 0)
                    fileh.WriteLine(ris1)
                Next ll
                'testi
                fileh.WriteLine(Str(num_txt))
                For ll = 0 To num_txt - 1
                    ' The record holds the coordinate index, style, inclination, level and
                    ' alignment; the text itself follows on its own line.
                    ris1 = recordperfile_(p_coo_txt(ll), p_stl_txt(ll), incli_txt(ll), p_Liv_txt(ll), allin_txt(ll), 0)
                    fileh.WriteLine(ris1)
                    fileh.WriteLine(testo_txt(ll))
                Next ll
                'quote tutte allineate
                fileh.WriteLine("                   0")
                fileh.WriteLine("                   0")
                fileh.WriteLine(Str(num_quo))
                For ll = 0 To num_quo - 1
                    ris1 = recordperfile_(p_c1_quo(ll), p_c2_quo(ll), p_c3_quo(ll), direz_quo(ll), "", 0)
                    fileh.WriteLine(ris1)
                    ris1 = recordperfile_(p_stl_quo(ll), dista_quo(ll), p_Liv_quo(ll), "", "", 0)
                    fileh.WriteLine(ris1)
                    fileh.WriteLine(testo_quo(ll))
                Next ll
                'armatura
                fileh.WriteLine(Str(num_fer))
                ' For each bar the output is: style; format; counts with diameter and pitch;
                ' length with repetitions, level and start index; then the vertex list and the
                ' closing fixed lines.
                For ll = 0 To num_fer - 1
                    'primo riadella frase
                    ris1 = recordperfile_(p_stile___fer(ll), "", "", "", "", 0)
                    fileh.WriteLine(ris1)
                    ris1 = recordperfile_(p_formato_fer(ll), "", "", "", "", 0)
                    fileh.WriteLine(ris1)
                    ris1 = recordperfile_(num_ferr1_fer(ll), num_ferr2_fer(ll), diametro__fer(ll), passo_____fer(ll), "", 0)
                    fileh.WriteLine(ris1)
                    ris1 = recordperfile_(lung_Fer__fer(ll), num_ripet_fer(ll), p_livello_fer(ll), p_cooIniz_fer(ll), "", 0)
                    fileh.WriteLine(ris1)
                    'coordinate finali
                    fileh.WriteLine(Str(num_tratt_fer(ll)))
                    For mm = 0 To num_tratt_fer(ll) - 1
                        ' Each vertex record pairs the coordinate index with fixed values 1 and -1
                        ' and is followed by a default text line.
                        legCoorFin = recordperfile_(p_coorFin_fer(ll, mm), "1", "-1", "", "", 0)
                        fileh.WriteLine(legCoorFin)
                        ris1 = recordperfile_("Stringa_di_default", "", "", "", "", 0)
                        fileh.WriteLine(ris1)
                    Next mm
                    'riga per passare da connessione a sovrapposizione
                    fileh.WriteLine("                   1")
                    ' These fixed lines close every bar and are the same for all bars.
                    fileh.WriteLine("                  -1                   0                   1")
                    ris1 = recordperfile_("Stringa_di_default", "", "", "", "", 0)
                    fileh.WriteLine(ris1)
                    'coordinate di sovrapposizione(sempre allineate coi ferri)
                    fileh.WriteLine("                  -1                   0                   0")
                Next ll


                fileh.Close()
                ' Exit Sub inside Using still disposes the writer.
                Exit Sub
            End Using
        Catch ex As Exception
            ritorno = 0
            MsgBox("Errore in scrittura del file " & nomfil & Chr(13) & "Try: " & ex.Message, vbInformation, TITOLOPROG)
        End Try
    End Sub

    Public Function dp2_aggiungiferronuovo_(ByVal x0 As Double, ByVal y0 As Double, ByVal diametro As Double, ByVal NroBar As Integer, ByVal PunLiv As Integer, ByRef ritorno As Integer, Optional ByVal NroRipet As Integer = 1) As Integer
        ' agg_indice reserves the slot, and the new bar is then filled at num_fer - 1. When
        ' ritorno comes back 0, nothing is stored.
        agg_indice(num_fer, DP1007, "Ferri.", ritorno, 1)
        If ritorno = 0 Then
            Exit Function
        End If
        'aggiunge ad array un ferro
        p_stile___fer(num_fer - 1) = 0
        p_formato_fer(num_fer - 1) = 0
        num_ferr1_fer(num_fer - 1) = NroBar
        num_ferr2_fer(num_fer - 1) = 0
        diametro__fer(num_fer - 1) = diametro
        passo_____fer(num_fer - 1) = 0
        lung_Fer__fer(num_fer - 1) = -1
        num_ripet_fer(num_fer - 1) = NroRipet
        p_livello_fer(num_fer - 1) = PunLiv
        ' The start point goes through the shared coordinate lookup, so a start that matches an
        ' existing point reuses that point's index.
        p_cooIniz_fer(num_fer - 1) = dp2_puntacoordinata_(x0, y0, ritorno)
        ' A full coordinate table gives the slot back, so no bar without a start is written.
        If ritorno = 0 Then
            num_fer = num_fer - 1
            Exit Function
        End If
        num_tratt_fer(num_fer - 1) = 0
        ' On failure the function exits before this line and returns the default 0, which is also
        ' a valid bar index. Callers must test ritorno, not the result.
        dp2_aggiungiferronuovo_ = num_fer - 1
    End Function
    ''' <summary>
    ''' punfer must be an index returned by dp2_aggiungiferronuovo_. The order of calls becomes the
    ''' order of the vertices in the file.
    ''' </summary>
    Public Sub dp2_aggiungitrattoferro(ByVal punfer As Integer, ByVal xi As Double, ByVal yi As Double, ByRef ritorno As Integer)
        agg_indice(num_tratt_fer(punfer), DP1008, "Vertici ferro.", ritorno, 1)
        If ritorno = 0 Then Exit Sub
        p_coorFin_fer(punfer, num_tratt_fer(punfer) - 1) = dp2_puntacoordinata_(xi, yi, ritorno)
        ' If the coordinate table is full, the vertex count is rolled back, so the bar keeps only
        ' vertices that have valid indices.
        If ritorno = 0 Then num_tratt_fer(punfer) = num_tratt_fer(punfer) - 1 : Exit Sub
    End Sub

    Public Sub dp2_aggiungisegmento(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal colore As Integer, ByVal tiplin As Integer, ByVal punliv As Integer, ByRef ritorno As Integer)
        Dim punc1 As Integer
        Dim punc2 As Integer

        ' Both coordinates are resolved before the line slot is reserved. If the line table is
        ' then full, the coordinates already added stay in the table.
        punc1 = dp2_puntacoordinata_(x0, y0, ritorno)
        If ritorno = 0 Then Exit Sub
        punc2 = dp2_puntacoordinata_(x1, y1, ritorno)
        If ritorno = 0 Then Exit Sub
        agg_indice(num_lin, DP1004, "Linee.", ritorno, 1)
        If ritorno = 0 Then Exit Sub
        p_c1_lin(num_lin - 1) = punc1
        p_c2_lin(num_lin - 1) = punc2
        colo_lin(num_lin - 1) = colore
        tipo_lin(num_lin - 1) = tiplin
        pLiv_lin(num_lin - 1) = punliv
    End Sub

    Public Sub dp2_CerchioArco(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal colore As Integer, ByVal tiplin As Integer, ByVal punliv As Integer, ByRef ritorno As Integer)
        Dim punc1 As Integer
        Dim punc2 As Integer
        Dim punc3 As Integer

        ' Same order as dp2_aggiungisegmento: all three points are resolved first, then the circle
        ' or arc slot is reserved.
        punc1 = dp2_puntacoordinata_(x0, y0, ritorno)
        If ritorno = 0 Then Exit Sub
        punc2 = dp2_puntacoordinata_(x1, y1, ritorno)
        If ritorno = 0 Then Exit Sub
        punc3 = dp2_puntacoordinata_(x2, y2, ritorno)
        If ritorno = 0 Then Exit Sub
        agg_indice(num_CerAr, DP1005, "Cerchi/Archi.", ritorno, 1)
        If ritorno = 0 Then Exit Sub
        p_c1_CerAr(num_CerAr - 1) = punc1
        p_c2_CerAr(num_CerAr - 1) = punc2
        p_c3_CerAr(num_CerAr - 1) = punc3
        colo_CerAr(num_CerAr - 1) = colore
        tipo_CerAr(num_CerAr - 1) = tiplin
        pLiv_CerAr(num_CerAr - 1) = punliv
    End Sub

    Public Sub dp2_aggiungitesto(ByVal x0 As Double, ByVal y0 As Double, ByVal punstl As Integer, ByVal inclin As Double, ByVal punliv As Integer, ByVal alline As Integer, ByVal testo As String, ByRef ritorno As Integer)
        ' As for bars, the slot is reserved before the coordinate lookup, so a failed lookup must
        ' decrement num_txt.
        agg_indice(num_txt, DP1006, "Testi.", ritorno, 1)
        If ritorno = 0 Then Exit Sub
        p_coo_txt(num_txt - 1) = dp2_puntacoordinata_(x0, y0, ritorno)
        ' A full coordinate table gives the slot back, as for bars, vertices and dimensions.
        If ritorno = 0 Then num_txt = num_txt - 1 : Exit Sub
        p_stl_txt(num_txt - 1) = punstl
        incli_txt(num_txt - 1) = inclin
        p_Liv_txt(num_txt - 1) = punliv
        allin_txt(num_txt - 1) = alline
        testo_txt(num_txt - 1) = testo
    End Sub

    Public Sub dp2_aggiungiquota(ByVal x0 As Double, ByVal y0 As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal punstl As Integer,
                                 ByVal direzi As String, ByVal punliv As Integer, ByVal disquo As Double, ByRef ritorno As Integer,
                                 Optional ByVal posiztesti As Integer = 0, Optional ByVal xt As Double = 0, Optional ByVal yt As Double = 0, Optional ByVal testo As String = "Stringa_di_default")
        agg_indice(num_quo, DP1009, "Quote.", ritorno, 1)
        If ritorno = 0 Then Exit Sub
        ' Each failed coordinate lookup hands the reserved dimension slot back by decrementing
        ' num_quo.
        p_c1_quo(num_quo - 1) = dp2_puntacoordinata_(x0, y0, ritorno)
        If ritorno = 0 Then num_quo = num_quo - 1 : Exit Sub
        p_c2_quo(num_quo - 1) = dp2_puntacoordinata_(x1, y1, ritorno)
        If ritorno = 0 Then num_quo = num_quo - 1 : Exit Sub
        ' Only posiztesti = 1 records a text position. Any other value stores -1 and ignores xt
        ' and yt.
        If posiztesti = 1 Then
            p_c3_quo(num_quo - 1) = dp2_puntacoordinata_(xt, yt, ritorno)
            If ritorno = 0 Then num_quo = num_quo - 1 : Exit Sub
        Else
            p_c3_quo(num_quo - 1) = -1
        End If
        direz_quo(num_quo - 1) = direzi
        p_stl_quo(num_quo - 1) = punstl
        dista_quo(num_quo - 1) = disquo
        p_Liv_quo(num_quo - 1) = punliv
        testo_quo(num_quo - 1) = testo
    End Sub
    '
    Public Function dp2_puntacoordinata_(ByVal x0 As Double, ByVal y0 As Double, ByRef ritorno As Integer) As Integer
        ' Linear search over all stored coordinates, so each call costs time in proportion to
        ' n_coor. The first entry within tolerance on both axes wins.
        ritorno = 1
        For ii As Integer = 0 To n_coor - 1
            If Math.Abs(x0 - x_coor(ii)) < TOLLCOORDINATE And Math.Abs(y0 - y_coor(ii)) < TOLLCOORDINATE Then
                dp2_puntacoordinata_ = ii
                Exit Function
            End If
        Next ii
        ' With no match the point is appended. If the table is full, ritorno becomes 0 and the
        ' returned n_coor - 1 points at the last existing entry, so callers must check ritorno.
        dp2_aggiungicoordinata(x0, y0, ritorno)
        dp2_puntacoordinata_ = n_coor - 1
    End Function
    Public Sub dp2_aggiungicoordinata(ByVal x0 As Double, ByVal y0 As Double, ByRef ritorno As Integer)
        ' The new point is written at n_coor - 1, after agg_indice has advanced the count.
        agg_indice(n_coor, DP1002, "Coordinate.", ritorno, 1)
        If ritorno = 0 Then Exit Sub
        x_coor(n_coor - 1) = x0
        y_coor(n_coor - 1) = y0
    End Sub

End Class
