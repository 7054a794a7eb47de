Namespace generali
''' <summary>
''' Helpers used inside the library: swaps, string replacement and fixed-width columns.
''' </summary>
Friend Module Module1_private

    Public Sub scambio(ByRef a As Double, ByRef b As Double)
        scambio_double(a, b)
    End Sub

    Public Sub scambio_double(ByRef a As Double, ByRef b As Double)
        Dim c As Double = a
        a = b
        b = c
    End Sub

    Public Sub scambio_stringa(ByRef a As String, ByRef b As String)
        Dim c As String = a
        a = b
        b = c
    End Sub

    ''' <summary>
    ''' Replaces every occurrence of cerca in testo. The three trailing arguments are passed as 0
    ''' by every caller.
    ''' </summary>
    Public Sub sostituisci_stringa(ByRef testo As String, ByVal cerca As String, ByVal sostituto As String, Optional ByVal opzione1 As Integer = 0, Optional ByVal opzione2 As Integer = 0, Optional ByVal opzione3 As Integer = 0)
        testo = Replace(testo & "", cerca, sostituto)
    End Sub

    ''' <summary>
    ''' 1-based position of the last occurrence of cerca in testo, 0 if there is none.
    ''' </summary>
    Public Function ultimaricorrenza_(ByVal testo As String, ByVal cerca As String) As Integer
        Return InStrRev(testo, cerca)
    End Function

    ''' <summary>
    ''' A number or a text as exactly lunghezza characters: numbers right-aligned with "." as
    ''' decimal separator, texts left-aligned, longer values cut. decimali >= 0 rounds a number.
    ''' </summary>
    Public Function StringaLungFissa_(ByVal valore As Object, ByVal lunghezza As Integer, Optional ByVal decimali As Integer = -1) As String
        Dim testo As String
        If TypeOf valore Is String Then
            testo = CStr(valore).PadRight(lunghezza)
        Else
            If decimali >= 0 Then valore = Math.Round(CDbl(valore), decimali)
            testo = Convert.ToString(valore, Globalization.CultureInfo.InvariantCulture).PadLeft(lunghezza)
        End If
        Return Left(testo, lunghezza)
    End Function
End Module
End Namespace
