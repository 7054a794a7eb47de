' Reads a structural model text file into this class's public parallel arrays, then answers
' geometric questions about the loaded model. legstr must run first. It reads the file strictly in
' order: coordinates, nodes, aste, gusci, contorni, sollecitazioni and their combinations, and
' last the travi/pilastri groupings. Blocks it does not keep are skipped by counting lines. It
' then reads per-asta extents from a second file, Ingombri, in the same folder. Records point at
' coordinates through index fields such as m3d_punco1, m3d_punco2 and m3d_punnod, which index
' m3d_x/m3d_y/m3d_z, and the query methods only read these arrays.
Imports NormeBex.generali

Public Class LegStr

    ''' <summary>
    ''' Length below which an asta counts as zero-length in AstaVerticale_, so it is never reported
    ''' vertical and the ratio there is never taken over a near-zero length.
    ''' </summary>
    Const NULLOGEO As Double = 0.0000001
    ''' <summary>
    ''' Largest ratio of XY projection to full length that AstaVerticale_ still calls vertical. For
    ''' example, a 3-unit asta offset 0.0002 horizontally has ratio about 0.000067 and is vertical,
    ''' while an offset of 0.0006 gives 0.0002 and is not.
    ''' </summary>
    Const M3VERA As Double = 0.0001

    ''' <summary>
    ''' Title of every message box legstr shows.
    ''' </summary>
    Dim TITOLOPROG As String = "LEGGI STRUTTUR"

    ''' <summary>
    ''' Capacities: each array declared with one of these has that value plus one slots (indices 0
    ''' to the constant). legstr passes UBound of the matching array to
    ''' controllodimensionamentomassimo_ before it fills a section.
    ''' </summary>
    Public Const M3D001 = 20000 'nodi m3d_nomnod(M3D001)
    Public Const M3D002 = 20000 'nodi m3d_x(M3D002)
    Public Const M3D003 = 15000 'aste
    Public Const M3D004 = 16000 'gusci
    Public Const M3D005 = 200   'contorni
    Public Const M3D006 = 1000  'sollecitazioni
    Public Const M3D007 = 500   'travi
    Public Const M3D008 = 500   'pilastri
    Public Const M3D009 = 15000 'aste included in travi/pilastri

    ''' <summary>
    ''' Text before the word release on the file's first line, or 0.0 in preview mode; legstr stops
    ''' after the aste whenever Val of this text is 0.
    ''' </summary>
    Public m3d_release As String
    ''' <summary>
    ''' Number of coordinate triples read into m3d_x/m3d_y/m3d_z at indices 0 to m3d_nco-1.
    ''' </summary>
    Public m3d_nco As Integer
    Public m3d_x(M3D002) As Double
    Public m3d_y(M3D002) As Double
    Public m3d_z(M3D002) As Double
    ''' <summary>
    ''' Bounding box built only from coordinates whose x, y and z are all within ±5000 in absolute
    ''' value; if none qualify, these keep whatever they held before.
    ''' </summary>
    Public m3d_xmax As Double
    Public m3d_ymax As Double
    Public m3d_zmax As Double
    Public m3d_xmin As Double
    Public m3d_ymin As Double
    Public m3d_zmin As Double
    ''' <summary>
    ''' Number of nodes. For node i, m3d_punnod(i) is an index into the coordinate arrays, and
    ''' PunNodoDaPunCor searches it in reverse.
    ''' </summary>
    Public m3d_nronod As Integer
    Public m3d_nomnod(M3D001) As Integer
    Public m3d_colnod(M3D001) As Integer
    Public m3d_tipnod(M3D001) As Integer
    Public m3d_vinnod(M3D001) As Integer
    Public m3d_punnod(M3D001) As Integer
    ''' <summary>
    ''' Number of aste. m3d_punco1 and m3d_punco2 hold the coordinate indices of the two ends, and
    ''' the length, verticality and local-axis methods use them.
    ''' </summary>
    Public m3d_nroast As Integer
    Public m3d_nomast(M3D003) As Integer
    ''' <summary>
    ''' Zero-based position of the asta among aste with m3d_nomast &gt; 0; entries for other aste
    ''' are not written by legstr.
    ''' </summary>
    Public m3d_posast(M3D003) As Integer
    Public m3d_punsez(M3D003) As Integer
    Public m3d_punsvi(M3D003) As Integer
    Public m3d_punori(M3D003) As Integer
    Public m3d_colast(M3D003) As Integer
    Public m3d_linast(M3D003) As Integer
    Public m3d_punco1(M3D003) As Integer
    Public m3d_punco2(M3D003) As Integer
    Public m3d_punins(M3D003) As Integer
    Public m3d_punrig(M3D003) As Integer

    ''' <summary>
    ''' Filled from the Ingombri file only for aste with m3d_nomast &gt; 0, and set to 0 for all
    ''' aste when that file cannot be read.
    ''' </summary>
    Public m3d_x1_ing(M3D003) As Double 'estremo iniziale ingombro trave/pilastro associata
    Public m3d_y1_ing(M3D003) As Double 'estremo iniziale ingombro trave/pilastro associata
    Public m3d_z1_ing(M3D003) As Double 'estremo iniziale ingombro trave/pilastro associata
    Public m3d_x2_ing(M3D003) As Double 'estremo finale ingombro trave/pilastro associata
    Public m3d_y2_ing(M3D003) As Double 'estremo finale ingombro trave/pilastro associata
    Public m3d_z2_ing(M3D003) As Double 'estremo finale ingombro trave/pilastro associata

    Public m3d_nrogus As Integer
    Public m3d_nomgus(M3D004) As Integer
    Public m3d_punspe(M3D004) As Integer
    Public m3d_colgus(M3D004) As Integer
    Public m3d_tragus(M3D004) As Integer
    Public m3d_spostZ(M3D004) As Double
    ''' <summary>
    ''' Four integers per guscio; the first index (0 to 3) follows their order on the first line of
    ''' each guscio record.
    ''' </summary>
    Public m3d_pcogus(3, M3D004) As Integer
    Public m3d_nrocon As Integer
    Public m3d_descon(M3D005) As String
    Public m3d_coecon(M3D005) As Double
    Public m3d_tipcon(M3D005) As String
    Public m3d_nrosol As Integer
    Public m3d_nomsol(M3D006) As Integer
    Public m3d_dessol(M3D006) As String
    ''' <summary>
    ''' Number of combination records; m3d_nsocso, m3d_pcscso and m3d_pcocso come three per line.
    ''' </summary>
    Public m3d_nrocso As Integer
    Public m3d_nsocso(M3D006) As Integer
    Public m3d_pcscso(M3D006) As Integer
    Public m3d_pcocso(M3D006) As Integer
    'Travi
    Public m3d_trvnro As Integer
    ''' <summary>
    ''' Each trave owns the slice m3d_conast(m3d_trvppa(i)) to m3d_conast(m3d_trvppa(i) +
    ''' m3d_trvnra(i) - 1).
    ''' </summary>
    Public m3d_trvid(M3D007) As Integer 'id. trave
    Public m3d_trvdes(M3D007) As String 'id. trave
    Public m3d_trvnra(M3D007) As Integer 'numero di aste della trave
    Public m3d_trvppa(M3D007) As Integer 'pos. inizio aste trave
    'Pilastri
    Public m3d_pilnro As Integer
    Public m3d_pilid(M3D008) As Integer  'id. pilastro
    Public m3d_pildes(M3D008) As String  'id. pilastro
    Public m3d_pilnra(M3D008) As Integer 'numero di aste del pilastro
    Public m3d_pilppa(M3D008) As Integer 'pos. inizio aste pilastro
    'Fine pilastri
    Public m3d_connas As Integer
    Public m3d_conast(M3D009) As Integer 'aste included in travi/pilastri

    ''' <summary>
    ''' Loads the model from dirlav\nomfil. ritorno stays 1 only when every section down to the
    ''' travi/pilastri block is read, or when preview mode stops after the aste; it becomes 0 on an
    ''' old-format file, a failed capacity check or an exception. Errors are shown as message boxes
    ''' only when visualizzaerrore is 1.
    ''' </summary>
    Public Sub legstr(dirlav As String, Optional nomfil As String = "struttur.str", Optional ByRef ritorno As Integer = 1, Optional visualizzaerrore As Int32 = 1, Optional peranteprima As Int32 = 0)

        Dim i As Integer, j As Integer, l As Integer, n1 As Integer, stringa As String

        ritorno = 1

        Try
            'apertura file su unita STR 
            Using filenum As New IO.StreamReader(dirlav & "\" & nomfil)

                stringa = filenum.ReadLine()
                ' For a first line "4.01 release", l is 6 and Left(stringa, 4) gives "4.01". The
                ' character just before the word is dropped, and the coordinate count is then read
                ' from the next line.
                l = InStr(LCase(stringa), "release")
                If l > 0 Then
                    m3d_release = Trim(Left(stringa, l - 2))
                    stringa = filenum.ReadLine()
                    m3d_nco = Valore_(stringa, " ")
                Else
                    ' Without a release marker, preview mode accepts the file, records release 0.0
                    ' and takes the coordinate count from this same first line. Otherwise the file
                    ' is rejected.
                    If peranteprima = 1 Then
                        m3d_release = "0.0"
                        m3d_nco = Valore_(stringa, " ")

                    Else
                        ritorno = 0
                        filenum.Close()
                        If (visualizzaerrore = 1) Then MsgBox("Rilevata release precedente alla 4.01 :" & vbCr & "occorre aprire e risalvare la struttura dall'AMBIENTE GRAFICO (DOL3D).", MsgBoxStyle.Exclamation, TITOLOPROG)
                        Exit Sub
                    End If

                End If
                ' Every section follows this pattern: a count line, a capacity check, then the
                ' records. A failed check skips all later sections and falls through to the close
                ' that sets ritorno to 0.
                If controllodimensionamentomassimo_(m3d_nco, UBound(m3d_x), commentoriga_(stringa), visualizzaerrore, 0) Then

                    ' j marks whether the bounding box has been seeded yet, so the first in-range
                    ' coordinate sets both min and max.
                    j = 0
                    For i = 0 To m3d_nco - 1
                        stringa = filenum.ReadLine()
                        m3d_x(i) = Valore_(stringa, " ")
                        m3d_y(i) = Valore_(stringa, " ")
                        m3d_z(i) = Valore_(stringa, " ")

                        ' Coordinates with any component of 5000 or more in absolute value are
                        ' stored but left out of the bounding box.
                        If ((Math.Abs(m3d_x(i))) < 5000) And ((Math.Abs(m3d_y(i))) < 5000) And ((Math.Abs(m3d_z(i))) < 5000) Then
                            If j = 0 Then
                                j = 1
                                m3d_xmax = m3d_x(i)
                                m3d_ymax = m3d_y(i)
                                m3d_zmax = m3d_z(i)
                                m3d_xmin = m3d_x(i)
                                m3d_ymin = m3d_y(i)
                                m3d_zmin = m3d_z(i)
                            End If
                            If m3d_xmax < m3d_x(i) Then
                                m3d_xmax = m3d_x(i)
                            End If
                            If m3d_ymax < m3d_y(i) Then
                                m3d_ymax = m3d_y(i)
                            End If
                            If m3d_zmax < m3d_z(i) Then
                                m3d_zmax = m3d_z(i)
                            End If
                            If m3d_xmin > m3d_x(i) Then
                                m3d_xmin = m3d_x(i)
                            End If
                            If m3d_ymin > m3d_y(i) Then
                                m3d_ymin = m3d_y(i)
                            End If
                            If m3d_zmin > m3d_z(i) Then
                                m3d_zmin = m3d_z(i)
                            End If
                        End If

                    Next

                    ' The node count line directly follows the last coordinate line; the file has
                    ' no section markers here.
                    stringa = filenum.ReadLine()
                    m3d_nronod = Valore_(stringa, " ")

                    If controllodimensionamentomassimo_(m3d_nronod, UBound(m3d_punnod), commentoriga_(stringa), visualizzaerrore, 0) Then

                        ' Each node takes two lines: coordinate index, type and colour first, then
                        ' node number and the m3d_vinnod value.
                        For i = 0 To m3d_nronod - 1
                            stringa = filenum.ReadLine()
                            m3d_punnod(i) = Valore_(stringa, " ")
                            m3d_tipnod(i) = Valore_(stringa, " ")
                            m3d_colnod(i) = Valore_(stringa, " ")
                            stringa = filenum.ReadLine()
                            m3d_nomnod(i) = Valore_(stringa, " ")
                            m3d_vinnod(i) = Valore_(stringa, " ")
                        Next

                        stringa = filenum.ReadLine()
                        m3d_nroast = Valore_(stringa, " ")

                        If controllodimensionamentomassimo_(m3d_nroast, UBound(m3d_punco1), commentoriga_(stringa), visualizzaerrore, 0) Then

                            ' j counts the aste with a positive number so far. For example,
                            ' numbers 5, 0, 7 give m3d_posast 0 for the first and 1 for the third;
                            ' the second is not written.
                            j = 0
                            For i = 0 To m3d_nroast - 1
                                stringa = filenum.ReadLine()
                                m3d_punco1(i) = Valore_(stringa, " ")
                                m3d_punco2(i) = Valore_(stringa, " ")
                                m3d_linast(i) = Valore_(stringa, " ")
                                m3d_colast(i) = Valore_(stringa, " ")
                                stringa = filenum.ReadLine()
                                m3d_nomast(i) = Valore_(stringa, " ")
                                m3d_punsez(i) = Valore_(stringa, " ")
                                m3d_punsvi(i) = Valore_(stringa, " ")
                                m3d_punori(i) = Valore_(stringa, " ")
                                m3d_punins(i) = Valore_(stringa, " ")
                                m3d_punrig(i) = Valore_(stringa, " ")
                                ' Only aste with a positive number get a position; the Ingombri
                                ' read below uses the same test to decide which aste have extent
                                ' lines.
                                If m3d_nomast(i) > 0 Then
                                    j = j + 1
                                    m3d_posast(i) = j - 1
                                End If
                            Next


                            ' Preview files (release 0.0), and any release whose Val is 0, end
                            ' here with ritorno still 1. Gusci and later sections are not read,
                            ' and neither is Ingombri.
                            If Val(m3d_release) = 0 Then
                                filenum.Close()
                                Exit Sub
                            End If


                            stringa = filenum.ReadLine()
                            m3d_nrogus = Valore_(stringa, " ")

                            If controllodimensionamentomassimo_(m3d_nrogus, UBound(m3d_tragus), commentoriga_(stringa), visualizzaerrore, 0) Then

                                ' Each guscio takes two lines: the four m3d_pcogus integers, then
                                ' the values for m3d_tragus, m3d_nomgus, m3d_punspe, m3d_spostZ
                                ' and m3d_colgus.
                                For i = 0 To m3d_nrogus - 1
                                    stringa = filenum.ReadLine()
                                    m3d_pcogus(0, i) = Valore_(stringa, " ")
                                    m3d_pcogus(1, i) = Valore_(stringa, " ")
                                    m3d_pcogus(2, i) = Valore_(stringa, " ")
                                    m3d_pcogus(3, i) = Valore_(stringa, " ")
                                    stringa = filenum.ReadLine()
                                    m3d_tragus(i) = Valore_(stringa, " ")
                                    m3d_nomgus(i) = Valore_(stringa, " ")
                                    m3d_punspe(i) = Valore_(stringa, " ")
                                    m3d_spostZ(i) = Valore_(stringa, " ")

                                    m3d_colgus(i) = Valore_(stringa, " ")
                                Next
                                ' Unused blocks are skipped as a count line followed by that many
                                ' lines. A wrong count would shift every later read, so the order
                                ' of these skips must match the file exactly.
                                stringa = filenum.ReadLine()
                                'ingombri gusci
                                'ingombri travi/pilastri
                                n1 = Valore_(stringa, " ")
                                For j = 0 To n1 - 1
                                    stringa = filenum.ReadLine()
                                Next

                                stringa = filenum.ReadLine()
                                'materiali
                                n1 = Valore_(stringa, " ")
                                For i = 0 To n1 - 1
                                    stringa = filenum.ReadLine()
                                Next

                                stringa = filenum.ReadLine()
                                'caselle campate (solaio)
                                n1 = Valore_(stringa, " ")
                                For i = 0 To n1 - 1
                                    stringa = filenum.ReadLine()
                                Next

                                stringa = filenum.ReadLine()
                                m3d_nrocon = Valore_(stringa, " ")

                                If controllodimensionamentomassimo_(m3d_nrocon, UBound(m3d_coecon), commentoriga_(stringa), visualizzaerrore, 0) Then

                                    ' Each contorno takes two lines: its description as a whole
                                    ' line, then the coefficient, an integer and the tipo text.
                                    For i = 0 To m3d_nrocon - 1
                                        m3d_descon(i) = filenum.ReadLine()
                                        stringa = filenum.ReadLine()
                                        m3d_coecon(i) = Valore_(stringa, " ")
                                        ' This integer is read only to move past it; j is reused
                                        ' as a loop counter further on.
                                        j = Valore_(stringa, " ")
                                        m3d_tipcon(i) = Trim(Valore_(stringa, " "))
                                    Next

                                    stringa = filenum.ReadLine()
                                    'coeff. contorno gus
                                    n1 = Valore_(stringa, " ")
                                    For i = 0 To n1 - 1
                                        stringa = filenum.ReadLine()
                                    Next
                                    stringa = filenum.ReadLine()
                                    's-p (tipo di gus ->carichi piastre)
                                    n1 = Valore_(stringa, " ")
                                    For i = 0 To n1 - 1
                                        stringa = filenum.ReadLine()
                                    Next

                                    stringa = filenum.ReadLine()
                                    's-a-s (appartenenza assta ->solai)
                                    n1 = Valore_(stringa, " ")
                                    For i = 0 To n1 - 1
                                        stringa = filenum.ReadLine()
                                    Next

                                    stringa = filenum.ReadLine()
                                    'dipendenza carichi campate/ vettore solai
                                    n1 = Valore_(stringa, " ")
                                    For i = 0 To n1 - 1
                                        stringa = filenum.ReadLine()
                                    Next

                                    stringa = filenum.ReadLine()
                                    'calcolo contorni vuoto
                                    n1 = Valore_(stringa, " ")
                                    For i = 0 To n1 - 1
                                        stringa = filenum.ReadLine()
                                    Next

                                    ' Six fixed lines sit between the counted blocks and are
                                    ' skipped without looking at them.
                                    stringa = filenum.ReadLine()
                                    stringa = filenum.ReadLine()
                                    stringa = filenum.ReadLine()
                                    stringa = filenum.ReadLine()
                                    stringa = filenum.ReadLine()
                                    stringa = filenum.ReadLine()

                                    stringa = filenum.ReadLine()
                                    'ind numero
                                    n1 = Valore_(stringa, " ")
                                    For i = 0 To n1 - 1
                                        stringa = filenum.ReadLine()
                                    Next
                                    stringa = filenum.ReadLine()
                                    'indagine
                                    n1 = Valore_(stringa, " ")
                                    For i = 0 To n1 - 1
                                        stringa = filenum.ReadLine()
                                    Next

                                    stringa = filenum.ReadLine()
                                    m3d_nrosol = Valore_(stringa, " ")

                                    If controllodimensionamentomassimo_(m3d_nrosol, UBound(m3d_nomsol), commentoriga_(stringa), visualizzaerrore, 0) Then

                                        ' Each sollecitazione takes three lines: number,
                                        ' description, and a third line that is read and ignored.
                                        For i = 0 To m3d_nrosol - 1
                                            stringa = filenum.ReadLine()
                                            m3d_nomsol(i) = Valore_(stringa, " ")
                                            m3d_dessol(i) = filenum.ReadLine()
                                            stringa = filenum.ReadLine()
                                        Next
                                        stringa = filenum.ReadLine()
                                        'solai
                                        n1 = Valore_(stringa, " ")
                                        For i = 0 To n1 - 1
                                            stringa = filenum.ReadLine()
                                        Next

                                        stringa = filenum.ReadLine()
                                        'appartenenza solaio-asta
                                        n1 = Valore_(stringa, " ")
                                        For i = 0 To n1 - 1
                                            stringa = filenum.ReadLine()
                                        Next

                                        stringa = filenum.ReadLine()
                                        m3d_nrocso = Valore_(stringa, " ")
                                        If controllodimensionamentomassimo_(m3d_nrocso, UBound(m3d_nsocso), commentoriga_(stringa), visualizzaerrore, 0) Then


                                            For i = 0 To m3d_nrocso - 1
                                                stringa = filenum.ReadLine()
                                                m3d_nsocso(i) = Valore_(stringa, " ")
                                                m3d_pcscso(i) = Valore_(stringa, " ")
                                                m3d_pcocso(i) = Valore_(stringa, " ")
                                            Next

                                            ' The counts restart at zero on each load, so a
                                            ' repeated call overwrites m3d_conast instead of
                                            ' appending to it.
                                            m3d_trvnro = 0
                                            m3d_pilnro = 0
                                            m3d_connas = 0

                                            ' Scans the rest of the file until ReadLine returns
                                            ' Nothing at end of file. Lines matching neither
                                            ' header are passed over one at a time, so the two
                                            ' blocks can come in any order.
                                            stringa = filenum.ReadLine()
                                            Do
                                                If stringa Is Nothing Then Exit Do
                                                ' The header line itself carries the number of
                                                ' travi.
                                                If InStr(stringa, "[travi]") > 0 Then
                                                    m3d_trvnro = Valore_(stringa, " ")
                                                    For i = 0 To m3d_trvnro - 1
                                                        stringa = filenum.ReadLine()
                                                        m3d_trvid(i) = Valore_(stringa, " ")
                                                        ' The description is the trimmed text left on the
                                                        ' line after Valore_ has taken the id.
                                                        m3d_trvdes(i) = Trim(stringa)
                                                        stringa = filenum.ReadLine()
                                                        m3d_trvnra(i) = Valore_(stringa, " ")
                                                        ' Each trave starts where the previous slice ended.
                                                        ' For example, a first trave with 3 aste gets
                                                        ' position 0 and entries 0 to 2; a following
                                                        ' pilastro with 2 aste gets position 3 and entries 3
                                                        ' to 4.
                                                        m3d_trvppa(i) = m3d_connas
                                                        For j = 0 To (m3d_trvnra(i) - 1)
                                                            m3d_connas = m3d_connas + 1
                                                            stringa = filenum.ReadLine()
                                                            m3d_conast(m3d_connas - 1) = Valore_(stringa, " ")
                                                        Next
                                                        ' Five trailing lines per trave are skipped.
                                                        stringa = filenum.ReadLine()
                                                        stringa = filenum.ReadLine()
                                                        stringa = filenum.ReadLine()
                                                        stringa = filenum.ReadLine()
                                                        stringa = filenum.ReadLine()
                                                    Next

                                                ElseIf InStr(stringa, "[pilastri]") > 0 Then

                                                    m3d_pilnro = Valore_(stringa, " ")
                                                    For i = 0 To m3d_pilnro - 1
                                                        stringa = filenum.ReadLine()
                                                        m3d_pilid(i) = Valore_(stringa, " ")
                                                        m3d_pildes(i) = Trim(stringa)
                                                        stringa = filenum.ReadLine()
                                                        m3d_pilnra(i) = Valore_(stringa, " ")
                                                        m3d_pilppa(i) = m3d_connas
                                                        For j = 0 To (m3d_pilnra(i) - 1)
                                                            m3d_connas = m3d_connas + 1
                                                            stringa = filenum.ReadLine()
                                                            m3d_conast(m3d_connas - 1) = Valore_(stringa, " ")
                                                        Next
                                                        ' Two trailing lines per pilastro are skipped,
                                                        ' against five for a trave.
                                                        stringa = filenum.ReadLine()
                                                        stringa = filenum.ReadLine()
                                                    Next

                                                End If
                                                stringa = filenum.ReadLine()
                                            Loop
                                            filenum.Close()

                                            ' Leaves the Try with ritorno still 1, which is the
                                            ' only path that goes on to read Ingombri.
                                            Exit Try
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                ' Reached only when a capacity check failed.
                filenum.Close()

                ritorno = 0
                Exit Sub
            End Using
        Catch exc As Exception
            ' Any read or parse exception ends the load with ritorno 0, and Ingombri is not read.
            If (visualizzaerrore = 1) Then MsgBox("Errore in lettura del file STRUTTUR.STR" & Chr(13) & "Try: " & exc.Message, MsgBoxStyle.Exclamation, TITOLOPROG)
            ritorno = 0
            Exit Sub
        End Try


        '*- file "Ingombri"--------------------------------

        Try
            'apertura file su unita ING
            Using filenum As New IO.StreamReader(dirlav & "\Ingombri")
                ' Ingombri holds two lines per asta with a positive number, in the same order as
                ' the aste: start point x y z, then end point x y z.
                For i = 0 To m3d_nroast - 1
                    If m3d_nomast(i) > 0 Then
                        stringa = filenum.ReadLine()
                        m3d_x1_ing(i) = Valore_(stringa, " ")
                        m3d_y1_ing(i) = Valore_(stringa, " ")
                        m3d_z1_ing(i) = Valore_(stringa, " ")
                        stringa = filenum.ReadLine()
                        m3d_x2_ing(i) = Valore_(stringa, " ")
                        m3d_y2_ing(i) = Valore_(stringa, " ")
                        m3d_z2_ing(i) = Valore_(stringa, " ")
                    End If
                Next
                filenum.Close()
            End Using
        Catch exc As Exception
            ' Any failure here, including a missing file or a partial read, resets the extents of
            ' every asta to 0. ritorno stays 1.
            For i = 0 To m3d_nroast - 1
                m3d_x1_ing(i) = 0
                m3d_y1_ing(i) = 0
                m3d_z1_ing(i) = 0
                m3d_x2_ing(i) = 0
                m3d_y2_ing(i) = 0
                m3d_z2_ing(i) = 0
            Next
        End Try


    End Sub
    ''' <summary>
    ''' Searches each pilastro's slice of m3d_conast for nomast and returns the index of the first
    ''' pilastro that contains it, or -1. For example, with pilastro 0 owning entries 3 to 4 holding
    ''' 12 and 15, input 15 returns 0.
    ''' </summary>
    Public Function pilastrataasta_(ByVal nomast As Integer) As Integer
        'ATTENZIONE Restituisce il numero del pilstro della pilistrata alla quale appartiene l'asta in input
        '  o -1 in caso di asta non appartener ad una pilastrata

        Dim iPil As Integer, iC As Integer
        pilastrataasta_ = -1

        For iPil = 0 To m3d_pilnro - 1
            ' The slice runs from m3d_pilppa(iPil) for m3d_pilnra(iPil) entries; a pilastro with
            ' no aste gives an empty range.
            For iC = m3d_pilppa(iPil) To (m3d_pilnra(iPil) + m3d_pilppa(iPil) - 1)
                If nomast = m3d_conast(iC) Then
                    'Trovato asta
                    pilastrataasta_ = iPil
                    Exit Function
                End If
            Next
        Next
        'Non trovata la pilastrata
        pilastrataasta_ = -1

    End Function
    ''' <summary>
    ''' Linear search of m3d_punnod. It returns the first node whose coordinate index equals PunCor
    ''' with ritorno 1, or -1 with ritorno 0 when no node matches.
    ''' </summary>
    Public Function PunNodoDaPunCor(PunCor As Integer, Optional ByRef ritorno As Integer = 1) As Integer
        ritorno = 1
        For i As Integer = 0 To m3d_nronod - 1
            If PunCor = m3d_punnod(i) Then Return i
        Next
        ritorno = 0
        Return -1
    End Function

    ''' <summary>
    ''' Puts unit axis asse of the asta's local frame into vers, which must have room for three
    ''' components. Axis 0 runs from end 1 to end 2, axis 2 is horizontal, and axis 1 is d2 × d.
    ''' </summary>
    Public Sub VersoreSistemaLocaleAsta(Punast As Integer, asse As Integer, vers() As Double)
        ' Only temp is declared Double; d, d1 and d2 without a type are Object arrays.
        Dim d(2), d1(2), d2(2), temp(2) As Double
        d(0) = m3d_x(m3d_punco2(Punast)) - m3d_x(m3d_punco1(Punast))
        d(1) = m3d_y(m3d_punco2(Punast)) - m3d_y(m3d_punco1(Punast))
        d(2) = m3d_z(m3d_punco2(Punast)) - m3d_z(m3d_punco1(Punast))

        ' A vertical asta needs the fixed direction because d × Z would be the zero vector. For a
        ' vertical d = (0,0,H), d1 = d2 × d gives (-H,0,0), so axis 1 is (-1,0,0).
        If AstaVerticale_(Punast) = 1 Then
            d2(0) = 0
            d2(1) = -1
            d2(2) = 0
        Else
            ' d2 is d x Z, horizontal and perpendicular to d: (0,-1,0) for a member along +x, and
            ' the vertical case's direction as a member nears vertical.
            temp(0) = 0
            temp(1) = 0
            temp(2) = 1
            NormeBex.v3d.VettoriSpazio_cond.ProdottoVettorialeSpazio(d, temp, d2)

        End If

        ' For an asta along +x with d = (L,0,0) and d2 = (0,-L,0), d1 = d2 × d = (0,0,L²), so axis
        ' 1 points to +Z. A zero-length asta gives zero vectors here before normalisation.
        NormeBex.v3d.VettoriSpazio_cond.ProdottoVettorialeSpazio(d2, d, d1)
        NormeBex.v3d.VettoriSpazio_cond.VersoreDaVettoreSpazio(d)
        NormeBex.v3d.VettoriSpazio_cond.VersoreDaVettoreSpazio(d1)
        NormeBex.v3d.VettoriSpazio_cond.VersoreDaVettoreSpazio(d2)
        ' Any asse other than 0 or 1 selects axis 2.
        If asse = 0 Then
            NormeBex.v3d.VettoriSpazio_cond.CopiaVettoreSpazio(d, vers)
        ElseIf asse = 1 Then
            NormeBex.v3d.VettoriSpazio_cond.CopiaVettoreSpazio(d1, vers)
        Else
            NormeBex.v3d.VettoriSpazio_cond.CopiaVettoreSpazio(d2, vers)
        End If

    End Sub
    ''' <summary>
    ''' Euclidean distance between the coordinates at the asta's two end indices.
    ''' </summary>
    Public Function AstaLunghezza_(ByVal punast As Integer) As Double

        Return Math.Sqrt((m3d_x(m3d_punco1(punast)) - m3d_x(m3d_punco2(punast))) ^ 2 + (m3d_y(m3d_punco1(punast)) - m3d_y(m3d_punco2(punast))) ^ 2 + (m3d_z(m3d_punco1(punast)) - m3d_z(m3d_punco2(punast))) ^ 2)
    End Function
    ''' <summary>
    ''' Same distance with z ignored, i.e. the length of the asta's projection on the XY plane.
    ''' </summary>
    Public Function AstaProiezioneXY_(ByVal punast As Integer) As Double

        Return Math.Sqrt((m3d_x(m3d_punco1(punast)) - m3d_x(m3d_punco2(punast))) ^ 2 + (m3d_y(m3d_punco1(punast)) - m3d_y(m3d_punco2(punast))) ^ 2)
    End Function
    ''' <summary>
    ''' Returns 1 when the asta is vertical and 0 otherwise; a zero-length asta returns 0. The ratio
    ''' test makes the result independent of the asta's length.
    ''' </summary>
    Public Function AstaVerticale_(ByVal punast As Integer) As Integer
        Dim asta1 As Double
        asta1 = AstaLunghezza_(punast)
        If asta1 < NULLOGEO Then
            Return (0)
        ElseIf (AstaProiezioneXY_(punast) / asta1) < M3VERA Then
            Return (1)
        Else
            Return (0)
        End If

    End Function

End Class
