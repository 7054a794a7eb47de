Namespace generali
''' <summary>
''' Shared helpers for reading the data files and for the capacity checks of the fixed-size tables.
''' </summary>
Public Module Module1_pubbliche
    Private Const TITOLOPROG As String = "DIMENSIONAMENTO MASSIMO"

    ''' <summary>
    ''' Takes the first field of riga, after any leading separators, and removes it with its
    ''' separator, so successive calls give successive fields: "  12  nodi" gives "12" and leaves
    ''' "nodi". With no separator left it gives the rest and leaves "".
    ''' </summary>
    Public Function Valore_(ByRef riga As String, ByVal separatore As String) As String
        Dim p1 As Integer
        riga = riga & ""
        Do While Len(riga) > 0 AndAlso Left(riga, Len(separatore)) = separatore
            riga = Mid(riga, Len(separatore) + 1)
        Loop
        p1 = InStr(riga, separatore)
        If p1 = 0 Then
            Valore_ = riga
            riga = ""
        Else
            Valore_ = Left(riga, p1 - 1)
            riga = Mid(riga, p1 + Len(separatore))
        End If
    End Function

    ''' <summary>
    ''' The descriptive text left on a count line once Valore_ has taken the count.
    ''' </summary>
    Public Function commentoriga_(ByVal riga As String) As String
        Return Trim(riga)
    End Function

    ''' <summary>
    ''' 1 when valore does not exceed massimo, else 0 and, with visualizzaerrore = 1, a message
    ''' naming descrizione and the maximum. The last argument is passed as 0 by every caller.
    ''' </summary>
    Public Function controllodimensionamentomassimo_(ByVal valore As Integer, ByVal massimo As Integer, ByVal descrizione As String, ByVal visualizzaerrore As Integer, Optional ByVal opzione As Integer = 0) As Integer
        If valore <= massimo Then Return 1
        If visualizzaerrore = 1 Then
            MsgBox("E' stato superato il dimensionamento massimo per: " & descrizione & Chr(13) & _
                   "il numero massimo ammesso e' :" & Str(massimo) & ".", MsgBoxStyle.Exclamation, TITOLOPROG)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Adds 1 to indice when the new value stays within massimo (ritorno 1); otherwise indice is
    ''' left as it is, ritorno is 0 and the capacity message is shown.
    ''' </summary>
    Public Sub agg_indice(ByRef indice As Integer, ByVal massimo As Integer, ByVal descrizione As String, ByRef ritorno As Integer, ByVal visualizzaerrore As Integer)
        ritorno = controllodimensionamentomassimo_(indice + 1, massimo, descrizione, visualizzaerrore, 0)
        If ritorno = 1 Then indice = indice + 1
    End Sub

    ''' <summary>
    ''' One record of a GRB file: each field that is not "" right-aligned in a column of 20
    ''' characters, numbers with "." as decimal separator. The last argument is passed as 0 by
    ''' every caller.
    ''' </summary>
    Public Function recordperfile_(ByVal v1 As Object, ByVal v2 As Object, ByVal v3 As Object, ByVal v4 As Object, ByVal v5 As Object, Optional ByVal opzione As Integer = 0) As String
        Dim riga As String = ""
        For Each campo As Object In New Object() {v1, v2, v3, v4, v5}
            If Not (TypeOf campo Is String AndAlso CStr(campo) = "") Then
                riga = riga & Convert.ToString(campo, Globalization.CultureInfo.InvariantCulture).PadLeft(20)
            End If
        Next
        Return riga
    End Function
End Module
End Namespace
